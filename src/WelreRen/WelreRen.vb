Namespace WelreRen

''' <summary>
''' SuperPro key access for NorsaVik over SuperProNativeApi: finds the key, reads its cells and
''' releases the licence. Each call returns -1 on success, else 0 with the reason in strMessage.
''' </summary>
Public Class WelreRen

    ''' <summary>
    ''' The product's developer ID. Placeholder: the real ID is not part of this source.
    ''' </summary>
    Private Const DEVELOPER_ID As Integer = 0
    Private Const SP_SUCCESS As Short = 0
    ''' <summary>
    ''' Size in bytes of the API packet that every call after RNBOsproFormatPacket works on.
    ''' </summary>
    Private Const API_PACKET_SIZE As Integer = 1028

    Private ReadOnly _packet(API_PACKET_SIZE - 1) As Byte

    Public Property SP_SUBLICENSEADDRESS As String = ""
    Public Property SP_Protocol As Short = 0
    ''' <summary>
    ''' 0: the local key, 2: the server at SP_IPAddress, 3: a search for a network server, -1:
    ''' every mode.
    ''' </summary>
    Public Property SP_ServerName As Short = 0
    Public Property SP_IPAddress As String = ""

    Private Function ContactServer() As String
        Select Case SP_ServerName
            Case 2
                Return SP_IPAddress
            Case 3
                Return "RNBO_SPN_BROADCAST"
            Case -1
                Return "RNBO_SPN_ALL_MODES"
            Case Else
                Return "RNBO_STANDALONE"
        End Select
    End Function

    Private Function Result(status As Short, ByRef strMessage As String, action As String) As Integer
        If status = SP_SUCCESS Then Return -1
        strMessage = "SuperPro: " & action & " に失敗しました。(status " & status & ")"
        Return 0
    End Function

    Public Function Initialize(ByRef strMessage As String) As Integer
        Dim status As Short = SuperProNativeApi.RNBOsproFormatPacket(_packet, _packet.Length)
        If status = SP_SUCCESS Then status = SuperProNativeApi.RNBOsproInitialize(_packet)
        If status = SP_SUCCESS Then status = SuperProNativeApi.RNBOsproSetContactServer(_packet, ContactServer())
        If status = SP_SUCCESS AndAlso SP_Protocol > 0 Then status = SuperProNativeApi.RNBOsproSetProtocol(_packet, SP_Protocol)
        If status = SP_SUCCESS Then status = SuperProNativeApi.RNBOsproFindFirstUnit(_packet, DEVELOPER_ID)
        If status = SP_SUCCESS AndAlso SP_SUBLICENSEADDRESS.Length > 0 Then
            status = SuperProNativeApi.RNBOsproGetSubLicense(_packet, CShort(SP_SUBLICENSEADDRESS))
        End If
        Return Result(status, strMessage, "キーの検索")
    End Function

    ''' <summary>
    ''' Reads one cell; strGetData gets it as hex text.
    ''' </summary>
    Public Function Read(ByRef strMessage As String, address As Integer, ByRef strGetData As String) As Integer
        Dim data As Integer
        Dim status As Short = SuperProNativeApi.RNBOsproRead(_packet, address, data)
        If status = SP_SUCCESS Then strGetData = Hex(data)
        Return Result(status, strMessage, "セルの読み込み")
    End Function

    Public Function ReleaseLicense(ByRef strMessage As String, cellAddress As Short, ByRef numOfLic As Integer) As Integer
        Return Result(SuperProNativeApi.RNBOsproReleaseLicense(_packet, cellAddress, numOfLic), strMessage, "ライセンスの解放")
    End Function

End Class

End Namespace
