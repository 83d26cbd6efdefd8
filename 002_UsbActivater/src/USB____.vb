''' <summary>
''' Serializable container for one USB drive's licence data: a fixed 101-slot table of ライセンス管理簿構造
''' entries reached through a default indexed property, plus scalar properties for the drive's
''' product name, manufacturing info, capacity, signature, info-file size, volume number, licence
''' counts, expiry date, month count and charge count. Because the class is marked Serializable, a
''' formatter that honours the attribute persists the private backing fields directly, and the
''' properties add no checks.
''' </summary>
<System.Serializable()> _
Public Class USB情報構造
    ''' <summary>
    ''' The bound 100 gives slots 0 to 100, so index 101 or -1 throws IndexOutOfRangeException from
    ''' both get and set.
    ''' </summary>
    Private _ライセンス管理簿(100) As ライセンス管理簿構造

    ''' <summary>
    ''' As the Default property, it lets callers write info(5) in place of info.ライセンス管理簿(5).
    ''' </summary>
    Default Public Property [ライセンス管理簿](ByVal 要素番号 As Integer) As ライセンス管理簿構造
        Get
            Return Me._ライセンス管理簿(要素番号)
        End Get
        Set(ByVal value As ライセンス管理簿構造)
            Me._ライセンス管理簿(要素番号) = value
        End Set
    End Property

    Private _USB商品名 As String
    Public Property [USB商品名]() As String
        Get
            Return Me._USB商品名
        End Get
        Set(ByVal value As String)
            Me._USB商品名 = value
        End Set
    End Property

    Private _USB製造情報 As String
    Public Property [USB製造情報]() As String
        Get
            Return Me._USB製造情報
        End Get
        Set(ByVal value As String)
            Me._USB製造情報 = value
        End Set
    End Property

    Private _USBドライブ容量 As Long
    Public Property [USBドライブ容量]() As Long
        Get
            Return Me._USBドライブ容量
        End Get
        Set(ByVal value As Long)
            Me._USBドライブ容量 = value
        End Set
    End Property

    Private _USB署名 As String
    Public Property [USB署名]() As String
        Get
            Return Me._USB署名
        End Get
        Set(ByVal value As String)
            Me._USB署名 = value
        End Set
    End Property

    Private _情報ファイルサイズ As Long
    Public Property [情報ファイルサイズ]() As Long
        Get
            Return Me._情報ファイルサイズ
        End Get
        Set(ByVal value As Long)
            Me._情報ファイルサイズ = value
        End Set
    End Property

    Private _ボリューム番号 As String
    Public Property [ボリューム番号]() As String
        Get
            Return Me._ボリューム番号
        End Get
        Set(ByVal value As String)
            Me._ボリューム番号 = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here ties this count to 契約ライセンス数 or to the number of filled table slots.
    ''' </summary>
    Private _使用ライセンス数 As Integer
    Public Property [使用ライセンス数]() As Integer
        Get
            Return Me._使用ライセンス数
        End Get
        Set(ByVal value As Integer)
            Me._使用ライセンス数 = value
        End Set
    End Property

    Private _契約ライセンス数 As Integer
    Public Property [契約ライセンス数]() As Integer
        Get
            Return Me._契約ライセンス数
        End Get
        Set(ByVal value As Integer)
            Me._契約ライセンス数 = value
        End Set
    End Property

    ''' <summary>
    ''' Holds Date's default value until it is assigned.
    ''' </summary>
    Private _使用期限日 As Date
    Public Property [使用期限日]() As Date
        Get
            Return Me._使用期限日
        End Get
        Set(ByVal value As Date)
            Me._使用期限日 = value
        End Set
    End Property

    Private _使用月数 As Integer
    Public Property [使用月数]() As Integer
        Get
            Return Me._使用月数
        End Get
        Set(ByVal value As Integer)
            Me._使用月数 = value
        End Set
    End Property

    Private _チャージ本数 As Long
    Public Property [チャージ本数]() As Long
        Get
            Return Me._チャージ本数
        End Get
        Set(ByVal value As Long)
            Me._チャージ本数 = value
        End Set
    End Property

End Class
