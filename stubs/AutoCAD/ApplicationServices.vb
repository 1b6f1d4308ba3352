' Stand-in for the AutoCAD .NET API: documents, the document manager and system variables
' (Autodesk.AutoCAD.ApplicationServices). The host that does AutoCAD's part (example/) opens and
' closes documents here and raises their command events through Document.RaiseCommand.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property
    End Class

    Namespace Core
        Public Class Application
            Private Shared ReadOnly pVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Public Shared ReadOnly Property DocumentManager As New DocumentCollection
            Public Shared Event SystemVariableChanged(sender As Object, e As SystemVariableChangedEventArgs)

            Public Shared Function GetSystemVariable(name As String) As Object
                ' AutoCAD reports an unknown variable name with its own runtime exception; this
                ' stub throws an ArgumentException instead, and it knows only the names
                ' SetSystemVariable has stored.
                If Not pVariables.ContainsKey(name) Then Throw New ArgumentException("eInvalidInput: " & name)
                Return pVariables(name)
            End Function

            Public Shared Sub SetSystemVariable(name As String, value As Object)
                ' The stub stores any name with any value, unlike AutoCAD, which rejects unknown
                ' variables and values of the wrong type.
                pVariables(name) = value
                RaiseEvent SystemVariableChanged(Nothing, New SystemVariableChangedEventArgs(name.ToUpper))
            End Sub
        End Class
    End Namespace

    Public Class SystemVariableChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document

        Public Sub New(document As Document)
            Me.Document = document
        End Sub
    End Class

    ''' <summary>
    ''' AutoCAD's DocumentDestroyedEventArgs carries the closed file's name; this stub's carries
    ''' nothing.
    ''' </summary>
    Public Class DocumentDestroyedEventArgs
        Inherits EventArgs
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs
        Public ReadOnly Property GlobalCommandName As String

        Public Sub New(globalCommandName As String)
            Me.GlobalCommandName = globalCommandName.ToUpper
        End Sub
    End Class

    Public Class UnknownCommandEventArgs
        Inherits CommandEventArgs

        Public Sub New(globalCommandName As String)
            MyBase.New(globalCommandName)
        End Sub
    End Class

    Public Class LayoutSwitchingEventArgs
        Inherits EventArgs
        Public ReadOnly Property OldLayout As String
        Public ReadOnly Property NewLayout As String

        Public Sub New(oldLayout As String, newLayout As String)
            Me.OldLayout = oldLayout
            Me.NewLayout = newLayout
        End Sub
    End Class

    Public Class LayoutSwitchedEventArgs
        Inherits EventArgs
        Public ReadOnly Property NewLayout As String

        Public Sub New(newLayout As String)
            Me.NewLayout = newLayout
        End Sub
    End Class

    Public Class DocumentLock
        Implements IDisposable

        ''' <summary>
        ''' An empty body: LockDocument locks nothing here, whereas in AutoCAD the lock holds until
        ''' Dispose releases it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The open documents; Open and CloseAndDiscard raise the manager's events.</summary>
    Public Class DocumentCollection
        Private ReadOnly pDocuments As New List(Of Document)
        Public Property MdiActiveDocument As Document
        Public Event DocumentCreateStarted(sender As Object, e As DocumentCollectionEventArgs)
        Public Event DocumentCreated(sender As Object, e As DocumentCollectionEventArgs)
        Public Event DocumentActivated(sender As Object, e As DocumentCollectionEventArgs)
        Public Event DocumentToBeDestroyed(sender As Object, e As DocumentCollectionEventArgs)
        Public Event DocumentDestroyed(sender As Object, e As DocumentDestroyedEventArgs)

        ''' <summary>Reads the drawing file and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(IO.Path.GetFullPath(fileName), FileOpenMode.OpenForReadAndAllShare, True, "")
            RaiseEvent DocumentCreateStarted(Me, New DocumentCollectionEventArgs(Nothing))
            Dim doc As New Document(db)
            pDocuments.Add(doc)
            ' As in AutoCAD, the new document becomes the active one only after DocumentCreated.
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(doc))
            MdiActiveDocument = doc
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(doc))
            Return doc
        End Function

        Friend Sub Close(doc As Document)
            RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(doc))
            pDocuments.Remove(doc)
            RaiseEvent DocumentDestroyed(Me, New DocumentDestroyedEventArgs)
            MdiActiveDocument = pDocuments.LastOrDefault
            If MdiActiveDocument IsNot Nothing Then RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(MdiActiveDocument))
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New EditorInput.Editor
        Public Event CommandWillStart(sender As Object, e As CommandEventArgs)
        Public Event CommandEnded(sender As Object, e As CommandEventArgs)
        Public Event CommandCancelled(sender As Object, e As CommandEventArgs)
        Public Event CommandFailed(sender As Object, e As CommandEventArgs)
        Public Event UnknownCommand(sender As Object, e As UnknownCommandEventArgs)
        Public Event LayoutSwitching(sender As Object, e As LayoutSwitchingEventArgs)
        Public Event LayoutSwitched(sender As Object, e As LayoutSwitchedEventArgs)

        Friend Sub New(database As Database)
            Me.Database = database
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Database.Filename
            End Get
        End Property

        ''' <summary>Every stand-in document is read from a file.</summary>
        Public ReadOnly Property IsNamedDrawing As Boolean = True

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        Public Sub CloseAndDiscard()
            Application.DocumentManager.Close(Me)
        End Sub

        ''' <summary>
        ''' Stand-in only: the host raises CommandWillStart, CommandEnded, CommandCancelled,
        ''' CommandFailed or UnknownCommand for a command, by the event's name.
        ''' </summary>
        Public Sub RaiseCommand(eventName As String, globalCommandName As String)
            Dim e As New CommandEventArgs(globalCommandName)
            Select Case eventName
                Case "CommandWillStart" : RaiseEvent CommandWillStart(Me, e)
                Case "CommandEnded" : RaiseEvent CommandEnded(Me, e)
                Case "CommandCancelled" : RaiseEvent CommandCancelled(Me, e)
                Case "CommandFailed" : RaiseEvent CommandFailed(Me, e)
                Case "UnknownCommand" : RaiseEvent UnknownCommand(Me, New UnknownCommandEventArgs(globalCommandName))
                Case Else : Throw New ArgumentException(eventName)
            End Select
        End Sub

        Friend Sub RaiseLayoutSwitching(oldLayout As String, newLayout As String)
            RaiseEvent LayoutSwitching(Me, New LayoutSwitchingEventArgs(oldLayout, newLayout))
        End Sub

        Friend Sub RaiseLayoutSwitched(newLayout As String)
            RaiseEvent LayoutSwitched(Me, New LayoutSwitchedEventArgs(newLayout))
        End Sub
    End Class

End Namespace
