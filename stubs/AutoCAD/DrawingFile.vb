' Stand-in for the AutoCAD .NET API: the drawing file that Database.ReadDwgFile and SaveAs use.
' It is a plain text format of the stand-in's own, not DWG. One record a line, fields split by "|",
' numbers with a "." decimal point, points as "x,y,z", angles in radians; blank lines and lines
' starting with "#" are skipped:
'   TORTERIO-DWG|<version>                     first line; the version is OriginalFileVersion
'   LAYER|<name>|<color index>
'   BLOCK|<name>                               a block definition; the entities below belong to it
'   LAYOUT|<name>                              a layout: "Model" is model space, others paper space
' Entity lines start with <kind>|<layer>|<color index> (256 is ByLayer), then:
'   TEXT|..|<position>|<height>|<rotation>|<text>
'   MTEXT|..|<location>|<text height>|<width>|<text>
'   ATTDEF|..|<position>|<height>|<rotation>|<tag>|<text>
'   ATTRIB|..|<position>|<height>|<rotation>|<tag>|<text>   an attribute of the INSERT above it
'   CIRCLE|..|<center>|<radius>
'   ARC|..|<center>|<radius>|<start angle>|<end angle>
'   LINE|..|<start>|<end>
'   PLINE|..|<closed 0 or 1>|<x,y,bulge>|<x,y,bulge>...
'   POINT|..|<position>
'   HATCH|..|<x,y>|<x,y>...                   one boundary loop
'   INSERT|..|<position>|<block name>          the block must be defined above it
'   VIEWPORT|..|<center>|<width>|<height>|<view center x,y>|<view height>
' Handles are given in the order the records are read, so a saved drawing reads back the same.
Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module DrawingFile

        Private Function D(text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Private Function P3(text As String) As Point3d
            Dim c = text.Split(","c)
            Return New Point3d(D(c(0)), D(c(1)), D(c(2)))
        End Function

        Private Function P2(text As String) As Point2d
            Dim c = text.Split(","c)
            Return New Point2d(D(c(0)), D(c(1)))
        End Function

        Friend Sub Read(db As Database, lines As String())
            ' A file without the header line throws IO.InvalidDataException in this stub, unlike
            ' AutoCAD, whose Database.ReadDwgFile throws an Autodesk.AutoCAD.Runtime.Exception for
            ' a file it cannot read.
            If lines.Length = 0 OrElse Not lines(0).StartsWith("TORTERIO-DWG|") Then Throw New IO.InvalidDataException("Not a drawing file of the stand-in")
            db.OriginalFileVersion = lines(0).Split("|"c)(1)
            Dim block As BlockTableRecord = Nothing
            Dim insert As BlockReference = Nothing
            For Each line In lines.Skip(1)
                If line.Trim = "" OrElse line.StartsWith("#") Then Continue For
                Dim f = line.Split("|"c)
                Select Case f(0)
                    Case "LAYER"
                        db.Add(New LayerTableRecord With {.Name = f(1), .Color = New Colors.Color(CShort(f(2)))}, db.Layers)
                    Case "BLOCK"
                        block = db.Add(New BlockTableRecord With {.Name = f(1)}, db.Blocks)
                    Case "LAYOUT"
                        Dim papers = db.Layouts.Layouts.Where(Function(l) l.LayoutName <> "Model").Count
                        Dim name = If(f(1) = "Model", BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace & If(papers = 0, "", CStr(papers - 1)))
                        block = db.Add(New BlockTableRecord With {.Name = name}, db.Blocks)
                        block.Layout = db.Add(New Layout With {.LayoutName = f(1), .Block = block}, db.Layouts)
                        db.Layouts.Layouts.Add(block.Layout)
                    Case "ATTRIB"
                        Dim att = db.Add(New AttributeReference With {.Layer = f(1), .ColorIndex = CInt(f(2)), .Position = P3(f(3)), .Height = D(f(4)), .Rotation = D(f(5)), .Tag = f(6), .TextString = f(7)}, insert)
                        insert.AttributeCollection.Attributes.Add(att)
                    Case Else
                        Dim ent = NewEntity(db, f)
                        ent.Layer = f(1)
                        ent.ColorIndex = CInt(f(2))
                        db.Add(ent, block)
                        insert = TryCast(ent, BlockReference)
                End Select
            Next
        End Sub

        Private Function NewEntity(db As Database, f As String()) As Entity
            Select Case f(0)
                Case "TEXT" : Return New DBText With {.Position = P3(f(3)), .Height = D(f(4)), .Rotation = D(f(5)), .TextString = f(6)}
                Case "MTEXT" : Return New MText With {.Location = P3(f(3)), .TextHeight = D(f(4)), .Width = D(f(5)), .Contents = f(6)}
                Case "ATTDEF" : Return New AttributeDefinition With {.Position = P3(f(3)), .Height = D(f(4)), .Rotation = D(f(5)), .Tag = f(6), .TextString = f(7)}
                Case "CIRCLE" : Return New Circle With {.Center = P3(f(3)), .Radius = D(f(4))}
                Case "ARC" : Return New Arc With {.Center = P3(f(3)), .Radius = D(f(4)), .StartAngle = D(f(5)), .EndAngle = D(f(6))}
                Case "LINE" : Return New Line With {.Start = P3(f(3)), .EndPoint = P3(f(4))}
                Case "POINT" : Return New DBPoint With {.Position = P3(f(3))}
                Case "INSERT" : Return New BlockReference With {.Position = P3(f(3)), .Definition = CType(db.Blocks(f(4)).GetObject(OpenMode.ForRead), BlockTableRecord)}
                Case "VIEWPORT" : Return New Viewport With {.CenterPoint = P3(f(3)), .Width = D(f(4)), .Height = D(f(5)), .ViewCenter = P2(f(6)), .ViewHeight = D(f(7))}
                Case "PLINE"
                    Dim pl As New Polyline With {.Closed = f(3) = "1"}
                    For Each vertex In f.Skip(4)
                        pl.Vertices.Add(P2(vertex))
                        pl.Bulges.Add(D(vertex.Split(","c)(2)))
                    Next
                    Return pl
                Case "HATCH"
                    Dim h As New Hatch
                    h.Boundary.AddRange(f.Skip(3).Select(AddressOf P2))
                    Return h
            End Select
            Throw New IO.InvalidDataException("Unknown record: " & f(0))
        End Function

        ''' <summary>Numbers joined by ",", as points and vertices are written.</summary>
        Private Function Coordinates(ParamArray values As Double()) As String
            Return String.Join(",", values.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
        End Function

        Private Function Fields(ParamArray values As Object()) As String
            Return String.Join("|", values.Select(Function(v) If(TypeOf v Is Double, Coordinates(CDbl(v)), If(TypeOf v Is Point3d, Coordinates(CType(v, Point3d).X, CType(v, Point3d).Y, CType(v, Point3d).Z), CStr(v)))))
        End Function

        Private Function EntityLine(e As Entity) As String
            Dim head = Fields(Nothing, e.Layer, e.ColorIndex)
            Select Case e.GetType.Name
                Case "DBText" : With CType(e, DBText) : Return "TEXT" & head & Fields("", .Position, .Height, .Rotation, .TextString) : End With
                Case "AttributeDefinition" : With CType(e, AttributeDefinition) : Return "ATTDEF" & head & Fields("", .Position, .Height, .Rotation, .Tag, .TextString) : End With
                Case "AttributeReference" : With CType(e, AttributeReference) : Return "ATTRIB" & head & Fields("", .Position, .Height, .Rotation, .Tag, .TextString) : End With
                Case "MText" : With CType(e, MText) : Return "MTEXT" & head & Fields("", .Location, .TextHeight, .Width, .Contents) : End With
                Case "Circle" : With CType(e, Circle) : Return "CIRCLE" & head & Fields("", .Center, .Radius) : End With
                Case "Arc" : With CType(e, Arc) : Return "ARC" & head & Fields("", .Center, .Radius, .StartAngle, .EndAngle) : End With
                Case "Line" : With CType(e, Line) : Return "LINE" & head & Fields("", .StartPoint, .EndPoint) : End With
                Case "DBPoint" : Return "POINT" & head & Fields("", CType(e, DBPoint).Position)
                Case "BlockReference" : With CType(e, BlockReference) : Return "INSERT" & head & Fields("", .Position, .Name) : End With
                Case "Viewport" : With CType(e, Viewport) : Return "VIEWPORT" & head & Fields("", .CenterPoint, .Width, .Height, Coordinates(.ViewCenter.X, .ViewCenter.Y), .ViewHeight) : End With
                Case "Polyline"
                    Dim pl = CType(e, Polyline)
                    Return "PLINE" & head & Fields("", If(pl.Closed, "1", "0")) & String.Concat(Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) "|" & Coordinates(pl.Vertices(i).X, pl.Vertices(i).Y, pl.Bulges(i))))
                Case Else
                    Dim h = CType(e, Hatch)
                    Return "HATCH" & head & String.Concat(h.Boundary.Select(Function(p) "|" & Coordinates(p.X, p.Y)))
            End Select
        End Function

        Friend Function Write(db As Database) As List(Of String)
            Dim lines As New List(Of String) From {"TORTERIO-DWG|" & db.OriginalFileVersion}
            For Each layer As LayerTableRecord In db.Layers.Records
                lines.Add(Fields("LAYER", layer.Name, layer.Color.ColorIndex))
            Next
            For Each block As BlockTableRecord In db.Blocks.Records
                lines.Add(If(block.IsLayout, "LAYOUT|" & block.Layout.LayoutName, "BLOCK|" & block.Name))
                For Each ent In block.Entities
                    lines.Add(EntityLine(ent))
                    If TypeOf ent Is BlockReference Then lines.AddRange(CType(ent, BlockReference).AttributeCollection.Attributes.Select(AddressOf EntityLine))
                Next
            Next
            Return lines
        End Function

    End Module

End Namespace
