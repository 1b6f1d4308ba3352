' Search providers that each query a TORTERIODataSource with parameterized SQL and turn the
' resulting DataTable rows into a SearchResult. Each provider declares its search parameters in a
' fixed order in AddParameters. Search later reads the values back by position from the provider's
' own Parameters list. The lookups cover the most recent commands on a file, files saved often,
' commands with no end time, files by name, ID, user or CAD version, and drawing elements by
' attribute. Any exception inside Search is logged through LogHandler.ShowError, and Search then
' returns Nothing.
Imports TORTERIO.Search
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports System.Drawing.Text
Imports TORTERIO.CAD.DrawingAccess

''' <summary>
''' Lists the latest commands recorded for a single file, looked up by exact file name, and adds the
''' name of the user who ran each command.
''' </summary>
Public Class LetzteAktion
    Inherits SearchProviderBase

    ''' <summary>
    ''' Shared slot for one provider object; no constructor here assigns it, so it stays Nothing
    ''' until a caller sets Instance.
    ''' </summary>
    Private Shared m_Instance As LetzteAktion
    ''' <summary>
    ''' Data source that every query in Search runs against, supplied at construction.
    ''' </summary>
    Private m_ds As TORTERIODataSource

    Public Shared Property Instance As LetzteAktion
        Get
            Return m_Instance
        End Get
        Set(value As LetzteAktion)
            m_Instance = value
        End Set
    End Property


    ''' <summary>
    ''' Each construction draws a fresh Guid, so two providers built from the same data source still
    ''' have different Ids; parameters are added last, after the name fields are set.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource)

        m_Id = Guid.NewGuid
        m_ds = ds

        m_Name = "LetzteAktion"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""

        AddParameters()
    End Sub

    ''' <summary>
    ''' Parameter order is significant: Search reads index 0 as the file name and index 1 as the
    ''' action count.
    ''' </summary>
    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)

        m_Parameters.Add(New SearchParameter("filename", "Datei Name", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("actionCount", "Anzahl an Aktionen", GetType(Integer), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
    End Sub


    ''' <summary>
    ''' Resolves the file name to a File_ID, fetches the newest commands for that ID, then fills a
    ''' Username column per row before wrapping the rows as result entries.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try

            Dim newSearchResult As New SearchResult

            Dim fnCreateParameter = Function(name As String, value As Object) As DbParameter
                                        Return m_ds.GetNewParameter(name, value)
                                    End Function

            Dim parameters = GetSQLWhere(Parameter, True, fnCreateParameter)
            Dim whereSQL = parameters.Item1

            Dim DT As New DataTable
            ' Default row limit when no action count is entered; for example, entering "10" turns
            ' the query into SELECT TOP (10).
            Dim top = 5

            ' If Value is Nothing, ToString throws, and the Catch below logs the error and returns
            ' Nothing; a non-numeric text makes CInt throw with the same outcome.
            If Not String.IsNullOrWhiteSpace(Me.Parameters(1).Value.ToString) Then
                top = CInt(Me.Parameters(1).Value)
            End If

            Dim p As New List(Of DbParameter)
            p.Add(m_ds.GetNewParameter("@FileName", Me.Parameters(0).Value.ToString))
            ' Keeps its default Guid value when no file row matches, and the command query still
            ' runs with that value.
            Dim FilID As Guid = Nothing
            ' Exact match on File_Name; only the first returned row is used, and its first column
            ' is taken as the file ID.
            Dim Filedt = m_ds.RunQuery("SELECT * FROM T_Files WHERE File_Name = @FileName", p.ToArray)
            If Filedt.Rows.Count > 0 Then
                FilID = CType(Filedt.Rows(0).ItemArray.ElementAt(0), Guid)
            End If

            Dim pa As New List(Of DbParameter)
            pa.Add(m_ds.GetNewParameter("@FileID", FilID))
            ' SYSVARCHANGE commands are excluded, and sorting by Command_Start descending before
            ' TOP keeps only the most recent commands.
            DT = m_ds.RunQuery("SELECT TOP (" & top & ") * FROM T_Commands WHERE File_ID = @FileID AND Command_Type <> 'SYSVARCHANGE' order by Command_Start desc", pa.ToArray)


            ' Added to the fetched table so that each row can carry the resolved user name into
            ' its result entry.
            DT.Columns.Add("Username", GetType(String))
            ' Caches user names per USER_ID, so five rows from two users cost two user queries
            ' instead of five.
            Dim dictionary As New Dictionary(Of Guid, String)

            If Not DT Is Nothing Then
                newSearchResult.Columns.Add(New SearchResultColumn("Username", "Username", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Name", "Command_Name", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Start", "Command_Start", GetType(DateTime)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_EndStatus", "Command_EndStatus", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Error", "Command_Error", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Layout_Name", "Layout_Name", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Type", "Command_Type", GetType(String)))


                For i As Integer = 0 To DT.Rows.Count - 1


                    Dim row As DataRow = DT.Rows(i)

                    ' Each command row must hold a Guid in USER_ID; a DBNull value makes CType
                    ' throw and ends the search through the Catch.
                    Dim userID As Guid = CType(row.Item("USER_ID"), Guid)
                    Dim Username As String = ""

                    If Not dictionary.ContainsKey(userID) Then

                        Dim p2 As New List(Of DbParameter)
                        p2.Add(m_ds.GetNewParameter("@GUID", userID))


                        ' The second column of the first matching user row is taken as the name;
                        ' with no match the name stays empty.
                        Dim userTable = m_ds.RunQuery("SELECT * FROM T_Users WHERE USER_ID = @GUID", p2.ToArray)
                        If userTable.Rows.Count > 0 Then
                            Username = userTable.Rows(0).ItemArray.ElementAt(1).ToString
                        End If


                        ' Empty names are cached too, so an unknown user ID is queried only once
                        ' per search.
                        dictionary.Add(userID, Username)

                    Else
                        Username = dictionary(userID)
                    End If
                    DT.Rows(i)("Username") = Username
                    ' Passing the loop index as the position keeps the entries in the query's
                    ' newest-first order.
                    newSearchResult.InsertResultEntry(New SearchResultEntryForDataRow(DT.Rows(i)), i)

                Next
            End If

            Return newSearchResult
        Catch ex As Exception
            ' Logging replaces propagation, so callers see only a Nothing result on failure.
            LogHandler.ShowError(GetType(LetzteAktion), "Fehler beim Suchen nach Aufträgen." & vbNewLine & ex.Message, ex)
        End Try

        Return Nothing
    End Function
End Class

''' <summary>
''' Finds files with at least a given number of save commands within a recent span of days, ordered
''' by how often they were saved.
''' </summary>
Public Class OftGespeichert
    Inherits SearchProviderBase

    Private Shared m_Instance As OftGespeichert
    Private m_ds As TORTERIODataSource

    Public Shared Property Instance As OftGespeichert
        Get
            Return m_Instance
        End Get
        Set(value As OftGespeichert)
            m_Instance = value
        End Set
    End Property


    Public Sub New(ds As TORTERIODataSource)

        m_Id = Guid.NewGuid
        m_ds = ds

        m_Name = "OftGespeichert"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""

        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)

        ' Index 0 is the minimum save count and index 1 is the span in days; Search reads them by
        ' these positions.
        m_Parameters.Add(New SearchParameter("savecount", "Mindestanzahl an Saves", GetType(Integer), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("days", "Zeitraum in Tagen", GetType(Integer), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
    End Sub


    ''' <summary>
    ''' Builds one grouped query whose subquery counts save commands per file and joins the counts
    ''' back to T_Files for the file details.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try

            Dim newSearchResult As New SearchResult

            Dim fnCreateParameter = Function(name As String, value As Object) As DbParameter
                                        Return m_ds.GetNewParameter(name, value)
                                    End Function

            Dim parameters = GetSQLWhere(Parameter, True, fnCreateParameter)
            Dim whereSQL = parameters.Item1

            Dim DT As New DataTable
            ' Defaults are used when a field is left blank: at least 5 saves within 7 days.
            Dim SCount = 5
            Dim Days = 7

            If Not String.IsNullOrWhiteSpace(Me.Parameters(0).Value.ToString) Then
                SCount = CInt(Me.Parameters(0).Value)
            End If

            If Not String.IsNullOrWhiteSpace(Me.Parameters(1).Value.ToString) Then
                Days = CInt(Me.Parameters(1).Value)
            End If

            Dim p As New List(Of DbParameter)
            p.Add(m_ds.GetNewParameter("@SaveCount", SCount))
            p.Add(m_ds.GetNewParameter("@days", Days))

            ' The Saves subquery produces one row per File_ID with its SaveCount; the INNER JOIN
            ' drops files that have no qualifying save commands.
            Dim SQLText = "SELECT T_Files.File_Name,T_Files.File_Extension, T_Files.File_Size, T_Files.Last_Save, Saves.SaveCount, T_Files.File_Path FROM T_Files "
            SQLText = SQLText & "INNER JOIN (Select FILE_ID, count(File_ID) AS SaveCount FROM T_Commands "
            ' Any command whose name contains "save" counts, not only a command named exactly
            ' save; DATEDIFF(day) counts calendar day boundaries, so with @days = 7 only commands
            ' started today or on the previous six days are counted.
            SQLText = SQLText & "WHERE command_name LIKE '%save%' AND DATEDIFF(day,command_start,current_timestamp) < @days "
            SQLText = SQLText & "GROUP BY File_ID ) Saves ON T_Files.File_ID = saves.File_ID "
            ' With the default of 5, a file saved exactly 5 times in the span is included, and the
            ' busiest files come first.
            SQLText = SQLText & "WHERE SaveCount >= @SaveCount ORDER BY SaveCount DESC "

            DT = m_ds.RunQuery(SQLText, p.ToArray)

            If Not DT Is Nothing Then
                newSearchResult.Columns.Add(New SearchResultColumn("File_Name", "File_Name", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("File_Extension", "File_Extension", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("File_Size", "File_Size", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Last_Save", "Last_Save", GetType(DateTime)))
                newSearchResult.Columns.Add(New SearchResultColumn("SaveCount", "SaveCount", GetType(Integer)))
                newSearchResult.Columns.Add(New SearchResultColumn("File_Path", "File_Path", GetType(String)))

                ' The joined rows are passed through unchanged, one entry per file, in SaveCount
                ' order.
                For i As Integer = 0 To DT.Rows.Count - 1

                    newSearchResult.InsertResultEntry(New SearchResultEntryForDataRow(DT.Rows(i)), i)
                Next
            End If

            Return newSearchResult
        Catch ex As Exception
            LogHandler.ShowError(GetType(OftGespeichert), "Fehler beim Suchen nach Aufträgen." & vbNewLine & ex.Message, ex)
        End Try

        Return Nothing
    End Function
End Class

''' <summary>
''' Lists the commands of one file, looked up by exact name, that have no end time recorded.
''' </summary>
Public Class CommandOhneEnde
    Inherits SearchProviderBase

    Private Shared m_Instance As CommandOhneEnde
    Private m_ds As TORTERIODataSource

    Public Shared Property Instance As CommandOhneEnde
        Get
            Return m_Instance
        End Get
        Set(value As CommandOhneEnde)
            m_Instance = value
        End Set
    End Property


    Public Sub New(ds As TORTERIODataSource)

        m_Id = Guid.NewGuid
        m_ds = ds

        m_Name = "CommandOhneEnde"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""

        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)

        m_Parameters.Add(New SearchParameter("filename", "FileName", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub


    ''' <summary>
    ''' Uses the same two-step lookup as LetzteAktion, file name to File_ID to commands, but without
    ''' a row limit or ordering.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try

            Dim newSearchResult As New SearchResult

            Dim fnCreateParameter = Function(name As String, value As Object) As DbParameter
                                        Return m_ds.GetNewParameter(name, value)
                                    End Function

            Dim parameters = GetSQLWhere(Parameter, True, fnCreateParameter)
            Dim whereSQL = parameters.Item1

            Dim DT As New DataTable

            Dim p As New List(Of DbParameter)
            p.Add(m_ds.GetNewParameter("@FileName", Me.Parameters(0).Value.ToString))
            Dim FilID As Guid = Nothing
            Dim Filedt = m_ds.RunQuery("SELECT * FROM T_Files WHERE File_Name = @FileName", p.ToArray)
            ' When several files share the name, only the first returned row's ID is searched.
            If Filedt.Rows.Count > 0 Then
                FilID = CType(Filedt.Rows(0).ItemArray.ElementAt(0), Guid)
            End If

            Dim pa As New List(Of DbParameter)
            pa.Add(m_ds.GetNewParameter("@FileID", FilID))
            ' Command_End IS NULL selects commands that started but have no end time stored,
            ' whatever their type.
            DT = m_ds.RunQuery("SELECT * FROM T_Commands WHERE File_ID = @FileID AND Command_End IS NULL", pa.ToArray)

            If Not DT Is Nothing Then
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Name", "Command_Name", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Start", "Command_Start", GetType(DateTime)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_EndStatus", "Command_EndStatus", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Error", "Command_Error", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Layout_Name", "Layout_Name", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Command_Type", "Command_Type", GetType(String)))

                For i As Integer = 0 To DT.Rows.Count - 1


                    newSearchResult.InsertResultEntry(New SearchResultEntryForDataRow(DT.Rows(i)), i)
                Next
            End If

            Return newSearchResult
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommandOhneEnde), "Fehler beim Suchen nach Aufträgen." & vbNewLine & ex.Message, ex)
        End Try

        Return Nothing
    End Function
End Class

''' <summary>
''' Searches T_Files by substring on file name, file ID, user name and CAD version at the same time.
''' </summary>
Public Class DWGSuche
    Inherits SearchProviderBase

    Private Shared m_Instance As DWGSuche
    Private m_ds As TORTERIODataSource

    Public Shared Property Instance As DWGSuche
        Get
            Return m_Instance
        End Get
        Set(value As DWGSuche)
            m_Instance = value
        End Set
    End Property


    Public Sub New(ds As TORTERIODataSource)

        m_Id = Guid.NewGuid
        m_ds = ds

        m_Name = "DWGSuche"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""

        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)

        m_Parameters.Add(New SearchParameter("filename", "FileName", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("fileid", "FileID", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("username", "UserName", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("cadvers", "CADVersion", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub


    ''' <summary>
    ''' Every one of the four conditions applies on each search, so a row must match all entered
    ''' substrings.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try

            Dim newSearchResult As New SearchResult

            Dim fnCreateParameter = Function(name As String, value As Object) As DbParameter
                                        Return m_ds.GetNewParameter(name, value)
                                    End Function

            Dim parameters = GetSQLWhere(Parameter, True, fnCreateParameter)
            Dim whereSQL = parameters.Item1

            Dim DT As New DataTable

            Dim p As New List(Of DbParameter)
            ' Each value is wrapped in % wildcards, so "plan" becomes "%plan%"; a blank field
            ' becomes "%%", which matches any non-NULL value, but a row with NULL in that column
            ' is still excluded.
            p.Add(m_ds.GetNewParameter("@FileName", "%" & Me.Parameters(0).Value.ToString & "%"))
            p.Add(m_ds.GetNewParameter("@FileID", "%" & Me.Parameters(1).Value.ToString & "%"))
            p.Add(m_ds.GetNewParameter("@Username", "%" & Me.Parameters(2).Value.ToString & "%"))
            p.Add(m_ds.GetNewParameter("@CADVers", "%" & Me.Parameters(3).Value.ToString & "%"))


            ' File_ID is matched with LIKE against the text value, so part of an ID is enough to
            ' find a file.
            DT = m_ds.RunQuery("SELECT * FROM T_Files WHERE File_ID like @FileID AND File_Name like @FileName AND Username like @Username AND CAD_Version like @CADVers", p.ToArray)


            If Not DT Is Nothing Then
                newSearchResult.Columns.Add(New SearchResultColumn("Username", "Username", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Device", "Device", GetType(String)))
                ' The second argument is the caption shown for the column, while the first is the
                ' field name used in the query's rows.
                newSearchResult.Columns.Add(New SearchResultColumn("File_Name", "File Name", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("File_Extension", "File Typ", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("Last_Save", "Zuletzt gespeichert", GetType(DateTime)))
                newSearchResult.Columns.Add(New SearchResultColumn("File_Path", "File Pfad", GetType(String)))
                newSearchResult.Columns.Add(New SearchResultColumn("CAD_Version", "CADVersion", GetType(String)))

                For i As Integer = 0 To DT.Rows.Count - 1


                    newSearchResult.InsertResultEntry(New SearchResultEntryForDataRow(DT.Rows(i)), i)
                Next
            End If

            Return newSearchResult
        Catch ex As Exception
            LogHandler.ShowError(GetType(DWGSuche), "Fehler beim Suchen nach Aufträgen." & vbNewLine & ex.Message, ex)
        End Try

        Return Nothing
    End Function
End Class

''' <summary>
''' Finds drawing elements in T_Elements by substring on attribute name, attribute text and block
''' name.
''' </summary>
Public Class AttributSuche
    Inherits SearchProviderBase

    Private Shared m_Instance As AttributSuche
    Private m_ds As TORTERIODataSource

    Public Shared Property Instance As AttributSuche
        Get
            Return m_Instance
        End Get
        Set(value As AttributSuche)
            m_Instance = value
        End Set
    End Property


    Public Sub New(ds As TORTERIODataSource)

        m_Id = Guid.NewGuid
        m_ds = ds

        m_Name = "AttributSuche"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""

        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)

        ' Order matters: Search reads index 0 as the attribute name, 1 as the text and 2 as the
        ' block name.
        m_Parameters.Add(New SearchParameter("attribute_name", "Attribut Name", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("Text", "Attribut Text", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("Blockname", "Blockname", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub



    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try

            Dim newSearchResult As New SearchResult

            Dim fnCreateParameter = Function(name As String, value As Object) As DbParameter
                                        Return m_ds.GetNewParameter(name, value)
                                    End Function

            Dim parameters = GetSQLWhere(Parameter, True, fnCreateParameter)
            Dim whereSQL = parameters.Item1
            Dim DT As New DataTable

            ' The query runs only when GetSQLWhere returns a non-blank clause; otherwise execution
            ' falls past the block and the method returns Nothing instead of an empty result.
            If Not String.IsNullOrWhiteSpace(whereSQL) Then

                Dim fields As New List(Of String)


                Dim p As New List(Of DbParameter)
                ' The same %value% wrapping as in DWGSuche applies: blank fields match any
                ' non-NULL column value.
                p.Add(m_ds.GetNewParameter("@tag", "%" & Me.Parameters(0).Value.ToString & "%"))
                p.Add(m_ds.GetNewParameter("@text", "%" & Me.Parameters(1).Value.ToString & "%"))
                p.Add(m_ds.GetNewParameter("@block", "%" & Me.Parameters(2).Value.ToString & "%"))


                ' All three LIKE conditions must hold for an element row to be returned.
                DT = m_ds.RunQuery("SELECT * FROM T_Elements WHERE Attribute_Name like @tag AND Text like @text AND Blockname like @block", p.ToArray)

                If Not DT Is Nothing Then
                    newSearchResult.Columns.Add(New SearchResultColumn("BlockName", "BlockName", GetType(String)))
                    newSearchResult.Columns.Add(New SearchResultColumn("Attribute_Name", "Attribut", GetType(String)))
                    newSearchResult.Columns.Add(New SearchResultColumn("text", "Wert", GetType(String)))
                    newSearchResult.Columns.Add(New SearchResultColumn("Elementtype", "Elementtyp", GetType(String)))
                    newSearchResult.Columns.Add(New SearchResultColumn("Layoutname", "Layout", GetType(String)))
                    newSearchResult.Columns.Add(New SearchResultColumn("Position_X", "Position X", GetType(Double)))
                    newSearchResult.Columns.Add(New SearchResultColumn("Position_Y", "Position Y", GetType(Double)))
                    newSearchResult.Columns.Add(New SearchResultColumn("Handle", "Handle", GetType(String)))
                    ' ID and File_ID are declared as Guid columns so that each element can be
                    ' traced back to its file in T_Files.
                    newSearchResult.Columns.Add(New SearchResultColumn("ID", "ID", GetType(Guid)))
                    newSearchResult.Columns.Add(New SearchResultColumn("File_ID", "File_ID", GetType(Guid)))

                    For i As Integer = 0 To DT.Rows.Count - 1

                        newSearchResult.InsertResultEntry(New SearchResultEntryForDataRow(DT.Rows(i)), i)
                    Next
                End If

                Return newSearchResult
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(AttributSuche), "Fehler beim Suchen nach Aufträgen." & vbNewLine & ex.Message, ex)
        End Try

        ' Reached after a logged exception or when no WHERE clause was produced.
        Return Nothing
    End Function
End Class
