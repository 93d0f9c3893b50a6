Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Namespace brabeVo
Partial Public Module ModuB

	'	EXCEL操作

	''' <summary>
	''' intRet and intAct stay unchanged when no copy is attempted.
	''' </summary>
	Public Sub Main_MainExcel(ByVal strNaF As String, ByVal strNaT As String, ByVal frm As Object, ByRef intRet As Integer, ByRef intAct As MsgBoxResult)

		Dim dtmF As DateTime = New DateTime
		Dim dtmT As DateTime = New DateTime

		'	コピー元：過去ファイルがあればそれを使う
		If FileExist(strNaF) And FileExist(strNaT) Then

			Try
				'	コピー元：
				xlBook = xlApp.Workbooks.Open(strNaF)
				xlBook.Application.DisplayAlerts = False

				For Each xlProp In xlBook.CustomDocumentProperties
					If xlProp.Name = "完了日" Then
						DateTime.TryParse(xlProp.Value, dtmF)
					End If
				Next

				xlBook.Close()
				xlBook = Nothing

				'	コピー先
				xlBook = xlApp.Workbooks.Open(strNaT)
				xlBook.Application.DisplayAlerts = False

				For Each xlProp In xlBook.CustomDocumentProperties
					If xlProp.Name = "完了日" Then
						DateTime.TryParse(xlProp.Value, dtmT)
					End If
				Next

				xlBook.Close()
				xlBook = Nothing

			Catch ex As Exception
				' A workbook that can't be opened or read gives no date, so nothing is copied over
				' the destination; a workbook left open is closed.
				If xlBook IsNot Nothing Then xlBook.Close()
				xlBook = Nothing
				Exit Sub
			End Try

			'	共用フォルダ側が、最新ならそれをコピーする
			If dtmF >= dtmT Then

				' Dates stay at DateTime.MinValue when the property is missing or unparsable, so
				' matching dates still copy.
				If CopyFile(strNaF, strNaT, True) Then

					intRet = 0

				Else

					intRet = -1

				End If

				' Repeats until a copy succeeds or the user answers No, which also sets intRet to
				' 0.
				While intRet = -1
					Beep()

					intAct = MsgBox("コピーできませんでした。再度実行しますか。", MsgBoxStyle.YesNo, "確認")

					If intAct = MsgBoxResult.Yes Then

						If CopyFile(strNaF, strNaT, True) Then

							intRet = 0

						Else

							intRet = -1

						End If

					Else

						intRet = 0

					End If
				End While

			End If

		ElseIf FileExist(strNaF) Then

			' Overwrite is False since the destination is missing here.
			If CopyFile(strNaF, strNaT, False) Then		'	コピー元がいれば、そのままコピーする

				intRet = 0

			Else

				intRet = -1

			End If
		End If
	End Sub
End Module
End Namespace
