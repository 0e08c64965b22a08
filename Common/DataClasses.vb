''' <summary>
''' Plain field holders that carry data between the RADIUS server and DataAccess. A LoginInfo goes
''' to GetLoginInfo with LoginID, VoIP and DialedNumber set, and comes back with the account,
''' service and fees. An AccountingData is built from a session's identity and given its counters
''' and times; SetStop then fills its charging fields. The remaining types hold a live-session row,
''' a condition read with EvaluationType, or one packet-log row.
''' </summary>
Public Class LoginInfo
    Public LoginID As String
    Public VoIP As Boolean
    Public DialedNumber As String
    ''' <summary>
    ''' Stays 0 when the login has no service, and GetLoginInfo then leaves every service field at
    ''' its default.
    ''' </summary>
    Public ServiceID As Integer
    Public Password As String
    'Имя из EAPTypes
    Public EAPType As String = "None"
    Public Disable As Boolean
    ''' <summary>
    ''' Date.MaxValue when the database has no end date, so the login does not expire.
    ''' </summary>
    Public EndDate As Date
    Public ServiceDisable As Boolean
    Public Connections As Integer
    Public MaxConn As Integer
    'Время суток: начало и конец первого тарифного периода
    Public StartTime As String
    Public EndTime As String
    ''' <summary>
    ''' For VoIP this is replaced by the fees of the rate whose prefix is the longest one that
    ''' starts the dialed number.
    ''' </summary>
    Public MinuteFee As Decimal
    Public MinuteFee2 As Decimal
    Public MinTime As Integer
    Public MinTime2 As Integer
    Public KByteFee As Decimal
    Public Balance As Decimal
    Public EnableSurcharges As Boolean
    '1 - предоплата
    Public BillingModel As Integer
    Public IP As String
    Public CustomerID As Integer
End Class

Public Class AccountingData
    Public LoginID As String
    Public NasIP As String
    Public NasPort As String
    Public IP As String
    Public AcctSessionId As String
    Public StartTime As Date
    ''' <summary>
    ''' When False, SetStop turns Seconds1 and Seconds2 into minutes, each rounded up.
    ''' </summary>
    Public BySeconds As Boolean
    ''' <summary>
    ''' Session length in seconds; SetStop takes the start as Now minus this.
    ''' </summary>
    Public TotalTime As Long
    Public InOctets As Long
    Public OutOctets As Long
    Public TerminationCause As Integer
    Public CallingStationID As String
    Public DialedNumber As String
    Public VoIP As Boolean
    'Заполняет DataAccess.SetStop
    Public CustomerID As Integer
    Public ServiceID As Integer
    Public MinuteFee1 As Decimal
    Public MinuteFee2 As Decimal
    Public KByteFee As Decimal
    Public EnableSurcharges As Boolean
    ''' <summary>
    ''' Seconds1 and Seconds2 are the time inside and outside the service period. They are in
    ''' seconds when written to UsageLog and are then minutes unless BySeconds is set, so 90 becomes
    ''' 2.
    ''' </summary>
    Public Seconds1 As Long
    Public Seconds2 As Long
    ''' <summary>
    ''' Kilobytes: InOctets plus OutOctets divided by 1024, so 3072 octets give 3.
    ''' </summary>
    Public Bandwidth As Decimal

    Public Sub New(ByVal LoginID As String, ByVal NasIP As String, ByVal NasPort As String, ByVal IP As String, ByVal AcctSessionId As String, ByVal StartTime As Date)
        Me.LoginID = LoginID
        Me.NasIP = NasIP
        Me.NasPort = NasPort
        Me.IP = IP
        Me.AcctSessionId = AcctSessionId
        Me.StartTime = StartTime
    End Sub
End Class

Public Class ConnectedInfo
    Public AcctSessionId As String
    Public IP As String
    Public LoginID As String
    Public NasIP As String
    Public NASPort As String
    Public StartTime As Date
    Public ExpirationDate As Date
    Public BillingModel As Integer
    Public MinuteFee As Decimal
    Public MinuteFee2 As Decimal
    Public Balance As Decimal
    Public ServiceStart As String
    Public ServiceEnd As String
End Class

'Атрибут ответа, который добавляется, если условие выполнено
Public Class CustomAttrib
    Public Name As String
    Public Value As String
    Public EvalName As String
    Public EvalType As EvaluationType
    Public EvalValue As String
End Class

'Надбавка: Type 0 - к цене минуты, иначе за звонок
Public Class Surcharge
    Public Type As Integer
    Public Value As Decimal
    Public EvalName As String
    Public EvalType As EvaluationType
    Public EvalValue As String
End Class

Public Enum EvaluationType
    EqualTo
    NotEqualTo
    LessThan
    LessThanOrEqual
    GreaterThan
    GreaterThanOrEqual
    Contains
    StartsWith
    EndsWith
End Enum

'Строка журнала пакетов
Public Class PacketData
    Public PacketTypeName As String
    Public TargetIP As String
    'Имя атрибута -> значение, в порядке Settings.LogColumns
    Public Attribs As New Specialized.OrderedDictionary

    Public Sub New(ByVal PacketTypeName As String, ByVal TargetIP As String)
        Me.PacketTypeName = PacketTypeName
        Me.TargetIP = TargetIP
    End Sub
End Class
