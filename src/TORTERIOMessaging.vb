Imports Autodesk.AutoCAD.ApplicationServices

Namespace TORTERIOTools

    ''' <summary>
    ''' The plug-in's message log. Each message gets the next ID; MessagesShow writes the messages
    ''' after an ID to the active document's command line, so a run never waits on a dialog.
    ''' </summary>
    Public Module TORTERIOMessaging

        <Flags>
        Public Enum MsgTypes
            Msg_Debug = 1
            Msg_Info = 2
            Msg_Error = 4
            All = 7
        End Enum

        Private ReadOnly pMessages As New List(Of (ID As Long, Text As String, MsgType As MsgTypes))

        ''' <summary>
        ''' Adds a message, with its caption in front, and returns its ID. ShowNow shows it at once;
        ''' the exception's details go to the debug output.
        ''' </summary>
        Public Function MessageAdd2(ByVal Message As String, Optional ByVal Caption As String = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.Msg_Info, Optional ByVal ShowNow As Boolean = False, Optional ByVal Ex As Exception = Nothing) As Long
            Dim id As Long = pMessages.Count + 1
            pMessages.Add((id, If(String.IsNullOrEmpty(Caption), "", Caption & ": ") & Message, MsgType))
            If Ex IsNot Nothing Then Debug.Print(Ex.ToString)
            If ShowNow Then MessagesShow(id - 1, MsgType)
            Return id
        End Function

        ''' <summary>The ID of the newest message of the given types, 0 when there is none.</summary>
        Public Function MessagesLastID(Optional ByVal MsgType As MsgTypes = MsgTypes.All) As Long
            Return pMessages.Where(Function(m) (m.MsgType And MsgType) <> 0).Select(Function(m) m.ID).DefaultIfEmpty(0).Max
        End Function

        ''' <summary>
        ''' Writes the messages of the given types after AfterID to the command line.
        ''' </summary>
        Public Sub MessagesShow(ByVal AfterID As Long, Optional ByVal MsgType As MsgTypes = MsgTypes.All)
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return
            For Each m In pMessages.Where(Function(x) x.ID > AfterID AndAlso (x.MsgType And MsgType) <> 0)
                doc.Editor.WriteMessage(vbLf & m.Text)
            Next
        End Sub

        ''' <summary>
        ''' The same; the dialog options callers pass have no use on the command line.
        ''' </summary>
        Public Sub MessagesShow(ByVal AfterID As Long, ByVal MsgType As MsgTypes, ParamArray DialogOptions As Object())
            MessagesShow(AfterID, MsgType)
        End Sub

    End Module

End Namespace
