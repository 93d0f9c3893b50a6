''' <summary>
''' Holds one licence's fields as read from a key or as they will be written. LicenseType is fixed
''' when the object is built.
''' </summary>
Public Class LicenseData

    Private _LicenseType As LicenseType = LicenseType.None

    Public ReadOnly Property LicenseType As LicenseType
        Get
            Return _LicenseType
        End Get
    End Property

    ''' <summary>
    ''' シリアル番号
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Private _シリアル番号 As Integer

    ''' <summary>
    ''' 暗号キー1
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Private _暗号キー1 As Byte

    ''' <summary>
    ''' 暗号キー2
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Private _暗号キー2 As Byte

    ''' <summary>
    ''' 暗号キー3
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Private _暗号キー3 As Byte

    ''' <summary>
    ''' ユーザーID
    ''' </summary>
    ''' <remarks></remarks>
    Private _ユーザーID As Integer

    ''' <summary>
    ''' ユーザーパスワード
    ''' </summary>
    ''' <remarks></remarks>
    Private _ユーザーパスワード As Integer

    ''' <summary>
    ''' 土木マスターバージョン
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Private _土木マスターバージョン As Byte

    ''' <summary>
    ''' 土木マスターモード
    ''' </summary>
    Private _土木マスターモード As Byte

    ''' <summary>
    ''' 土木マスターライセンス数
    ''' </summary>
    Private _土木マスターライセンス As Byte

    ''' <summary>
    ''' 生データ
    ''' </summary>
    Private _生データ As Byte()

    ''' <summary>
    ''' シリアル番号
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Public Property シリアル番号() As Integer
        Get
            Return _シリアル番号
        End Get
        Set
            _シリアル番号 = Value
        End Set
    End Property

    ''' <summary>
    ''' 暗号キー1
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Public Property 暗号キー1() As Byte
        Get
            Return _暗号キー1
        End Get
        Set
            _暗号キー1 = Value
        End Set
    End Property

    ''' <summary>
    ''' 暗号キー2
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Public Property 暗号キー2() As Byte
        Get
            Return _暗号キー2
        End Get
        Set
            _暗号キー2 = Value
        End Set
    End Property

    ''' <summary>
    ''' 暗号キー3
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Public Property 暗号キー3() As Byte
        Get
            Return _暗号キー3
        End Get
        Set
            _暗号キー3 = Value
        End Set
    End Property

    ''' <summary>
    ''' ユーザーID
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ユーザーID() As Integer
        Get
            Return _ユーザーID
        End Get
        Set
            _ユーザーID = Value
        End Set
    End Property

    ''' <summary>
    ''' ユーザーパスワード
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ユーザーパスワード() As Integer
        Get
            Return _ユーザーパスワード
        End Get
        Set
            _ユーザーパスワード = Value
        End Set
    End Property

    ''' <summary>
    ''' 土木マスターバージョン
    ''' </summary>
    ''' <remarks>未使用</remarks>
    Public Property 土木マスターバージョン() As Byte
        Get
            Return _土木マスターバージョン
        End Get
        Set
            _土木マスターバージョン = Value
        End Set
    End Property

    ''' <summary>
    ''' 土木マスターモード
    ''' </summary>
    Public Property 土木マスターモード() As Byte
        Get
            Return _土木マスターモード
        End Get
        Set
            _土木マスターモード = Value
        End Set
    End Property

    ''' <summary>
    ''' 土木マスターライセンス数
    ''' </summary>
    Public Property 土木マスターライセンス() As Byte
        Get
            Return _土木マスターライセンス
        End Get
        Set
            _土木マスターライセンス = Value
        End Set
    End Property

    ''' <summary>
    ''' 生データ
    ''' </summary>
    ''' <remarks></remarks>
    Public Property 生データ() As Byte()
        Get
            Return _生データ
        End Get
        Set
            _生データ = Value
        End Set
    End Property

    ''' <summary>
    ''' There is no setter, so the type chosen here stays for the object's lifetime.
    ''' </summary>
    Public Sub New(type As LicenseType)
        _LicenseType = type
    End Sub

End Class
