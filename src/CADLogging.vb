' Defines four search providers over CAD logging tables, each derived from SearchProviderBase and
' holding the data source given to its constructor. The constructor sets a new Guid, the name and
' the parameter list. Search reads the parameter values by position, turns them into DbParameters,
' runs one SQL query through the data source and copies each returned row into a SearchResult
' under fixed columns. The queries cover logged open commands per file, element text, block
' elements by block and layout name, and file records for one exact file name. A failed search is
' reported through LogHandler.ShowError and returns Nothing.
Imports System.Data.Common
Imports TORTERIO.Search

Public Class LadezeitVerlauf
    Inherits SearchProviderBase

    ''' <summary>
    ''' Backing field for Instance; it stays Nothing until a caller assigns it, since nothing in
    ''' this class does.
    ''' </summary>
    Private Shared m_Instance As LadezeitVerlauf

    Public Shared Property Instance As LadezeitVerlauf
        Get
            Return m_Instance
        End Get
        Set(value As LadezeitVerlauf)
            m_Instance = value
        End Set
    End Property
    ''' <summary>
    ''' Used by Search both to create DbParameters and to run the query.
    ''' </summary>
    Private m_ds As XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' Sets the identity fields inherited from SearchProviderBase; each instance gets its own Guid,
    ''' and display name and description are both left empty.
    ''' </summary>
    Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        m_Id = Guid.NewGuid
        m_ds = ds
        m_Name = "LadezeitVerlauf"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""
        ' Search reads the first entry of this list by index, so the list has to be filled before
        ' any search.
        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        m_Parameters.Add(New SearchParameter("filename", "FileName", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub

    ''' <summary>
    ''' Returns an empty SearchResult without columns when the file name is blank, a filled one
    ''' after a successful query, and Nothing after an error has been reported.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim result As New SearchResult
            Dim sqlWhere = GetSQLWhere(Parameter, True, Function(name, value) m_ds.GetNewParameter(name, value))

            Dim dt As New DataTable
            ' The value is taken from the provider's Parameters by position, not from the
            ' Parameter argument; a Nothing value makes ToString throw and ends in the Catch
            ' block.
            Dim FileName = Parameters(0).Value.ToString
            ' A blank or whitespace-only file name skips the query, so an empty pattern never
            ' reaches the database.
            If Not String.IsNullOrWhiteSpace(FileName) Then
                Dim sqlparms As New List(Of DbParameter)
                ' Replacing * with % turns the user wildcard into a LIKE wildcard: "A*" becomes
                ' "A%" and matches every file name starting with A, while a value without * is
                ' used as the whole pattern.
                sqlparms.Add(m_ds.GetNewParameter("@FileName", Replace(Parameters(0).Value.ToString, "*", "%")))
                ' Only commands whose name contains "open" are kept, and Command_Start is returned
                ' as SaveTime, the name the result column below uses.
                Dim sql = "SELECT Command_Name, Command_Duration, Command_Start as SaveTime, FileNames.file_name, Username FROM ishcadlogging.dbo.Q_Command_Duration "
                ' The inner join attaches each logged command to its file name through File_ID;
                ' commands without a matching file row drop out.
                sql &= "INNER JOIN (select file_name, File_ID from t_Files) FileNames ON FileNames.file_ID = ishcadlogging.dbo.Q_Command_Duration.file_ID "
                ' Sorting by file name, then newest start first, groups each file's open commands
                ' with the latest one on top.
                sql &= "WHERE Command_Name LIKE '%open%' AND FileNames.File_Name like @FileName ORDER BY File_Name, Command_Start DESC "
                dt = m_ds.RunQuery(sql, sqlparms.ToArray)
                ' Columns are declared only when a table came back, so a query that returns
                ' Nothing leaves the result without columns.
                If dt IsNot Nothing Then
                    result.Columns.Add(New SearchResultColumn("Command_Name", "Command_Name", GetType(String)))
                    result.Columns.Add(New SearchResultColumn("Command_Duration", "Command_Duration", GetType(Int32)))
                    result.Columns.Add(New SearchResultColumn("SaveTime", "SaveTime", GetType(Date)))
                    result.Columns.Add(New SearchResultColumn("file_name", "FileName", GetType(String)))
                    result.Columns.Add(New SearchResultColumn("Username", "Username", GetType(String)))

                    ' Each row is inserted at its own index, which keeps the query's sort order;
                    ' zero rows give a result with columns but no entries.
                    For e = 0 To dt.Rows.Count - 1
                        result.InsertResultEntry(New SearchResultEntryForDataRow(dt.Rows(e)), e)

                    Next
                End If

            End If
            Return result

        Catch ex As Exception
            ' The exception is reported, not rethrown, so callers have to treat Nothing as a
            ' failed search.
            LogHandler.ShowError(GetType(LadezeitVerlauf), "Fehler beim Suchen nach Aufträgen." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

End Class

''' <summary>
''' Finds elements whose Text contains the entered value and adds the name of the file each one
''' belongs to.
''' </summary>
Public Class TextSuche
    Inherits SearchProviderBase
    Private Shared m_Instance As TextSuche

    Public Shared Property Instance As TextSuche
        Get
            Return m_Instance
        End Get
        Set(value As TextSuche)
            m_Instance = value
        End Set
    End Property
    Private m_ds As XMLStructure.TORTERIODataSource
    Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        m_Id = Guid.NewGuid
        m_ds = ds
        m_Name = "Textsuche"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""
        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        m_Parameters.Add(New SearchParameter("Text", "Text", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub

    ''' <summary>
    ''' There is no blank check here: an empty value becomes "%%", which matches every element with
    ''' a non-null Text.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim result As New SearchResult
            Dim sqlWhere = GetSQLWhere(Parameter, True, Function(name, value) m_ds.GetNewParameter(name, value))

            Dim dt As New DataTable
            Dim sqlparms As New List(Of DbParameter)
            ' Wrapping the value in % makes it a substring match, so "AB" becomes "%AB%" and
            ' matches "XABY"; a typed * is not converted.
            sqlparms.Add(m_ds.GetNewParameter("@text", "%" & Parameters(0).Value.ToString & "%"))
            dt = m_ds.RunQuery("SELECT * FROM T_Elements INNER JOIN (select file_name, File_ID from t_Files) FileNames ON FileNames.file_ID = T_Elements.file_ID WHERE Text like @text ", sqlparms.ToArray)
            If dt IsNot Nothing Then
                result.Columns.Add(New SearchResultColumn("text", "Text", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Attribute_Name", "Attribut", GetType(String)))
                result.Columns.Add(New SearchResultColumn("BlockName", "BlockName", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Elementtype", "Elementtyp", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Layoutname", "Layout", GetType(String)))
                result.Columns.Add(New SearchResultColumn("File_name", "File_name", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Handle", "Handle", GetType(String)))
                For e = 0 To dt.Rows.Count - 1
                    result.InsertResultEntry(New SearchResultEntryForDataRow(dt.Rows(e)), e)

                Next
            End If
            Return result

        Catch ex As Exception
            LogHandler.ShowError(GetType(TextSuche), "Fehler beim Suchen nach Aufträgen." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

End Class
Public Class BlockSuche
    Inherits SearchProviderBase
    Private Shared m_Instance As BlockSuche

    Public Shared Property Instance As BlockSuche
        Get
            Return m_Instance
        End Get
        Set(value As BlockSuche)
            m_Instance = value
        End Set
    End Property
    Private m_ds As XMLStructure.TORTERIODataSource
    Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        m_Id = Guid.NewGuid
        m_ds = ds
        m_Name = "BlockSuche"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""
        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        ' Order matters: Search reads the block name as Parameters(0) and the layout name as
        ' Parameters(1).
        m_Parameters.Add(New SearchParameter("blockName", "Blockname", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
        m_Parameters.Add(New SearchParameter("layoutName", "Layoutname", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))
    End Sub

    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim result As New SearchResult
            Dim sqlWhere = GetSQLWhere(Parameter, True, Function(name, value) m_ds.GetNewParameter(name, value))

            Dim dt As New DataTable
            dt.Columns.Add("ID")
            dt.Columns.Add("File_ID")
            dt.Columns.Add("BlockName")
            dt.Columns.Add("Layer")
            dt.Columns.Add("Layout")
            dt.Columns.Add("Handle")

            Dim sqlparms As New List(Of DbParameter)
            ' The block name is matched whole except where * stands, so "V*" finds every block
            ' name starting with V; unlike the layout filter, an empty value does not match all
            ' names.
            sqlparms.Add(m_ds.GetNewParameter("@block", Replace(Parameters(0).Value.ToString, "*", "%")))
            ' The layout name is always a substring match, and an empty value keeps every non-null
            ' layout.
            sqlparms.Add(m_ds.GetNewParameter("@layout", "%" & Parameters(1).Value.ToString & "%"))
            dt = m_ds.RunQuery("SELECT * FROM T_Elements WHERE Blockname like @block AND Layoutname like @layout AND Elementtype like '%Block%' ", sqlparms.ToArray)
            If dt IsNot Nothing Then

                result.Columns.Add(New SearchResultColumn("BlockName", "BlockName", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Layer", "Layer", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Layoutname", "Layout", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Elementtype", "Elementtyp", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Handle", "Handle", GetType(String)))

                For e = 0 To dt.Rows.Count - 1
                    result.InsertResultEntry(New SearchResultEntryForDataRow(dt.Rows(e)), e)

                Next
            End If

            Return result

        Catch ex As Exception
            LogHandler.ShowError(GetType(BlockSuche), "Fehler beim Suchen nach Aufträgen." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

End Class

''' <summary>
''' Returns the T_Files records for one file name, shown with user, device, CAD version and IP
''' columns.
''' </summary>
Public Class LaengsteLadezeit
    Inherits SearchProviderBase
    Private Shared m_Instance As LaengsteLadezeit

    Public Shared Property Instance As LaengsteLadezeit
        Get
            Return m_Instance
        End Get
        Set(value As LaengsteLadezeit)
            m_Instance = value
        End Set
    End Property
    Private m_ds As XMLStructure.TORTERIODataSource
    Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        m_Id = Guid.NewGuid
        m_ds = ds
        m_Name = "LaengsteLadezeit"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""
        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        m_Parameters.Add(New SearchParameter("filename", "FileName", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub

    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim result As New SearchResult
            Dim sqlWhere = GetSQLWhere(Parameter, True, Function(name, value) m_ds.GetNewParameter(name, value))

            Dim dt As New DataTable
            Dim sqlparms As New List(Of DbParameter)
            ' The query compares with =, so only the exact file name matches and * has no wildcard
            ' meaning.
            sqlparms.Add(m_ds.GetNewParameter("@FileName", Parameters(0).Value.ToString))
            dt = m_ds.RunQuery("SELECT * FROM T_Files WHERE File_Name = @FileName", sqlparms.ToArray)
            If dt IsNot Nothing Then
                result.Columns.Add(New SearchResultColumn("Username", "Username", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Device", "Device", GetType(String)))
                result.Columns.Add(New SearchResultColumn("CAD_Version", "CADVersion", GetType(String)))
                result.Columns.Add(New SearchResultColumn("IP", "IPs", GetType(String)))
                For e = 0 To dt.Rows.Count - 1
                    result.InsertResultEntry(New SearchResultEntryForDataRow(dt.Rows(e)), e)

                Next
            End If
            Return result

        Catch ex As Exception
            LogHandler.ShowError(GetType(LaengsteLadezeit), "Fehler beim Suchen nach Aufträgen." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

End Class
