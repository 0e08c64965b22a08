' Sends trace text to Business.WriteError, passing each returned id into the next Write until
' WriteLine uses it and resets it.
Imports BusLayer

Public Class DB_Trace_Listener
    Inherits TraceListener


    ''' <summary>
    ''' Shared, so all listener instances pass one id.
    ''' </summary>
    Shared err_id As Int64
    Sub New(ByVal name As String)
        MyBase.New()
        Me.Name = name
    End Sub
    Public Overrides Sub Write(ByVal message As String)
        err_id = New Business().WriteError(message, err_id)
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        Call New Business().WriteError(message, err_id)
        ' The next Write then passes zero.
        err_id = 0
    End Sub

End Class
