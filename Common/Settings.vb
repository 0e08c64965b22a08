'Настройки сервера; DataAccess.LoadConfig заполняет их из базы
Public Class Settings
    Public Shared BusLayerCode As Integer
    Public Shared PacketLog As Boolean
    Public Shared EnableVoIP As Boolean
    Public Shared VoIP_Check_Password As Boolean
    Public Shared BySeconds As Boolean
    Public Shared Acct_Interim_Interval As Integer
    Public Shared LoadCustomAttributes As Boolean
    Public Shared LogMode As New TraceSwitch("LogMode", "RADIUS server log level")
    Public Shared VoIP_Call_Type As String = ""
    Public Shared VoIP_Call_Origin As String = ""
    Public Shared VoIP_Disconnect_Causes_Charged As String = ""
    Public Shared DisconnectMessage As Boolean
    Public Shared Clients As New ClientsCollection
    Public Shared SMTP_Server As String = ""
    Public Shared Notif_Credit_Lessthan As Decimal
    Public Shared Notif_Days_Befor As Integer
    'Атрибуты, которые пишутся в журнал пакетов
    Public Shared LogColumns As New Specialized.StringCollection
    Public Shared RadiusLog As New EventLog("Application", ".", "DrariTor")
End Class

'Клиенты RADIUS (NAS) по IP-адресу
Public Class ClientsCollection
    Inherits Hashtable

    'Nothing, если адрес не клиент
    Public Function GetClient(ByVal NasIP As String) As ClientInfo
        Return Me(NasIP)
    End Function
End Class

Public Class ClientInfo
    Public Secret As String
    'Порт для Disconnect-Request; 0 - клиент их не принимает
    Public IncomingPort As Integer
End Class

Public Class Repository
    'Пакеты Accounting-Start по h323-conf-id
    Public Shared StartPackets As Hashtable = Hashtable.Synchronized(New Hashtable)
End Class
