Imports Autodesk.AutoCAD.ApplicationServices
Imports Example
Imports TORTERIO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the plug-in as the example host does, on copies of the sample drawing and a new log
''' database.
''' </summary>
Public Module TestDrawing
    Public ReadOnly Folder As String = IO.Path.GetDirectoryName(GetType(RalriFen).Assembly.Location)

    ''' <summary>Closes every drawing, removes the log database and opens a copy of the sample.</summary>
    Public Function Fresh() As String
        Host.LoadPlugIn("TORTERIO")
        While Application.DocumentManager.MdiActiveDocument IsNot Nothing
            Host.Execute("CLOSE")
        End While
        IO.File.Delete(IO.Path.Combine(Folder, "SQLServer", "localhost", "ISHCADLogging.sqlite"))
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString, "Sample.dwg")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.Copy(IO.Path.Combine(Folder, "Sample.dwg"), path)
        Application.DocumentManager.Open(path)
        Return path
    End Function

    ''' <summary>Types each line at the host's command line.</summary>
    Public Sub Enter(ParamArray lines As String())
        For Each line In lines
            Host.Execute(line)
        Next
    End Sub

    ''' <summary>The log database as the search window reaches it, through SQLLogConfig.txt.</summary>
    Public Function DataSource() As XMLStructure.TORTERIODataSource
        Dim config = EventHandler.readConfig(IO.Path.Combine(Folder, "SQLLogConfig.txt"))
        Return New XMLStructure.TORTERIODataSource(RalriFen.getSQLDB(config(0), config(1), config(6), config(7), config(8) = "TRUE"))
    End Function

    Public Function Query(sql As String) As DataTable
        Return DataSource().RunQuery(sql, {})
    End Function

    ''' <summary>What the messages after the given ID show on the command line.</summary>
    Public Function MessagesAfter(id As Long) As String
        Dim output As New IO.StringWriter
        Dim console As IO.TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            TORTERIOTools.TORTERIOMessaging.MessagesShow(id)
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString
    End Function
End Module
