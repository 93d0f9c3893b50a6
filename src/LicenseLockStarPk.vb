' Connects the abstract license model to USB keys. The shared finders wrap each device GUID in an
' instance. Initialize unlocks the key's control area, first with the security word and then with
' ADMIN_PASSWORD_DEFAULT, and ExecInitialSetting sets up a key that only accepted the default. The
' control area supplies 製品番号, 読込みパスワード and 書込みパスワード, which ReadData and WriteData use to reach the
' user area, converted between LicenseData and the 64-byte LockStarPkUserAreaData layout by
' Marshal copies. Initialize(securityWord) must succeed before the data methods, since those three
' properties start unset.
Imports System.Runtime.InteropServices

''' <summary>
''' Managed mirror of the control-area record exchanged with LockStarPkIf. With default sequential
''' layout it marshals to 52 bytes: 16 for the Guid, 8 for the two password Int32s, 16 for the fixed
''' key array and 12 for the three trailing Int32s.
''' </summary>
Public Structure SKCONTROLDATA
    Public guidDevelop As Guid
    Public dwRdPasswd As Int32
    Public dwWrPasswd As Int32
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public byEncryptKey As Byte()
    Public dwValidateOption As Int32
    Public dwStartDate As Int32
    Public dwEndDate As Int32

    ''' <summary>
    ''' A new structure has a null byEncryptKey, so this allocates the 16 bytes that SizeConst
    ''' declares before the record is marshaled.
    ''' </summary>
    Public Sub Initialize()
        byEncryptKey = New Byte(16 - 1) {}
    End Sub
End Structure

''' <summary>
''' User-area layout, 64 bytes when marshaled: シリアル番号 at offset 0, the three key bytes at 4-6, 予備1
''' at 7 so that ユーザーID lands on 8 and ユーザーパスワード on 12, the three 土木 bytes at 16-18, 予備2 at 19-23
''' and 予備残り at 24-63.
''' </summary>
Public Structure LockStarPkUserAreaData
    Public シリアル番号 As Integer
    Public 暗号キー1 As Byte
    Public 暗号キー2 As Byte
    Public 暗号キー3 As Byte
    Public 予備1 As Byte
    Public ユーザーID As Integer
    Public ユーザーパスワード As Integer
    Public 土木マスターバージョン As Byte
    Public 土木マスターモード As Byte
    Public 土木マスターライセンス As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=5)> Public 予備2 As Byte()
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)> Public 予備残り As Byte()

    ''' <summary>
    ''' Both reserve arrays must exist at their SizeConst lengths before StructureToPtr runs, and
    ''' they start as all zeros.
    ''' </summary>
    Public Sub Initialize()
        予備2 = New Byte(5 - 1) {}
        予備残り = New Byte(40 - 1) {}
    End Sub
End Structure

Public Class LicenseLockStarPk

    Inherits LicenseBase

    ''' <summary>
    ''' Admin password tried after the security word fails; a key that accepts it is treated as not
    ''' yet set up.
    ''' </summary>
    Public Const ADMIN_PASSWORD_DEFAULT As String = "12345678"
    ''' <summary>
    ''' Fixed values that SetInitialSettingData assigns before WriteControlArea stores them on the
    ''' key.
    ''' </summary>
    Public Const READ_PASSWORD As Integer = 6422642
    Public Const WRITE_PASSWORD As Integer = 6292256

    ''' <summary>
    ''' Holds the security word from Initialize; ExecInitialSetting makes it the key's admin
    ''' password.
    ''' </summary>
    Private _AdminPasswordSk As String = Nothing

#Region "プロパティ"
    Public Property USBキー番号 As Guid = Nothing
    Public Property 管理者パスワード As String
    Public Property 製品番号 As Guid
    Public Property 読込みパスワード As Integer
    Public Property 書込みパスワード As Integer
    Public Property コントロールエリア生データ As Byte()
    ''' <summary>
    ''' The admin password the key last accepted; ReadControlArea(), WriteControlArea and
    ''' ChangeAdminPassword all authenticate with it.
    ''' </summary>
    Public Property CurrentAdminPassword As String = Nothing

    Public Overrides ReadOnly Property Exists As Boolean
        Get
            ' exists_ starts False, so the property reports False unless LockStarPkIf.Exists sets
            ' it.
            Dim exists_ As Boolean
            LockStarPkIf.Exists(Me.USBキー番号, exists_)
            Return exists_
        End Get
    End Property

#End Region

#Region "ライセンス取得"

    ''' <summary>
    ''' Wraps only the first device GUID reported, and returns Nothing both when no list comes back
    ''' and when the list is empty.
    ''' </summary>
    Public Shared Function GetLicense() As LicenseBase
        Dim devices As System.Collections.Generic.List(Of Guid) = Nothing
        LockStarPkIf.GetDevices(devices)

        If IsNothing(devices) Then
            Return Nothing
        ElseIf devices.Count = 0 Then
            Return Nothing
        End If

        Dim keyNo As Guid = devices(0)
        Dim lic As LicenseBase = New LicenseLockStarPk(keyNo)
        Return lic

    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when no device is found; otherwise it returns one
    ''' uninitialized instance per device GUID, in the order reported.
    ''' </summary>
    Public Shared Function GetAllLicenses() As System.Collections.Generic.List(Of LicenseBase)
        Dim devices As System.Collections.Generic.List(Of Guid) = Nothing
        LockStarPkIf.GetDevices(devices)

        If IsNothing(devices) Then
            Return Nothing
        ElseIf devices.Count = 0 Then
            Return Nothing
        End If

        Dim licenses As System.Collections.Generic.List(Of LicenseBase) = New List(Of LicenseBase)
        For Each devNo As Guid In devices
            Dim lic As LicenseLockStarPk = New LicenseLockStarPk(devNo)
            licenses.Add(lic)
        Next

        Return licenses

    End Function

#End Region

#Region "コンストラクタ"

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="usgKeyNo">LockStarPKキー番号</param>
    Public Sub New(usgKeyNo As Guid)
        MyBase.New(LicenseType.LockStarPk)

        Me.USBキー番号 = usgKeyNo
    End Sub

#End Region

    ''' <summary>
    ''' 初期化処理
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initialize()

        ' This check runs before any device access, so a missing security word fails at once and
        ' the base Initialize(securityWord) never sets _IsInitialized.
        If String.IsNullOrEmpty(_SecurityWord) Then
            Throw New InvalidOperationException("セキュリティ文字列が設定されていません。")
        End If

        ' 管理者パスワード：セキュリティ文字列
        Try
            ' First attempt uses the security word as admin password; if the key accepts it, the
            ' key is already set up.
            _AdminPasswordSk = _SecurityWord
            ReadControlArea(_AdminPasswordSk)
            CurrentAdminPassword = _AdminPasswordSk
            _InitialSettingCompleted = True
        Catch ex As Exception
            ' 管理者パスワード：初期設定パスワード
            Try
                ' Fallback for a key that still answers to ADMIN_PASSWORD_DEFAULT: the key is
                ' marked as needing ExecInitialSetting, and _AdminPasswordSk still holds the
                ' security word for that step.
                ReadControlArea(ADMIN_PASSWORD_DEFAULT)
                CurrentAdminPassword = ADMIN_PASSWORD_DEFAULT
                _InitialSettingCompleted = False
                _IsInitialized = True
            Catch ex2 As Exception
                ' Reached when both passwords fail; the error from the default attempt is kept as
                ' InnerException.
                Throw New InvalidOperationException("コントロールエリアにアクセスできません。", ex2)
            End Try
        End Try

    End Sub

#Region "LockStarPK初期設定処理"

    Public Overrides Sub ExecInitialSetting()

        ' The admin password is switched first, so WriteControlArea authenticates with the new
        ' CurrentAdminPassword. If any step throws, InitialSettingCompleted stays False.
        If Not Me.InitialSettingCompleted Then
            ChangeAdminPassword(_AdminPasswordSk)
            SetInitialSettingData()
            WriteControlArea()
            _InitialSettingCompleted = True
        End If

    End Sub

    Public Sub ChangeAdminPassword(newPassword As String)

        ' A return of 0 means success, and only then does CurrentAdminPassword move to
        ' newPassword; otherwise it keeps its old value.
        Dim ret As Integer = LockStarPkIf.ChangeAdminPassword(Me.USBキー番号, CurrentAdminPassword, newPassword, Nothing)
        Select Case ret
            Case 0
                CurrentAdminPassword = newPassword
            Case Else
                Throw New InvalidOperationException("パスワードの更新に失敗しました。")
        End Select
    End Sub

    ''' <summary>
    ''' Control Areaテーブルを読み込む
    ''' </summary>
    ''' <remarks>初期設定データがあらかじめ設定されている事</remarks>
    Public Sub ReadControlArea()
        ' Uses the password left by Initialize or ChangeAdminPassword, so Initialize must have
        ' succeeded first.
        ReadControlArea(CurrentAdminPassword)
    End Sub

    ''' <summary>
    ''' Control Areaテーブルを読み込む
    ''' </summary>
    ''' <remarks>
    ''' 管理者パスワードはNotNothingである事
    ''' </remarks>
    Private Sub ReadControlArea(adminPassword As String)
        Dim skControlData As SKCONTROLDATA = New SKCONTROLDATA()
        skControlData.Initialize()

        Dim ret As Integer = LockStarPkIf.ReadControlArea(USBキー番号, adminPassword, skControlData)
        ' A non-zero return throws before any property changes, so the previous values survive;
        ' Initialize relies on this throw to detect a rejected password.
        If ret <> 0 Then
            Throw New InvalidOperationException("コントロールアリアの読み出しに失敗しました。")
        End If

        製品番号 = skControlData.guidDevelop
        読込みパスワード = skControlData.dwRdPasswd
        書込みパスワード = skControlData.dwWrPasswd
        コントロールエリア生データ = SkContorlDataToBytes(skControlData)
    End Sub

    ''' <summary>
    ''' Each call draws a new random GUID for 製品番号.
    ''' </summary>
    Private Sub SetInitialSettingData()
        製品番号 = System.Guid.NewGuid
        読込みパスワード = READ_PASSWORD
        書込みパスワード = WRITE_PASSWORD
    End Sub

    ''' <summary>
    ''' Control Areaテーブルへの書き込み
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteControlArea()

        ' Only the GUID and the two passwords are filled in, so byEncryptKey is written as 16 zero
        ' bytes and the option and date fields as 0.
        Dim skControlData As SKCONTROLDATA = New SKCONTROLDATA()
        skControlData.Initialize()
        skControlData.guidDevelop = 製品番号
        skControlData.dwRdPasswd = 読込みパスワード
        skControlData.dwWrPasswd = 書込みパスワード

        Dim ret As Integer = LockStarPkIf.WriteControlArea(USBキー番号, CurrentAdminPassword, skControlData)
        If ret <> 0 Then
            Throw New InvalidOperationException("コントロールアリアの書き込みに失敗しました。")
        End If

        コントロールエリア生データ = SkContorlDataToBytes(skControlData)
    End Sub

#End Region

    ''' <summary>
    ''' Copies the record's unmanaged layout (52 bytes, as laid out in SKCONTROLDATA) through a
    ''' temporary HGlobal buffer, which is freed after the copy.
    ''' </summary>
    Private Function SkContorlDataToBytes(controlData As SKCONTROLDATA) As Byte()
        Dim size As Integer = Marshal.SizeOf(controlData)
        Dim bytes As Byte() = New Byte(size - 1) {}
        Dim buf As IntPtr = Marshal.AllocHGlobal(size)
        Marshal.StructureToPtr(controlData, buf, True)
        Marshal.Copy(buf, bytes, 0, size)
        Marshal.FreeHGlobal(buf)
        Return bytes
    End Function

#Region "ユーザーエリア"

    ''' <summary>
    ''' userAreaBytes must hold at least the 64 bytes of the layout, because exactly that many are
    ''' copied into the buffer; any extra bytes are ignored.
    ''' </summary>
    Private Function UserAreaBytesToStructure(userAreaBytes As Byte()) As LockStarPkUserAreaData
        Dim userAreaData As LockStarPkUserAreaData = New LockStarPkUserAreaData()
        userAreaData.Initialize()
        Dim size As Integer = Marshal.SizeOf(userAreaData)
        Dim buf As IntPtr = Marshal.AllocHGlobal(size)
        Marshal.Copy(userAreaBytes, 0, buf, size)

        Dim tempObj As Object = Marshal.PtrToStructure(buf, GetType(LockStarPkUserAreaData))
        Dim temp As LockStarPkUserAreaData = If(tempObj Is Nothing, Nothing, DirectCast(tempObj, LockStarPkUserAreaData))
        userAreaData = temp

        Marshal.FreeHGlobal(buf)

        Return userAreaData

    End Function

    ''' <summary>
    ''' Reverse of UserAreaBytesToStructure: marshals the structure into a 64-byte buffer and copies
    ''' it out.
    ''' </summary>
    Private Function UserAreaStructureToBytes(userAreaStructure As LockStarPkUserAreaData) As Byte()
        Dim size As Integer = Marshal.SizeOf(userAreaStructure)
        Dim bytes As Byte() = New Byte(size - 1) {}
        Dim buf As IntPtr = Marshal.AllocHGlobal(size)
        Marshal.StructureToPtr(userAreaStructure, buf, True)
        Marshal.Copy(buf, bytes, 0, size)
        Marshal.FreeHGlobal(buf)
        Return bytes
    End Function

    Public Overrides Function ReadData() As LicenseData

        Dim userAreaData As Byte() = Nothing
        ' The user area is addressed with 製品番号 and 読込みパスワード from the control area, so
        ' ReadControlArea or ExecInitialSetting must have filled them. The base GetLicenseData
        ' caches the first result.
        Dim ret As Integer = LockStarPkIf.ReadUserArea(製品番号, 読込みパスワード, userAreaData)

        If ret <> 0 Then
            Throw New InvalidOperationException("データの読み出しに失敗しました。")
        End If

        Dim usrAreaStructure As LockStarPkUserAreaData = UserAreaBytesToStructure(userAreaData)

        ' 生データ keeps the whole array as returned, not only the 64 bytes decoded.
        Dim licenseData As LicenseData = New LicenseData(LicenseType.LockStarPk) With {
            .シリアル番号 = usrAreaStructure.シリアル番号,
            .暗号キー1 = usrAreaStructure.暗号キー1,
            .暗号キー2 = usrAreaStructure.暗号キー2,
            .暗号キー3 = usrAreaStructure.暗号キー3,
            .ユーザーID = usrAreaStructure.ユーザーID,
            .ユーザーパスワード = usrAreaStructure.ユーザーパスワード,
            .土木マスターバージョン = usrAreaStructure.土木マスターバージョン,
            .土木マスターモード = usrAreaStructure.土木マスターモード,
            .土木マスターライセンス = usrAreaStructure.土木マスターライセンス,
            .生データ = userAreaData
            }

        Return licenseData

    End Function

    Public Overrides Sub WriteData(licenseData As LicenseData)
        If IsNothing(licenseData) Then
            Throw New ArgumentException("licenseDataがNullです。")
        End If

        ' 構造体に設定
        Dim usrAreaStructure As LockStarPkUserAreaData = New LockStarPkUserAreaData()
        ' Because the structure is new, 予備1, 予備2 and 予備残り are written as zeros, replacing whatever
        ' the key held there.
        usrAreaStructure.Initialize()
        usrAreaStructure.シリアル番号 = licenseData.シリアル番号
        usrAreaStructure.暗号キー1 = licenseData.暗号キー1
        usrAreaStructure.暗号キー2 = licenseData.暗号キー2
        usrAreaStructure.暗号キー3 = licenseData.暗号キー3
        usrAreaStructure.ユーザーID = licenseData.ユーザーID
        usrAreaStructure.ユーザーパスワード = licenseData.ユーザーパスワード
        usrAreaStructure.土木マスターバージョン = licenseData.土木マスターバージョン
        usrAreaStructure.土木マスターモード = licenseData.土木マスターモード
        usrAreaStructure.土木マスターライセンス = licenseData.土木マスターライセンス

        ' 構造体をバイト配列に変換
        Dim usrAreaBytes As Byte() = UserAreaStructureToBytes(usrAreaStructure)

        ' Uses 製品番号 and 書込みパスワード, the same control-area values that ReadData depends on.
        Dim ret As Integer = LockStarPkIf.WriteUserArea(製品番号, 書込みパスワード, usrAreaBytes)

        If ret <> 0 Then
            Throw New InvalidOperationException("データの書き込みに失敗しました。")
        End If

        ' 生データ is replaced only after a successful write, so it matches what was just written.
        licenseData.生データ = usrAreaBytes
    End Sub

#End Region


End Class
