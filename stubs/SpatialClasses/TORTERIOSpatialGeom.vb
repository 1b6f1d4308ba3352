' Stand-in for the maker's library TORTERIO_SpatialClasses: geometry in the SDO form its callers
' build (SDO_GTYPE 2001 point, 2002 line, 2003 with element interpretation 4 a circle through three
' points), turned into an SqlGeometry.
Imports System.Data.SqlTypes
Imports System.Globalization
Imports Microsoft.SqlServer.Types

Namespace TORTERIO_SpatialClasses.Geo

    Public Class SpatialPoint
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Class

    Public Class TORTERIOSpatialGeom
        Public Property SDO_gtype As Integer
        ''' <summary>SDO_ELEM_INFO: starting offset, element type, interpretation.</summary>
        Public Property ElemArray As Integer()
        Public Property pnts As List(Of SpatialPoint)

        ''' <summary>Nothing when there are no points.</summary>
        Public ReadOnly Property SDOGeom As SqlGeometry
            Get
                If pnts Is Nothing OrElse pnts.Count = 0 Then Return Nothing
                Dim coordinates = Function(points As IEnumerable(Of SpatialPoint)) String.Join(", ", points.Select(Function(p) String.Format(CultureInfo.InvariantCulture, "{0} {1}", p.X, p.Y)))
                If SDO_gtype = 2001 Then Return FromText("POINT (" & coordinates(pnts.Take(1)) & ")")
                If SDO_gtype = 2002 Then Return FromText("LINESTRING (" & coordinates(pnts) & ")")
                If SDO_gtype = 2003 AndAlso ElemArray(2) = 4 Then
                    ' The centre of the circle through the three points, then a buffer of its radius.
                    Dim a = pnts(0), b = pnts(1), c = pnts(2)
                    Dim d As Double = 2 * (a.X * (b.Y - c.Y) + b.X * (c.Y - a.Y) + c.X * (a.Y - b.Y))
                    Dim ux As Double = ((a.X ^ 2 + a.Y ^ 2) * (b.Y - c.Y) + (b.X ^ 2 + b.Y ^ 2) * (c.Y - a.Y) + (c.X ^ 2 + c.Y ^ 2) * (a.Y - b.Y)) / d
                    Dim uy As Double = ((a.X ^ 2 + a.Y ^ 2) * (c.X - b.X) + (b.X ^ 2 + b.Y ^ 2) * (a.X - c.X) + (c.X ^ 2 + c.Y ^ 2) * (b.X - a.X)) / d
                    Return FromText("POINT (" & coordinates({New SpatialPoint(ux, uy)}) & ")").STBuffer(Math.Sqrt((a.X - ux) ^ 2 + (a.Y - uy) ^ 2))
                End If
                Throw New NotSupportedException("SDO_GTYPE " & SDO_gtype)
            End Get
        End Property

        Private Shared Function FromText(wkt As String) As SqlGeometry
            Return SqlGeometry.STGeomFromText(New SqlChars(wkt), 0)
        End Function
    End Class

End Namespace
