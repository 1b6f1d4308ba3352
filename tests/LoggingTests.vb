Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO
Imports TORTERIO.TORTERIOAcadConn

Public Class LoggingTests

    Private Function Rows(sql As String) As DataRow()
        Return Query(sql).Rows.Cast(Of DataRow).ToArray
    End Function

    <Fact>
    Public Sub SQLLogCurrentDrawing_logs_the_file_the_user_and_every_element_once()
        Dim sample As String = Fresh()
        ' The command runs twice on purpose: the single T_Files row and the 18 element rows below
        ' show that logging the same drawing again adds no duplicates.
        Enter("TORTERIO_SQLLogCurrentDrawing", "TORTERIO_SQLLogCurrentDrawing")

        Dim file = Rows("SELECT * FROM T_Files").Single
        Assert.Equal({"Sample", ".dwg", "AC1032"}, {file("File_Name"), file("File_Extension"), file("CAD_Version")})
        Assert.Equal(Environment.UserName, Rows("SELECT * FROM T_Users").Single()("Username"))
        ' 3 layers, 9 model-space entities, 4 attributes and a viewport and a text in paper space.
        Dim elements = Rows("SELECT * FROM T_Elements")
        ' The 18 rows are 3 + 9 + 4 + 1 + 1: one for each layer, entity, attribute, viewport and
        ' text.
        Assert.Equal(18, elements.Length)
        Assert.All(elements, Sub(e) Assert.Equal(file("File_ID"), e("File_ID")))
        Dim doors = elements.Where(Function(e) e("Elementtype").Equals("BlockReference")).Select(Function(e) e("ID"))
        ' Each AttributeReference must point through Parent_ID at the ID of one of the logged
        ' BlockReference rows.
        Assert.All(elements.Where(Function(e) e("Elementtype").Equals("AttributeReference")), Sub(a) Assert.Contains(a("Parent_ID"), doors))
        Assert.Equal("Layout1", elements.Single(Function(e) e("Text").Equals("Title block sheet A1"))("Layoutname"))
        ' Geometry is stored as the well-known text that SqlGeometry.ToString writes, so the whole
        ' line can be compared as a string.
        Assert.Equal("LINESTRING (0 0, 100 0)", elements.Single(Function(e) e("Elementtype").Equals("Line"))("Geom"))
        ' A circle comes back as a polygon rather than a curve, so only the start of its ring is
        ' compared.
        Assert.StartsWith("POLYGON ((55 50,", elements.Single(Function(e) e("Elementtype").Equals("Circle"))("Geom").ToString)
        ' The Arc has no branch of its own and is logged by the generic one.
        Assert.Equal("*Model_Space", elements.Single(Function(e) e("Elementtype").Equals("Arc"))("Blockname"))

        ' Two more layers give this drawing's model space the handle of the Sample's first text.
        Dim other As String = IO.Path.Combine(IO.Path.GetDirectoryName(sample), "Other.dwg")
        ' Other.dwg is the sample's lines with two LAYER lines placed after the first one, and the
        ' rest of the drawing follows unchanged.
        IO.File.WriteAllLines(other, IO.File.ReadAllLines(sample).Take(1).Concat({"LAYER|A|1", "LAYER|B|1"}).Concat(IO.File.ReadAllLines(sample).Skip(1)))
        Enter("OPEN " & other, "TORTERIO_SQLLogCurrentDrawing")
        Dim sampleIDs = elements.Select(Function(e) e("ID")).ToList
        ' None of Other's rows may take a Sample element as its parent, so parents must be
        ' resolved within one file even where handles coincide.
        Assert.DoesNotContain(Rows("SELECT * FROM T_Elements").Where(Function(e) Not e("File_ID").Equals(file("File_ID"))), Function(e) sampleIDs.Contains(e("Parent_ID")))
    End Sub

    <Fact>
    Public Sub SQLLogCurrentDrawing_writes_nothing_without_a_readable_config()
        Dim config As String = IO.Path.Combine(Folder, "SQLLogConfig.txt")
        Dim shipped As String = IO.File.ReadAllText(config)
        Try
            For Each content In {Nothing, shipped.Replace("SERVERNAME: localhost", "SERVERNAME: ")}
                Fresh()
                If content Is Nothing Then IO.File.Delete(config) Else IO.File.WriteAllText(config, content)
                Dim before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                Enter("TORTERIO_SQLLogCurrentDrawing")
                Assert.Contains("SQLLogConfig.txt' konnte nicht korrekt ausgelesen werden", MessagesAfter(before))
                ' ISHSQLDB creates this file from the script on its first connection, and Fresh
                ' deleted it, so its absence shows that no connection was made.
                Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "SQLServer", "localhost", "ISHCADLogging.sqlite")))
            Next
        Finally
            IO.File.WriteAllText(config, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub StartLogging_writes_a_row_for_each_drawing_event()
        Dim sample As String = Fresh()
        Dim second As String = IO.Path.Combine(IO.Path.GetDirectoryName(sample), "Second.dwg")
        IO.File.Copy(sample, second)
        ' QSAVE *Cancel* cancels a save, FOO is typed twice and never ends, the first OPEN loads
        ' Second, the next names a missing file, and CLOSE closes Second.
        Enter("TORTERIO_StartLogging", "QSAVE", "QSAVE *Cancel*", "FOO", "FOO", "SETVAR OSMODE 35", "LAYOUT Layout1", "OPEN " & second, "OPEN " & second & ".missing", "CLOSE", "TORTERIO_StopLogging")

        Assert.Single(Rows("SELECT * FROM T_Users"))
        Dim commands = Rows("SELECT * FROM T_Commands ORDER BY Command_Number")
        Dim row = Function(name As String, type As String) commands.First(Function(c) c("Command_Name").Equals(name) AndAlso c("Command_Type").Equals(type))
        Assert.Equal({"ENDED", "CANCELLED"}, commands.Where(Function(c) c("Command_Name").Equals("QSAVE")).Select(Function(c) c("Command_EndStatus")))
        Assert.IsType(Of DateTime)(row("QSAVE", "CADCOMMAND")("Command_End"))
        ' FOO rows keep a null Command_End, which is what CommandOhneEnde searches for later.
        Assert.Equal({DBNull.Value, DBNull.Value}, commands.Where(Function(c) c("Command_Name").Equals("FOO")).Select(Function(c) c("Command_End")))
        Assert.Equal("35", row("OSMODE", "SYSVARCHANGE")("Command_EndStatus"))
        ' Layout_Name is Model, although LAYOUT switched to Layout1.
        Assert.Equal({"Model", "ENDED"}, {row("LAYOUTCHANGE", "CADCOMMAND")("Layout_Name"), row("LAYOUTCHANGE", "CADCOMMAND")("Command_EndStatus")})
        Assert.Equal({"ENDED", "FAILED"}, commands.Where(Function(c) c("Command_Name").Equals("OPEN")).Select(Function(c) c("Command_EndStatus")))
        Dim secondFile = Rows("SELECT * FROM T_Files WHERE File_Name = 'Second'").Single
        Assert.Equal(secondFile("File_ID"), row("NEW", "DOCCOMMAND")("File_ID"))
        Assert.Equal(secondFile("File_ID"), row("CLOSE", "DOCCOMMAND")("File_ID"))
        ' Two activations are expected: one as Second opens, and one as closing it makes Sample
        ' active again.
        Assert.Equal(2, commands.Where(Function(c) c("Command_Name").Equals("DocumentActivated")).Count)
        ' Closing the second drawing logged its elements.
        Assert.Equal(18, Rows("SELECT * FROM T_Elements").Where(Function(e) e("File_ID").Equals(secondFile("File_ID"))).Count)
    End Sub

    <Fact>
    Public Sub StartLogging_ends_rows_in_the_configured_command_table()
        Dim config As String = IO.Path.Combine(Folder, "SQLLogConfig.txt")
        Dim shipped As String = IO.File.ReadAllText(config)
        Try
            Fresh()
            IO.File.WriteAllText(config, shipped.Replace("COMMANDTABLE: T_Commands", "COMMANDTABLE: T_Log"))
            Dim script As String = IO.File.ReadAllText(IO.Path.Combine(Folder, "ISHCADLogging.sql"))
            ' The script's CREATE TABLE T_Commands statement, cut at its first semicolon and
            ' renamed, gives T_Log the same columns.
            Query(script.Substring(script.IndexOf("CREATE TABLE T_Commands")).Split(";"c)(0).Replace("T_Commands", "T_Log"))
            Enter("TORTERIO_StartLogging", "LAYOUT Layout1", "OPEN Missing.dwg", "TORTERIO_StopLogging")
            ' Ordered by name, LAYOUTCHANGE comes before OPEN, so ENDED belongs to the layout
            ' switch and FAILED to the open of the missing file.
            Assert.Equal({"ENDED", "FAILED"}, Rows("SELECT * FROM T_Log WHERE Command_Name IN ('LAYOUTCHANGE', 'OPEN') ORDER BY Command_Name").Select(Function(c) c("Command_EndStatus")))
        Finally
            IO.File.WriteAllText(config, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub StopLogging_leaves_later_commands_unlogged()
        Fresh()
        ' Commands after StopLogging leave no row; the stop command itself is the only row, stored
        ' in upper case, and StartLogging is not logged.
        Enter("TORTERIO_StartLogging", "TORTERIO_StopLogging", "QSAVE", "FOO", "SETVAR OSMODE 1")
        Assert.Equal({"TORTERIO_STOPLOGGING"}, Rows("SELECT * FROM T_Commands").Select(Function(c) c("Command_Name")))
    End Sub

    <Fact>
    Public Sub EventHandler_readConfig_reads_the_keys_in_any_case()
        Dim path As String = IO.Path.GetTempFileName
        Assert.Empty(EventHandler.readConfig(path & ".missing"))
        ' Keys are written in mixed case, and the values contain a backslash and a colon, which
        ' must come back intact.
        IO.File.WriteAllLines(path, {"servername: host\db", "DbName: Log", "DWGTABLE: F", "DWGELEMENTTABLE: E", "COMMANDTABLE: C", "USERTABLE: U", "USERNAME: me", "PASSWORD: p:w"})
        ' Without an IntegratedSecurity line the ninth entry is FALSE; TestDrawing.DataSource
        ' reads it as config(8).
        Assert.Equal({"host\db", "Log", "F", "E", "C", "U", "me", "p:w", "FALSE"}, EventHandler.readConfig(path))
        IO.File.AppendAllLines(path, {"IntegratedSecurity: true"})
        Assert.Equal("TRUE", EventHandler.readConfig(path)(8))
    End Sub

    <Fact>
    Public Sub CurveToPoints_SegArcsOnly_cuts_an_arc_segment_into_points_on_the_arc()
        Fresh()
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim tr As Transaction = db.TransactionManager.StartTransaction
        Dim polyline = TORTERIOAcTools.getModelSpace(tr, db).Cast(Of ObjectId).Select(Function(id) id.GetObject(OpenMode.ForRead)).OfType(Of Polyline).Single
        ' Vertices (0,10), (20,10) with bulge 1, (20,30), (40,30): a half circle around (20,20).
        Dim points = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(polyline, 0.1, 0.1).ToList
        ' Drops the two points at each end, (0,10), (20,10) and (20,30), (40,30), keeping only the
        ' points strictly inside the arc.
        Dim arc = points.Skip(2).Take(points.Count - 4).ToList
        ' A half circle in steps of at most 0.1 radians takes 32 chords.
        Assert.Equal(31, arc.Count)
        ' Each point lies 10 from the centre (20,20), to nine decimal places.
        Assert.All(arc, Sub(p) Assert.Equal(10, Math.Sqrt((p.X - 20) ^ 2 + (p.Y - 20) ^ 2), 9))
        ' A positive bulge turns counter-clockwise, so going from (20,10) to (20,30) the arc
        ' passes (30,20) on the right.
        Assert.All(arc, Sub(p) Assert.True(p.X > 20))
        Assert.Equal({0.0, 20, 20, 40}, {points(0).X, points(1).X, points(points.Count - 2).X, points.Last.X})
    End Sub

End Class
