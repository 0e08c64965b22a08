'Бизнес-логика, которую сервер вызывает для каждого пакета
Public Interface IBusiness
    Function Authenticate(ByVal Packet As RadiusPacket) As Integer
    Sub AccountingStart(ByVal Packet As RadiusPacket)
    Sub AccountingOther(ByVal Packet As RadiusPacket)
    Sub AccountingStop(ByVal Packet As RadiusPacket)
    Sub OnForwardRequest(ByVal Packet As RadiusPacket, ByVal TargetIP As String)
    Sub OnForwardAccounting(ByVal Packet As RadiusPacket, ByVal TargetIP As String)
    Sub OnForwardToNAS(ByVal Packet As RadiusPacket, ByVal TargetIP As String)
    Sub LoadConfig()
    Function LoadClients() As ClientsCollection
    ''' <summary>
    ''' An ErrorID of 0 starts a new error record and returns its id; a nonzero id adds to that
    ''' record, as DataAccess.WriteError does.
    ''' </summary>
    Function WriteError(ByVal Message As String, Optional ByVal ErrorID As Long = 0) As Long
    ''' <summary>
    ''' This and ScheduledMaintenance take one Object argument, the shape of a
    ''' System.Threading.TimerCallback.
    ''' </summary>
    Sub NotifyByEmail(ByVal State As Object)
    Sub ScheduledMaintenance(ByVal State As Object)
End Interface
