' Stand-in for the AutoCAD .NET API: the entity classes the plug-in tests with GetType, and Arc.
' GeometricExtents is the box around each entity's points; a text is as wide as its characters
' times its height, since the stand-in has no fonts.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property ColorIndex As Integer = 256

        ''' <summary>Stand-in only: set by Highlight.</summary>
        Public ReadOnly Property IsHighlighted As Boolean

        Public Sub Highlight()
            _IsHighlighted = True
        End Sub

        ''' <summary>The block (definition or space) that holds the entity, or its owner.</summary>
        Public ReadOnly Property BlockId As ObjectId
            Get
                Dim o As DBObject = Owner
                While Not TypeOf o Is BlockTableRecord
                    o = o.Owner
                End While
                Return o.ObjectId
            End Get
        End Property

        Public ReadOnly Property BlockName As String
            Get
                Return CType(BlockId.GetObject(OpenMode.ForRead), BlockTableRecord).Name
            End Get
        End Property

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim points = ExtentPoints()
                If Not points.Any Then Throw New InvalidOperationException("eInvalidExtents")
                Return Extents3d.FromPoints(points)
            End Get
        End Property

        Friend MustOverride Function ExtentPoints() As IEnumerable(Of Point3d)

        ''' <summary>Points on an arc from a start angle over a signed sweep, in radians.</summary>
        Friend Shared Function ArcPoints(center As Point3d, radius As Double, startAngle As Double, sweep As Double) As IEnumerable(Of Point3d)
            ' The 65 sampled points lie on the arc, so the box can fall slightly inside an extreme
            ' that lies between two samples, whereas AutoCAD gives the arc's exact extents.
            Return Enumerable.Range(0, 65).Select(Function(i) New Point3d(center.X + radius * Math.Cos(startAngle + sweep * i / 64), center.Y + radius * Math.Sin(startAngle + sweep * i / 64), center.Z))
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride ReadOnly Property StartPoint As Point3d
    End Class

    Public Class Line
        Inherits Curve
        Public Property EndPoint As Point3d
        Friend Start As Point3d

        ''' <summary>
        ''' Read-only here and set through the Start field, whereas AutoCAD's Line lets StartPoint
        ''' be set.
        ''' </summary>
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return Start
            End Get
        End Property

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {Start, EndPoint}
        End Function
    End Class

    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double

        Public ReadOnly Property Diameter As Double
            Get
                Return 2 * Radius
            End Get
        End Property

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return New Point3d(Center.X + Radius, Center.Y, Center.Z)
            End Get
        End Property

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {New Point3d(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3d(Center.X + Radius, Center.Y + Radius, Center.Z)}
        End Function
    End Class

    Public Class Arc
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return ExtentPoints.First
            End Get
        End Property

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Dim sweep As Double = EndAngle - StartAngle
            If sweep <= 0 Then sweep += 2 * Math.PI
            Return ArcPoints(Center, Radius, StartAngle, sweep)
        End Function
    End Class

    ''' <summary>A lightweight polyline: 2D vertices, each with the bulge of the segment after it.</summary>
    Public Class Polyline
        Inherits Curve
        Friend ReadOnly Vertices As New List(Of Point2d)
        Friend ReadOnly Bulges As New List(Of Double)
        Public Property Closed As Boolean

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Vertices(index).X, Vertices(index).Y, 0)
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return Bulges(index)
        End Function

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
        End Property

        ''' <summary>The vertices and, for each arc segment, points along the arc.</summary>
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Dim points As New List(Of Point3d)
            For i = 0 To Vertices.Count - 1
                points.Add(GetPoint3dAt(i))
                If Bulges(i) = 0 OrElse (i = Vertices.Count - 1 AndAlso Not Closed) Then Continue For
                Dim p1 = Vertices(i), p2 = Vertices((i + 1) Mod Vertices.Count)
                Dim chord As Double = Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
                ' The centre lies on the chord's left normal at (chord / 2) * cot(sweep / 2).
                Dim h As Double = (1 - Bulges(i) ^ 2) / (4 * Bulges(i))
                Dim center As New Point3d((p1.X + p2.X) / 2 - h * (p2.Y - p1.Y), (p1.Y + p2.Y) / 2 + h * (p2.X - p1.X), 0)
                Dim radius As Double = Math.Sqrt((p1.X - center.X) ^ 2 + (p1.Y - center.Y) ^ 2)
                points.AddRange(ArcPoints(center, radius, Math.Atan2(p1.Y - center.Y, p1.X - center.X), 4 * Math.Atan(Bulges(i))))
            Next
            Return points
        End Function
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property TextString As String = ""
        Public Property TextStyleName As String = "Standard"

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            ' Rotation is left out, so the box is the one for unrotated text, whereas AutoCAD's
            ' extents follow the rotated text.
            Return {Position, New Point3d(Position.X + TextString.Length * Height, Position.Y + Height, Position.Z)}
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        ' The stand-in's attributes are single-line.
        Public ReadOnly Property IsMTextAttribute As Boolean = False

        Public ReadOnly Property MTextAttribute As MText
            Get
                Return New MText With {.Location = Position, .TextHeight = Height, .Contents = TextString}
            End Get
        End Property
    End Class

    ''' <summary>A paragraph text anchored at its top left corner; Contents holds no format codes.</summary>
    Public Class MText
        Inherits Entity
        Public Property Location As Point3d
        Public Property TextHeight As Double
        Public Property Width As Double
        Public Property Rotation As Double
        Public Property Contents As String = ""
        Public Property TextStyleName As String = "Standard"

        Public ReadOnly Property Text As String
            Get
                Return Contents
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return TextHeight * Contents.Split(ChrW(10)).Length
            End Get
        End Property

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {Location, New Point3d(Location.X + Width, Location.Y - Height, Location.Z)}
        End Function
    End Class

    Public Class Viewport
        Inherits Entity
        Public Property CenterPoint As Point3d
        Public Property Width As Double
        Public Property Height As Double
        Public Property ViewCenter As Point2d
        Public Property ViewHeight As Double
        Public Property UcsPerViewport As Boolean = True

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {New Point3d(CenterPoint.X - Width / 2, CenterPoint.Y - Height / 2, 0), New Point3d(CenterPoint.X + Width / 2, CenterPoint.Y + Height / 2, 0)}
        End Function
    End Class

    ''' <summary>A hatch with one boundary loop of straight edges.</summary>
    Public Class Hatch
        Inherits Entity
        Friend ReadOnly Boundary As New List(Of Point2d)
        Public Property Origin As Point2d = Point2d.Origin
        Public Property Elevation As Double

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Boundary.Select(Function(p) New Point3d(p.X, p.Y, Elevation))
        End Function
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Friend ReadOnly Attributes As New List(Of AttributeReference)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Attributes.Select(Function(a) a.ObjectId).ToList.GetEnumerator
        End Function
    End Class

    ''' <summary>An insert of a block definition; its attribute references are owned by it.</summary>
    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public ReadOnly Property AttributeCollection As New AttributeCollection
        Friend Definition As BlockTableRecord

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return Definition.ObjectId
            End Get
        End Property

        ''' <summary>The definition's geometry, attribute definitions aside, moved to the position.</summary>
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            ' The points are only moved by Position: this stub has no rotation or scale, both of
            ' which AutoCAD applies to a reference's extents.
            Return Definition.Entities.Where(Function(e) Not TypeOf e Is AttributeDefinition).SelectMany(Function(e) e.ExtentPoints).Select(Function(p) New Point3d(p.X + Position.X, p.Y + Position.Y, p.Z + Position.Z)).ToList
        End Function
    End Class

End Namespace
