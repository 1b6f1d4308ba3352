Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO
Imports TORTERIO.Search

''' <summary>
''' A log filled from the sample drawing and typed commands, searched by each provider as the
''' search window's view model does.
''' </summary>
Public Class SearchLog
    ''' <summary>
    ''' xUnit builds this once for the class, so every test reads one shared log: the sample logged
    ''' directly, then five QSAVEs, an unfinished FOO, an OPEN of Second and its CLOSE.
    ''' </summary>
    Public Sub New()
        Dim sample As String = Fresh()
        Dim second As String = IO.Path.Combine(IO.Path.GetDirectoryName(sample), "Second.dwg")
        IO.File.Copy(sample, second)
        Enter("TORTERIO_SQLLogCurrentDrawing", "TORTERIO_StartLogging", "QSAVE", "QSAVE", "QSAVE", "QSAVE", "QSAVE", "FOO", "SETVAR OSMODE 35", "OPEN " & second, "CLOSE", "TORTERIO_StopLogging")
    End Sub
End Class

Public Class SearchTests
    Implements IClassFixture(Of SearchLog)

    ''' <summary>The provider's search with the given field values, as a list of rows.</summary>
    Private Function Search(provider As SearchProviderBase, ParamArray values As String()) As List(Of Dictionary(Of String, Object))
        For i = 0 To values.Length - 1
            ' Values fill the provider's fields in order; fields past the given values keep what
            ' they already held.
            provider.Parameters(i).Value = values(i)
        Next
        Dim result = provider.Search(provider.Parameters)
        ' A provider gives Nothing when it refuses its input, and the tests tell this apart from
        ' an empty result.
        If result Is Nothing Then Return Nothing
        Return result.Entries.Select(Function(e) result.Columns.ToDictionary(Function(c) c.Name, Function(c) e.GetValue(c.Name))).ToList
    End Function

    <Fact>
    Public Sub AttributSuche_finds_attributes_by_tag_text_and_block()
        ' Both drawings of the log hold the same attributes.
        Assert.Equal({"D-101", "D-101", "D-102", "D-102"}, Search(New AttributSuche(DataSource), "NUM", "", "DO").Select(Function(r) r("text")).OrderBy(Function(t) t))
        ' "1.1" matches "1.10" as part of the text, once in each drawing.
        Assert.Equal({"1.10", "1.10"}, Search(New AttributSuche(DataSource), "", "1.1", "").Select(Function(r) r("text")))
        ' With every field empty the search gives Nothing rather than all attributes.
        Assert.Null(Search(New AttributSuche(DataSource), "", "", ""))
    End Sub

    <Fact>
    Public Sub TextSuche_finds_texts_with_their_file()
        Dim rows = Search(New TextSuche(DataSource), "FLOOR")
        ' The only match for FLOOR is the model-space text "Ground floor plan", so the match
        ' ignores case.
        Assert.All(rows, Sub(r) Assert.Equal({"Ground floor plan", "Model"}, {r("text"), r("Layoutname")}))
        Assert.Equal({"Sample", "Second"}, rows.Select(Function(r) r("File_name")).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub BlockSuche_matches_the_name_with_wildcards_and_the_layout_as_part()
        ' "D*R" matches DOOR only through the wildcard, while "ode" matches Model as part of the
        ' layout name.
        Assert.Equal(4, Search(New BlockSuche(DataSource), "D*R", "ode").Count)
        Assert.Empty(Search(New BlockSuche(DataSource), "DO", ""))
    End Sub

    <Fact>
    Public Sub DWGSuche_matches_all_four_fields_as_parts()
        ' "eco" and "AC10" match as parts of Second's name and its version, while Sample fails on
        ' the name.
        Assert.Equal({"Second"}, Search(New DWGSuche(DataSource), "eco", "", Environment.UserName, "AC10").Select(Function(r) r("File_Name")))
        Assert.Empty(Search(New DWGSuche(DataSource), "Sample", "", "", "AC2000"))
    End Sub

    <Fact>
    Public Sub CommandOhneEnde_lists_the_commands_of_a_file_that_never_ended()
        Dim names = Search(New CommandOhneEnde(DataSource), "Sample").Select(Function(r) r("Command_Name")).ToList
        Assert.Contains("FOO", names)
        Assert.DoesNotContain("QSAVE", names)
        ' The file name must match in full, so Sampl finds nothing.
        Assert.Empty(Search(New CommandOhneEnde(DataSource), "Sampl"))
    End Sub

    <Fact>
    Public Sub LetzteAktion_lists_the_newest_commands_with_their_users()
        Dim rows = Search(New LetzteAktion(DataSource), "Sample", "")
        ' Newest first, five rows by default; CLOSE and NEW are absent because they belong to
        ' Second.
        Assert.Equal({"TORTERIO_STOPLOGGING", "DocumentActivated", "OPEN", "SETVAR", "FOO"}, rows.Select(Function(r) r("Command_Name")))
        Assert.All(rows, Sub(r) Assert.Equal(Environment.UserName, r("Username")))
        Assert.Equal(7, Search(New LetzteAktion(DataSource), "Sample", "7").Count)
        Dim before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        ' A count that is not a number gives Nothing and writes a message, which shows as a higher
        ' last message ID.
        Assert.Null(Search(New LetzteAktion(DataSource), "Sample", "seven"))
        Assert.True(TORTERIOTools.TORTERIOMessaging.MessagesLastID() > before)
    End Sub

    <Fact>
    Public Sub BlockMitAttributen_gives_a_column_per_attribute()
        ' The names are separated by a semicolon, and each attribute tag, such as NUMBER and
        ' WIDTH, becomes a column of its own.
        Dim rows = Search(New BlockMitAttributen(DataSource), "WINDOW; OO")
        Assert.Equal(4, rows.Count)
        Assert.Equal({"DOOR", "D-101", "0.90"}, {rows(0)("BlockName"), rows(0)("NUMBER"), rows(0)("WIDTH")})
    End Sub

    <Fact>
    Public Sub Z_UngleichNull_finds_elements_off_zero_within_the_difference()
        ' The second bound is written with a decimal comma.
        Assert.Equal({0.25, 0.25}, Search(New Z_UngleichNull(DataSource), "0.1;0,5").Select(Function(r) r("Position_Z")))
        Assert.Empty(Search(New Z_UngleichNull(DataSource), "0.2"))
    End Sub

    <Fact>
    Public Sub OftGespeichert_lists_files_saved_often_lately()
        ' Sample is the only file saved often, through the five QSAVEs of the fixture, and
        ' SaveCount is compared as text.
        Dim row = Search(New OftGespeichert(DataSource), "", "").Single
        Assert.Equal({"Sample", "5"}, {row("File_Name"), row("SaveCount").ToString})
        Assert.Empty(Search(New OftGespeichert(DataSource), "6", "1"))
    End Sub

    <Fact>
    Public Sub LadezeitVerlauf_lists_the_opens_of_matching_files_with_their_duration()
        ' Sam* matches Sample only through the wildcard, as the next two checks with Sam and a
        ' blank show.
        Dim row = Search(New LadezeitVerlauf(DataSource), "Sam*").Single
        Assert.Equal("OPEN", row("Command_Name"))
        ' The bounds are loose because the duration depends on how long the open took.
        Assert.InRange(CLng(row("Command_Duration")), 0, 10000)
        Assert.Empty(Search(New LadezeitVerlauf(DataSource), "Sam"))
        Assert.Empty(Search(New LadezeitVerlauf(DataSource), " "))
    End Sub

    <Fact>
    Public Sub LaengsteLadezeit_lists_the_file_rows_of_a_name()
        Dim row = Search(New LaengsteLadezeit(DataSource), "Second").Single
        Assert.Equal({Environment.UserName, "AC1032"}, {row("Username"), row("CAD_Version")})
    End Sub

    <Fact>
    Public Sub zoomToObject_shows_a_found_text_in_its_layout()
        Dim row = Search(New TextSuche(DataSource), "Title").First
        ' The handle is hexadecimal text, parsed below with base 16 to find the entity again.
        RalriFen.zoomToObject(row("Handle").ToString, row("Layoutname").ToString)

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Assert.Equal("Layout1", LayoutManager.Current.CurrentLayout)
        Dim id As ObjectId
        doc.Database.TryGetObjectId(New Handle(Convert.ToInt64(row("Handle").ToString, 16)), id)
        Assert.True(CType(id.GetObject(OpenMode.ForRead), Entity).IsHighlighted)
        ' The text at (20,10), 3.5 high and 20 characters wide, fills 70 percent of the view.
        Dim view = doc.Editor.GetCurrentView
        ' The text spans x 20 to 90 and y 10 to 13.5; at 70 percent the view is 70/0.7 = 100 by
        ' 3.5/0.7 = 5, centred at (55, 11.75).
        Assert.Equal({55, 11.75, 100, 5}, {view.Target.X, view.Target.Y, view.Width, view.Height})
    End Sub

End Class
