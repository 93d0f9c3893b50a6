Imports ctFunc
Imports LicenseSystem

Namespace NorsaVik

''' <summary>
''' Abstract base class that decides how the program is licensed and loads the licence values the
''' program uses later. InitaInitialize is the entry point. It calls Hard_Check to detect a
''' protection type, then runs a fixed sequence for that type: read block 0, File_Check, read block
''' 1. The values read are Protection_Code, the three Encryption_key strings, User_ID and
''' User_Password. These come either from the WelreRen device driver (Superpro_Get), from a derived
''' server or cloud implementation, or from a LicenseBase object (SetLicenseInfo). The shared EH and
''' DH routines turn text into fixed-width hex groups and back, and they are used for the WithOut
''' comparison and for the LockStarPk security info.
''' </summary>
Public MustInherit Class NorsaVik

#Region "プロパティ"
    Public Property project_id As String = ""
    Public Property Registry_Name As String = ""
    Public Property Protection_Program As String = ""
    Public Property Protection_Code As Integer = 0
    Public Property Protection_2Code As String = ""
    Public Property Protection_Work As Integer = 0

    Public Property Encryption_key0 As String = ""
    Public Property Encryption_key1 As String = ""
    Public Property Encryption_key2 As String = ""
    Public Property User_ID As Integer = 0
    Public Property User_Password As Integer = 0
    Public Property Protection_Test As Short = 0
    Public Property Protection_WithOut As String = ""
    Public Property Protection_Type As LicenseType = LicenseType.None
    ''' <summary>
    ''' Single device driver instance. Its SP_* settings are pushed in by Hard_Check, and every
    ''' Superpro read and release goes through it.
    ''' </summary>
    Public welreren As New WelreRen.WelreRen
    Public Property SUBLICENSEADDRESS As String = ""
    Public Property Protocol As Short = 0
    Public Property SP_ServerName As Short = 0
    Public Property IPAddress As String = ""

    '2022
    'ライセンスクラス
    Protected Property _license As LicenseBase = Nothing

    ''' <summary>
    ''' Stays Nothing unless Hard_Check finds a LockStarPk licence through LicenseManager.
    ''' </summary>
    Public ReadOnly Property License As LicenseBase
        Get
            Return _license
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Derived classes implement this. It is called with 0 before File_Check and with 1 after it,
    ''' mirroring Superpro_Get's block numbers.
    ''' </summary>
    Public MustOverride Function Server_Get(intPro As Integer, ByRef strMessage As String) As Boolean 'サーバーから権利を取得する
    ''' <summary>
    ''' Shared table of (Number, NumKey, hex text) arguments for DH, keyed by licence type. It has
    ''' only a LockStarPk entry, so looking up any other type throws KeyNotFoundException.
    ''' </summary>
    Public Shared EncryptedSecurityInfoDictionary = New Dictionary(Of LicenseType, (Byte, Byte, String)) From {
        {LicenseType.LockStarPk, (59, 49, "<ENCRYPTED_SECURITY_INFO>"
)}
    }

#Region "関数（共通）"
    ''' <summary>
    ''' Normal start-up uses mode 0, so the registry test branch runs only when Protection_Test is
    ''' 1.
    ''' </summary>
    Public Overridable Function InitaInitialize(ByRef strMessage As String) As Boolean
        Try
            Return InitaInitialize(strMessage, 0)
        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try
    End Function

    Public Overridable Function InitaInitialize(ByRef strMessage As String, intMode As Integer) As Boolean
        Try
            ' In test mode, a numeric ProCode value under the project's protect registry key
            ' forces server licensing and skips hardware detection entirely.
            If Protection_Test = 1 Or intMode = 1 Then
                'テスト時　ハードチェック方法　SERVER     制限　EEから読み込み
                If IsNumeric(CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" + project_id + Registry_Name + "\protect", "ProCode", Nothing))) Then
                    '2022
                    Protection_Type = LicenseType.Server
                ElseIf Not Hard_Check(strMessage) Then
                    Return False
                End If
            ElseIf Not Hard_Check(strMessage) Then
                Return False
            End If

            ' Hard_Check can leave the error text of a failed earlier stage even when a later
            ' stage succeeds, so it is cleared here.
            strMessage = ""

            Select Case Protection_Type
                Case LicenseType.Superpro
                    ' After any dongle-side failure the sublicense is released through welreren,
                    ' so a failed start does not keep holding it.
                    If Not Superpro_Get(0, strMessage, intMode) Then
                        '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加 20201023
                        welreren.ReleaseLicense("", 0, 0)
                        Return False
                    End If
                    'プロプラスのサブライセンス取得する
                    If IsNumeric(Protection_2Code) Then
                        ' The main code is kept in Protection_Work and the numeric
                        ' Protection_2Code replaces it before File_Check. File_Check therefore
                        ' sees the sub code, while block 1 is still read from the device.
                        Protection_Work = Protection_Code
                        Protection_Code = CInt(Protection_2Code)
                        If Not File_Check(strMessage) Then
                            '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加
                            welreren.ReleaseLicense("", 0, 0)
                            Return False
                        End If
                        If Superpro_Get(1, strMessage, intMode) Then
                            Return True
                        Else
                            '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加 20201023
                            welreren.ReleaseLicense("", 0, 0)
                            Return False
                        End If
                    ElseIf Protection_WithOut.Length > 0 Then
                        ' WithOut must equal the EH encoding of the serial. For example, serial 1
                        ' gives EH(5, 66, "1") = "74  FFB9". On a match the Superpro result is
                        ' dropped and the full server sequence runs with server name 3.
                        If Protection_WithOut = EH(5, 66, Protection_Code.ToString) Then
                            SP_ServerName = 3
                            Protection_Type = LicenseType.Server

                            If Server_Get(0, strMessage) = False Then
                                Return False
                            Else
                                If Not File_Check(strMessage) Then
                                    'シリアライズのサーバ復元はできないので「Return False」にする。2022/10/3
                                    Return False
                                End If
                            End If

                            If Server_Get(1, strMessage) Then
                                Return True
                            Else
                                Return False
                            End If
                        ElseIf welreren.SP_ServerName >= 3 Then
                            strMessage = "WithOut の設定が不正です、起動できません。"
                            Return False
                        End If

                        ' Here WithOut was set but did not match, so start-up continues with the
                        ' normal dongle path.
                        If Not File_Check(strMessage) Then
                            '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加 20201023
                            welreren.ReleaseLicense("", 0, 0)
                            Return False
                        End If
                        If Superpro_Get(1, strMessage, intMode) Then
                            Return True
                        Else
                            '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加 20201023
                            welreren.ReleaseLicense("", 0, 0)
                            Return False
                        End If
                    Else
                        If Not File_Check(strMessage) Then
                            '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加 20201023
                            welreren.ReleaseLicense("", 0, 0)
                            Return False
                        End If
                        If Superpro_Get(1, strMessage, intMode) Then
                            Return True
                        Else
                            '「与えられたサブライセンスの数が－１の為、ドングルチェックで解放できない」バグが発生のため、解放を追加 20201023
                            welreren.ReleaseLicense("", 0, 0)
                            Return False
                        End If
                    End If
                Case LicenseType.Server
                    ' Same order as the Superpro path: server block 0, then File_Check, then
                    ' server block 1. Any step failing ends with False.
                    If Server_Get(0, strMessage) = False Then Return False

                    If Not File_Check(strMessage) Then Return False


                    If Server_Get(1, strMessage) Then

                        Return True
                    Else
                        Return False
                    End If

                Case LicenseType.Cloud
                    '2022/10/4
                    'シリアライズのサーバから復元できなかったための処理と、今後の雑誌に備えたクラウドライセンスの処理
                    If CloudLicense_Get(0, strMessage) = False Then
                        '既に「１」は終了している状態なのでリリースする。
                        CloudLicenseRelease("")
                        Return False
                    Else
                        If Not File_Check(strMessage) Then
                            CloudLicenseRelease("")
                            Return False
                        End If
                    End If

                    If CloudLicense_Get(1, strMessage) Then
                        Return True
                    Else
                        CloudLicenseRelease("")
                        Return False
                    End If

                ' These types are accepted as soon as they are detected, with no reads and no
                ' File_Check.
                Case LicenseType.Hasp4, LicenseType.Pasori
                    Return True

                Case Else

                    ' Passing False means a missing key is ignored. This covers LockStarPk, and
                    ' removes the key the test branch looks for.
                    My.Computer.Registry.CurrentUser.DeleteSubKey("Software\VB and VBA Program Settings\" + project_id + Registry_Name + "\protect", False)

                    '新しいライセンス判定処理へ移行 2022/09/23
                    If Not IsNothing(License) Then
                        If SetAndCheckLicenseInfo(strMessage, False) Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        strMessage = "ライセンスがありません。"
                        Return False
                    End If

            End Select

        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries detection stages in order, and each runs only while Protection_Type is still None. The
    ''' first stage uses the configured server name, the second uses LockStarPk through
    ''' LicenseManager, then server name 3, then -1. If a type was already set on entry, all stages
    ''' are skipped and True is returned.
    ''' </summary>
    Public Overridable Function Hard_Check(ByRef strMessage As String) As Boolean
        If Me.Protection_Type = LicenseType.None Then
            Try
                strMessage = ""
                welreren.SP_SUBLICENSEADDRESS = Me.SUBLICENSEADDRESS

                If Protocol > 0 Then welreren.SP_Protocol = Protocol
                welreren.SP_ServerName = SP_ServerName
                If IPAddress.Length > 0 Then welreren.SP_IPAddress = IPAddress
                ' Only server name 2 is kept for the first attempt. Any other configured value is
                ' reset to 0.
                If SP_ServerName <> 2 Then
                    SP_ServerName = 0
                    welreren.SP_ServerName = 0
                End If

                ' The driver reports success as -1. That marks Superpro, and the later stages then
                ' skip.
                If welreren.Initialize(strMessage) = -1 Then
                    Protection_Type = LicenseType.Superpro
                End If

            Catch ex As Exception
                strMessage = ex.Message
            End Try
        End If

        ' On success the found licence is kept, initialised with the DH-decoded security info, and
        ' the type becomes LockStarPk. An exception keeps the type None and puts the prefix before
        ' the message.
        If Me.Protection_Type = LicenseType.None Then
            Dim prefix As String = "【ハードウエア・キーLockStarPkのチェックに失敗しました。】"
            Try
                Dim targetType As LicenseType = LicenseType.LockStarPk
                Dim foundLicense As LicenseBase = LicenseManager.Instance.GetLicense(targetType)
                If Not IsNothing(foundLicense) Then
                    Me._license = foundLicense

                    '2022/09/25
                    Dim encryptedKey = EncryptedSecurityInfoDictionary(targetType)
                    Dim encrypted As (Byte, Byte, String) = encryptedKey
                    Dim securityInfo As String = DH(encrypted.Item1, encrypted.Item2, encrypted.Item3)

                    Me._license.Initialize(securityInfo)
                    Me.Protection_Type = targetType
                End If
            Catch ex As Exception
                strMessage = prefix + ex.Message
            End Try
        End If

        If Me.Protection_Type = LicenseType.None Then
            Try
                strMessage = ""
                ' Third stage: repeat the driver initialisation with server name 3.
                SP_ServerName = 3
                welreren.SP_ServerName = 3

                If welreren.Initialize(strMessage) = -1 Then
                    Protection_Type = LicenseType.Superpro
                End If
            Catch ex As Exception
                strMessage = ex.Message
            End Try
        End If

        If Me.Protection_Type = LicenseType.None Then
            Try
                strMessage = ""
                ' Last stage: server name -1. Its error text is what remains in strMessage if
                ' every stage fails.
                SP_ServerName = -1
                welreren.SP_ServerName = -1

                If welreren.Initialize(strMessage) = -1 Then
                    Protection_Type = LicenseType.Superpro
                End If
            Catch ex As Exception
                strMessage = ex.Message
            End Try
        End If

        If Me.Protection_Type = LicenseType.None Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads three 4-hex-digit words from the device and joins them into a 12-digit string. Block 0
    ''' fills Protection_Code and the key strings, block 1 fills User_ID and User_Password, and -1
    ''' only reads. Any read that does not return -1 aborts with False.
    ''' </summary>
    Public Overridable Function Superpro_Get(intPro As Integer, ByRef strMessage As String, intMode As Integer) As Boolean
        Dim strGetData As String = ""
        Dim ReadAddress As Integer
        strMessage = ""
        Dim intGetData As String = ""
        Try
            Dim x As Short = 0
            Do
                If intPro = -1 Then
                    ' Addresses 12, 29 and 46 for block -1, and (x+1)*16 + intPro otherwise. For
                    ' example, block 1 reads 17, 33 and 49.
                    ReadAddress = (x * 16) + (x + 12)
                Else
                    ReadAddress = ((x + 1) * 16) + intPro
                End If

                If welreren.Read(strMessage, ReadAddress, strGetData) = -1 Then
                    ' Left-pads each word to 4 digits. For example, "AB" becomes "0000AB", and its
                    ' last four characters are "00AB".
                    strGetData = "0000" + strGetData
                    intGetData += strGetData.Substring(strGetData.Length - 4)

                Else
                    Return False
                End If
                x += 1
            Loop Until x > 2

            strMessage = ""

            Select Case intPro
                Case 0
                    ' Digits 1–6 are parsed as a hex number. Digits 7–12 give either three 2-digit
                    ' keys or, for block 1, the password.
                    Protection_Code = CLng("&H" + Mid(intGetData, 1, 6))
                    Encryption_key0 = Mid(intGetData, 7, 2)
                    Encryption_key1 = Mid(intGetData, 9, 2)
                    Encryption_key2 = Mid(intGetData, 11, 2)
                Case 1
                    User_ID = CLng("&H" + Mid(intGetData, 1, 6))
                    User_Password = CLng("&H" + Mid(intGetData, 7, 6))
                Case -1

            End Select


        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Releases the device sublicense, and reports False only if the driver throws.
    ''' </summary>
    Public Function Superpro_ReleaseLicense() As Boolean
        Try
            welreren.ReleaseLicense("", 0, 0)
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Base implementation is disabled, so the Cloud type always fails unless a derived class
    ''' overrides this.
    ''' </summary>
    Public Overridable Function CloudLicense_Get(intPro As Integer, ByRef strMessage As String) As Boolean
        strMessage = "クラウドライセンス機能は無効です。"
        Return False
    End Function

    Public Overridable Function CloudLicenseRelease(ByRef strMessage As String) As Boolean
        strMessage = "クラウドライセンス機能は無効です。"
        Return False
    End Function

    ''' <summary>
    ''' Returns False in this class, so every Superpro, Server or Cloud path fails unless a derived
    ''' class overrides it.
    ''' </summary>
    Public Overridable Function File_Check(ByRef strMessage As String) As Boolean
        Return False

    End Function

    ''' <summary>
    ''' Fills the same fields Superpro_Get fills, formatting keys as two-digit uppercase hex so they
    ''' match the strings Mid extracts from device data.
    ''' </summary>
    Public Overridable Sub SetLicenseInfo()
        If Not IsNothing(License) Then
            Dim license_data As LicenseData = License.GetLicenseData
            Protection_Code = license_data.シリアル番号
            Encryption_key0 = license_data.暗号キー1.ToString("X2")
            Encryption_key1 = license_data.暗号キー2.ToString("X2")
            Encryption_key2 = license_data.暗号キー3.ToString("X2")
            User_ID = license_data.ユーザーID
            User_Password = license_data.ユーザーパスワード
        End If
    End Sub

    Public Overridable Function CheckLicense(ByRef message As String, isMainte As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Order matters: the fields must be loaded from License before CheckLicense reads them. In
    ''' this class CheckLicense always returns False.
    ''' </summary>
    Public Overridable Function SetAndCheckLicenseInfo(ByRef message As String, isMainte As String) As Boolean
        SetLicenseInfo()

        If CheckLicense(message, isMainte) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Each character's two UTF-16 little-endian bytes are shifted (low byte +Number, high byte
    ''' −Number), XORed with NumKey and written as hex. Each character becomes 8 characters. Any
    ''' exception returns an empty string.
    ''' </summary>
    Public Shared Function EH(Number As Byte, NumKey As Byte, txt As String) As String
        Dim work As Short
        Dim data As String = ""
        Try
            For t As Short = 1 To Len(txt)
                Dim txtData() As Char = CType(Mid(txt, t, 1), Char())
                Dim byteListold As Byte() = System.Text.Encoding.Unicode.GetBytes(txtData)
                For i As Short = 1 To 2
                    If (i Mod 2) = 0 Then
                        work = byteListold(1)
                        work -= Number
                    Else
                        work = byteListold(0)
                        work += Number
                    End If
                    work = work Xor NumKey
                    ' Pads or cuts each value to exactly 4 columns, which is what lets DH and XorH
                    ' split the text into 4-character groups.
                    data += Left(Hex(work) + Space(4), 4)    '2020/8/1 4ビットに↑の様に修正

                Next
            Next
        Catch
            Return ""
        End Try
        Return data
    End Function
    ''' <summary>
    ''' Reverses EH. The text is read in 4-character hex groups and each is XORed with NumKey. Odd
    ''' groups lose Number and become the low byte, and even groups gain Number, complete the pair
    ''' and decode as one UTF-16 character. Any exception returns an empty string.
    ''' </summary>
    Public Shared Function DH(Number As Byte, NumKey As Byte, txt As String) As String
        Dim work As Short
        Dim data As String = ""
        Try
            Dim i As Short
            Dim byteList(1) As Byte
            For i = 1 To Len(txt) / 4
                work = Val("&H" + Mid(txt, ((i - 1) * 4) + 1, 4)) Xor NumKey
                If (i Mod 2) = 0 Then
                    work += Number
                    byteList(1) = work
                    Dim txtData As String = System.Text.Encoding.Unicode.GetString(byteList)
                    data &= txtData
                Else
                    work -= Number
                    byteList(0) = work
                End If
            Next
        Catch
            Return ""
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Applies DH's per-group shift and XOR, but folds all groups into one value with XOR instead
    ''' of building characters.
    ''' </summary>
    Public Shared Function XorH(Number As Byte, NumKey As Byte, txt As String) As String
        Dim work As Short
        Dim data As Integer
        Dim i As Short
        Try
            For i = 1 To Len(txt) / 4
                work = Val("&H" + Mid(txt, ((i - 1) * 4) + 1, 4)) Xor NumKey
                If (i Mod 2) = 0 Then
                    work += Number
                Else
                    work -= Number
                End If
                data = data Xor work
            Next
        Catch
            Return ""
        End Try
        ' Result uses EH's 4-column hex form, so it can be compared with one EH group.
        Return Left(Hex(data) + Space(4), 4)
    End Function
#End Region
End Class
End Namespace
