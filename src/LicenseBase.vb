''' <summary>
''' Base for one licence source. Call Initialize(securityWord) before reading or writing.
''' GetLicenseData keeps the first ReadData result.
''' </summary>
Public MustInherit Class LicenseBase

    Protected _LicenseType As LicenseType = LicenseType.None

    ''' <summary>
    ''' ライセンスタイプ
    ''' </summary>
    Public ReadOnly Property LicenseType As LicenseType
        Get
            Return _LicenseType
        End Get
    End Property

    ''' <summary>
    ''' 初期設定が済んでいるか？
    ''' </summary>
    Protected _InitialSettingCompleted As Boolean = False

    ''' <summary>
    ''' 初期設定が済んでいるか
    ''' </summary>
    Public ReadOnly Property InitialSettingCompleted As Boolean
        Get
            Return _InitialSettingCompleted
        End Get
    End Property

    ''' <summary>
    ''' 初期化されているか？
    ''' </summary>
    Protected _IsInitialized As Boolean = False

    ''' <summary>
    ''' プロパティ getter
    ''' 初期化されたかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsInitialized As Boolean
        Get
            Return _IsInitialized
        End Get
    End Property

    ''' <summary>
    ''' ライセンスデータ
    ''' </summary>
    Protected _licenseData As LicenseData

    ''' <summary>
    ''' セキュリティ文字列
    ''' </summary>
    Protected _SecurityWord As String

    ''' <summary>
    ''' 初期化処理
    ''' </summary>
    Protected MustOverride Sub Initialize()

    ''' <summary>
    ''' 初期設定処理
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub ExecInitialSetting()

    ''' <summary>
    ''' プロパティ getter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property Exists As Boolean

    ''' <summary>
    ''' 初期化処理
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="securityWord">セキュリティ文字列</param>
    Public Overridable Sub Initialize(securityWord As String)
        ' The word must be stored before the derived Initialize runs, because that override reads
        ' _SecurityWord.
        _SecurityWord = securityWord
        Initialize()
        ' Reached only when the derived Initialize returns without throwing.
        _IsInitialized = True
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="type">license type</param>
    ''' <remarks></remarks>
    Public Sub New(type As LicenseType)
        _LicenseType = type
    End Sub

    Public MustOverride Function ReadData() As LicenseData
    Public MustOverride Sub WriteData(licenseData As LicenseData)

    ''' <summary>
    ''' Reads the device only on the first call. Nothing in this class clears the cached object, so
    ''' later WriteData calls do not refresh it.
    ''' </summary>
    Public Function GetLicenseData() As LicenseData
        If IsNothing(_licenseData) Then
            _licenseData = ReadData()
        End If
        Return _licenseData
    End Function

End Class
