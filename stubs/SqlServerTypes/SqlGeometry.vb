' Stand-in for Microsoft.SqlServer.Types.SqlGeometry: the served package cannot build lines or
' polygons off Windows, so this class hands the geometry work on to NetTopologySuite. Only the
' members the stand-ins call: well-known text in, buffer, well-known text out.
Imports System.Data.SqlTypes
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO

Namespace Microsoft.SqlServer.Types

    Public Class SqlGeometry
        Private ReadOnly pGeometry As Geometry

        Private Sub New(geometry As Geometry)
            pGeometry = geometry
        End Sub

        Public Shared Function STGeomFromText(geometryTaggedText As SqlChars, srid As Integer) As SqlGeometry
            Dim geometry As Geometry = New WKTReader().Read(New String(geometryTaggedText.Value))
            geometry.SRID = srid
            Return New SqlGeometry(geometry)
        End Function

        Public Function STBuffer(distance As Double) As SqlGeometry
            Return New SqlGeometry(pGeometry.Buffer(distance))
        End Function

        ''' <summary>The geometry as well-known text.</summary>
        Public Overrides Function ToString() As String
            Return pGeometry.AsText()
        End Function
    End Class

End Namespace
