''' <summary>
''' Shows the search's errors through TORTERIOMessaging on the command line, with no message box.
''' </summary>
Public Class LogHandler
    Public Shared Sub ShowError(ByVal Source As Type, ByVal Message As String, ByVal Ex As Exception)
        TORTERIOTools.TORTERIOMessaging.MessageAdd2(Message, Source.Name, TORTERIOTools.TORTERIOMessaging.MsgTypes.Msg_Error, True, Ex)
    End Sub
End Class
