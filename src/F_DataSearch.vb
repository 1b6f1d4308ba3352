''' <summary>
''' The search window: ucProviders docked, over the log database that SQLLogConfig.txt names.
''' </summary>
Public Class F_DataSearch
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Dim configData As List(Of String) = EventHandler.readConfig(System.IO.Path.GetFullPath(My.Application.Info.DirectoryPath) & "\SQLLogConfig.txt")
        Dim ds As New XMLStructure.TORTERIODataSource(RalriFen.getSQLDB(configData(0), configData(1), configData(6), configData(7), configData(8) = "TRUE"))
        Controls.Add(New ucProviders(ds) With {.Dock = System.Windows.Forms.DockStyle.Fill})
        Text = "Datensuche"
        Size = New System.Drawing.Size(800, 500)
    End Sub
End Class
