' Stand-in for the AutoCAD .NET API: the drawing database (Autodesk.AutoCAD.DatabaseServices).
' An in-memory drawing with tables, layouts, handles, owners and transactions; DrawingFile.vb
' reads and writes it. Transactions hand out the stored objects and undo nothing.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public Function GetObject(mode As OpenMode) As DBObject
            ' The mode is ignored and no transaction is needed here, whereas AutoCAD's
            ' ObjectId.GetObject throws without an active transaction, and writing to an object
            ' opened ForRead throws eNotOpenForWrite.
            If Target Is Nothing Then Throw New InvalidOperationException("eNullObjectId")
            Return Target
        End Function
    End Structure

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub

        ''' <summary>The box around the points; a default box when there are none.</summary>
        Friend Shared Function FromPoints(points As IEnumerable(Of Point3d)) As Extents3d
            If Not points.Any Then Return Nothing
            Return New Extents3d(New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), points.Min(Function(p) p.Z)),
                                 New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), points.Max(Function(p) p.Z)))
        End Function

        Public Shared Operator =(a As Extents3d, b As Extents3d) As Boolean
            Return a.MinPoint.IsEqualTo(b.MinPoint) AndAlso a.MaxPoint.IsEqualTo(b.MaxPoint)
        End Operator

        Public Shared Operator <>(a As Extents3d, b As Extents3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend Db As Database
        Friend Owner As DBObject
        Friend HandleValue As Long

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return New ObjectId(Owner)
            End Get
        End Property

        ''' <summary>
        ''' Empty here, whereas AutoCAD switches an object opened for read to write mode.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Records As New List(Of SymbolTableRecord)

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                ' A missing name throws the InvalidOperationException of First here, whereas
                ' AutoCAD's indexer throws an AutoCAD exception with eKeyNotFound.
                Return Records.First(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase)).ObjectId
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Colors.Color
    End Class

    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property Height As Double
        Public Property Width As Double
        Public Property Target As Point3d
        Public Property CenterPoint As Point2d
    End Class

    ''' <summary>A block definition, model space or a paper space; it holds its entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend ReadOnly Entities As New List(Of Entity)
        Friend Layout As Layout

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Layout IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return New ObjectId(Layout)
            End Get
        End Property

        ' The stand-in knows no external references.
        Public ReadOnly Property PathName As String = ""
        Public ReadOnly Property IsFromExternalReference As Boolean = False

        Public Function GetXrefDatabase(includeUnresolved As Boolean) As Database
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>The layout dictionary: layout names to layouts.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Friend ReadOnly Layouts As New List(Of Layout)

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return Layouts.Select(Function(l) New DBDictionaryEntry(l.LayoutName, l.ObjectId)).ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Layout
        Inherits DBObject
        Public Property LayoutName As String
        Friend Block As BlockTableRecord

        Public Function GetViewports() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each vp In Block.Entities.OfType(Of Viewport)
                ids.Add(vp.ObjectId)
            Next
            Return ids
        End Function
    End Class

    ''' <summary>The layouts of the active document's drawing; switching raises its layout events.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager

        Private ReadOnly Property Doc As ApplicationServices.Document
            Get
                Return ApplicationServices.Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        Public Property CurrentLayout As String
            Get
                Return Doc.Database.CurrentLayout
            End Get
            Set(value As String)
                Dim doc As ApplicationServices.Document = Me.Doc
                Dim layout As Layout = doc.Database.FindLayout(value)
                If layout Is Nothing Then Throw New ArgumentException("eKeyNotFound: layout " & value)
                Dim oldLayout As String = doc.Database.CurrentLayout
                If oldLayout = layout.LayoutName Then Return
                doc.RaiseLayoutSwitching(oldLayout, layout.LayoutName)
                doc.Database.CurrentLayout = layout.LayoutName
                doc.RaiseLayoutSwitched(layout.LayoutName)
            End Set
        End Property

        Public Function LayoutExists(name As String) As Boolean
            Return Doc.Database.FindLayout(name) IsNot Nothing
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly pObjects As New Dictionary(Of Long, DBObject)
        Friend ReadOnly Blocks As BlockTable
        Friend ReadOnly Layers As LayerTable
        Friend ReadOnly Layouts As DBDictionary
        Friend CurrentLayout As String = "Model"

        Public Property Filename As String = ""
        Public Property OriginalFileVersion As String = ""
        Public ReadOnly Property TransactionManager As New TransactionManager

        ''' <summary>Starts with empty block, layer and layout tables; ReadDwgFile fills them.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' Both arguments are ignored: AutoCAD, given True for buildDefaultDrawing, creates
            ' layer "0", model space and the default layouts, while this stub always starts empty.
            Blocks = Add(New BlockTable, Nothing)
            Layers = Add(New LayerTable, Nothing)
            Layouts = Add(New DBDictionary, Nothing)
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return Layouts.ObjectId
            End Get
        End Property

        ''' <summary>Gives the object a handle and an owner; an entity joins its owner's entity list.</summary>
        Friend Function Add(Of T As DBObject)(obj As T, owner As DBObject) As T
            obj.Db = Me
            obj.Owner = owner
            obj.HandleValue = pObjects.Count + 1
            pObjects.Add(obj.HandleValue, obj)
            If TypeOf owner Is BlockTableRecord Then CType(owner, BlockTableRecord).Entities.Add(CType(CObj(obj), Entity))
            If TypeOf owner Is SymbolTable Then CType(owner, SymbolTable).Records.Add(CType(CObj(obj), SymbolTableRecord))
            Return obj
        End Function

        Friend Function FindLayout(name As String) As Layout
            Return Layouts.Layouts.FirstOrDefault(Function(l) String.Equals(l.LayoutName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function TryGetObjectId(handle As Handle, ByRef id As ObjectId) As Boolean
            Dim obj As DBObject = Nothing
            If Not pObjects.TryGetValue(handle.Value, obj) Then Return False
            id = obj.ObjectId
            Return True
        End Function

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ' The mode, code page flag and password are ignored.
            DrawingFile.Read(Me, IO.File.ReadAllLines(fileName))
            Me.Filename = fileName
        End Sub

        Public Sub SaveAs(fileName As String)
            IO.File.WriteAllLines(fileName, DrawingFile.Write(Me))
            Me.Filename = fileName
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
