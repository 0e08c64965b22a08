'Атрибут словаря RADIUS
Public Class Attribute
    Public Name As String
    Public Code As Integer
    'integer, string, ipaddr, date, octets
    Public Type As String
    'Для VSA: код производителя и номер атрибута
    Public Vendor As Integer
    Public VSACode As Integer
    'Сколько раз атрибут может стоять в пакете каждого типа
    Public UsedIn As New Generic.Dictionary(Of PacketType, Integer)

    Public Sub New(ByVal Name As String, ByVal Code As Integer, ByVal Type As String)
        Me.Name = Name
        Me.Code = Code
        Me.Type = Type
    End Sub

    Public Sub New(ByVal Name As String, ByVal Code As Integer, ByVal Type As String, ByVal VSACode As Integer, ByVal Vendor As Integer)
        Me.New(Name, Code, Type)
        Me.VSACode = VSACode
        Me.Vendor = Vendor
    End Sub
End Class
