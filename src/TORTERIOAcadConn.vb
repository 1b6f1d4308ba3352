Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Drawing helpers of the logger and the search.
    ''' </summary>
    Public Class TORTERIOAcTools

        ''' <summary>
        ''' The file's name without its folder, and without its extension unless WithExtension.
        ''' </summary>
        Public Shared Function getFileName(ByVal FilePath As String, Optional ByVal WithExtension As Boolean = False) As String
            Return If(WithExtension, IO.Path.GetFileName(FilePath), IO.Path.GetFileNameWithoutExtension(FilePath))
        End Function

        Public Shared Function getModelSpace(ByRef TrAct As Transaction, ByVal DB As Database) As BlockTableRecord
            Dim BT As BlockTable = TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead)
            Return TrAct.GetObject(BT(BlockTableRecord.ModelSpace), OpenMode.ForRead)
        End Function

        ''' <summary>
        ''' The extents of a block reference. With IncludeAttributes they take in its attributes'
        ''' positions, and with Flatten both points lie at Z 0. False when there is nothing to
        ''' measure.
        ''' </summary>
        Public Shared Function getBlockRefExtents(ByRef TrAct As Transaction, ByVal BlRef As BlockReference, ByVal IncludeAttributes As Boolean, ByRef MinPoint As Point3d, ByRef MaxPoint As Point3d, ByVal Flatten As Boolean) As Boolean
            Dim points As New List(Of Point3d)
            Try
                points.Add(BlRef.GeometricExtents.MinPoint)
                points.Add(BlRef.GeometricExtents.MaxPoint)
            Catch ex As Exception
            End Try
            If IncludeAttributes Then
                For Each attID As ObjectId In BlRef.AttributeCollection
                    points.Add(CType(TrAct.GetObject(attID, OpenMode.ForRead), AttributeReference).Position)
                Next
            End If
            If points.Count = 0 Then Return False
            MinPoint = New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), If(Flatten, 0, points.Min(Function(p) p.Z)))
            MaxPoint = New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), If(Flatten, 0, points.Max(Function(p) p.Z)))
            Return True
        End Function

        ''' <summary>
        ''' The object with the handle given as hexadecimal text, or Nothing when the drawing has
        ''' none.
        ''' </summary>
        Public Shared Function getObjectByHandle(ByRef TrAct As Transaction, ByVal DB As Database, ByVal HandleString As String, ByVal Mode As OpenMode) As DBObject
            Dim id As ObjectId = Nothing
            If DB.TryGetObjectId(New Handle(Convert.ToInt64(HandleString, 16)), id) Then Return TrAct.GetObject(id, Mode)
            Return Nothing
        End Function

    End Class

    Public Class TORTERIOCurveSegmented

        ''' <summary>
        ''' The vertices of a Line or Polyline, with each arc segment cut into chords that stray at
        ''' most MaxDeviation from the arc and span at most MaxAngle radians. Other curves give
        ''' Nothing.
        ''' </summary>
        Public Shared Function CurveToPoints_SegArcsOnly(ByVal Curve As Curve, ByVal MaxDeviation As Double, ByVal MaxAngle As Double) As Point3dCollection
            Dim points As New Point3dCollection
            If TypeOf Curve Is Line Then
                points.Add(Curve.StartPoint)
                points.Add(CType(Curve, Line).EndPoint)
            ElseIf TypeOf Curve Is Polyline Then
                Dim pl As Polyline = Curve
                Dim count As Integer = pl.NumberOfVertices
                For i = 0 To count - 1
                    Dim p1 As Point3d = pl.GetPoint3dAt(i)
                    points.Add(p1)
                    Dim bulge As Double = pl.GetBulgeAt(i)
                    If bulge = 0 OrElse (i = count - 1 AndAlso Not pl.Closed) Then Continue For
                    Dim p2 As Point3d = pl.GetPoint3dAt((i + 1) Mod count)
                    ' The bulge is tan(sweep / 4); the centre lies on the chord's left normal, at
                    ' half the chord times cot(sweep / 2) from its middle.
                    Dim sweep As Double = 4 * Math.Atan(bulge)
                    Dim h As Double = (1 - bulge ^ 2) / (4 * bulge)
                    Dim cx As Double = (p1.X + p2.X) / 2 - h * (p2.Y - p1.Y)
                    Dim cy As Double = (p1.Y + p2.Y) / 2 + h * (p2.X - p1.X)
                    Dim radius As Double = Math.Sqrt((p1.X - cx) ^ 2 + (p1.Y - cy) ^ 2)
                    Dim startAngle As Double = Math.Atan2(p1.Y - cy, p1.X - cx)
                    Dim stepAngle As Double = Math.Min(MaxAngle, 2 * Math.Acos(Math.Max(-1, 1 - MaxDeviation / radius)))
                    Dim segments As Integer = CInt(Math.Ceiling(Math.Abs(sweep) / stepAngle))
                    For k = 1 To segments - 1
                        points.Add(New Point3d(cx + radius * Math.Cos(startAngle + sweep * k / segments), cy + radius * Math.Sin(startAngle + sweep * k / segments), p1.Z))
                    Next
                Next
                If pl.Closed Then points.Add(pl.GetPoint3dAt(0))
            Else
                Return Nothing
            End If
            Return points
        End Function

    End Class

End Namespace
