' Stand-in for the AutoCAD .NET API (Autodesk.AutoCAD.*): AutoCAD cannot run here, so this
' assembly gives the plug-in the members it calls, over an in-memory drawing. It is not AutoCAD.
' This file: Geometry, Colors, Runtime and EditorInput.

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function IsEqualTo(other As Point3d) As Boolean
            Return Math.Abs(X - other.X) < 0.0000000001 AndAlso Math.Abs(Y - other.Y) < 0.0000000001 AndAlso Math.Abs(Z - other.Z) < 0.0000000001
        End Function
    End Structure

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property
    End Structure

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Class Color
        Public ReadOnly Property ColorIndex As Short

        Public Sub New(index As Short)
            ColorIndex = index
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Runtime
    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    ''' <summary>
    ''' The command line: messages go to the console, and the last view set is kept for GetCurrentView.
    ''' </summary>
    Public Class Editor
        Private pView As DatabaseServices.ViewTableRecord

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        Public Sub SetCurrentView(view As DatabaseServices.ViewTableRecord)
            pView = view
        End Sub

        Public Function GetCurrentView() As DatabaseServices.ViewTableRecord
            Return pView
        End Function
    End Class
End Namespace
