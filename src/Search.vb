' Defines two more search providers over the element table, built like those in CADLogging.vb: the
' constructor sets identity fields and the parameter list, and Search turns parameter values into
' DbParameters, runs SQL through the data source and fills a SearchResult row by row. One finds
' elements whose Z position lies inside a band around zero without being zero. The other lists
' block elements and turns the attribute references under each block into extra result columns,
' one per distinct attribute name, running one extra query per block found. Errors go to
' LogHandler.ShowError and yield Nothing.
Imports System.Data.Common
Imports TORTERIO.Search

Public Class Z_UngleichNull
    Inherits SearchProviderBase
    Private Shared m_Instance As Z_UngleichNull

    Public Shared Property Instance As Z_UngleichNull
        Get
            Return m_Instance
        End Get
        Set(value As Z_UngleichNull)
            m_Instance = value
        End Set
    End Property
    Private m_ds As XMLStructure.TORTERIODataSource
    Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        m_Id = Guid.NewGuid
        m_ds = ds
        m_Name = "Z_UngleichNull"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""
        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        ' Search reads this value as text through Val, so decimal input such as "0,5" still gives
        ' a fractional band.
        m_Parameters.Add(New SearchParameter("Differenz", "Differenz", GetType(Integer), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub

    ''' <summary>
    ''' Returns elements with 0 &lt; |Position_Z| &lt; diff; blank or non-numeric input gives diff
    ''' 0, an empty band, and so a result with columns but no entries.
    ''' </summary>
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim result As New SearchResult
            Dim sqlWhere = GetSQLWhere(Parameter, True, Function(name, value) m_ds.GetNewParameter(name, value))

            Dim dt As New DataTable
            Dim sqlparms As New List(Of DbParameter)
            ' A comma is replaced by a dot because Val only reads "." as the decimal separator.
            ' Val stops at the first character it cannot read and returns 0 for non-numeric input.
            ' Abs makes a negative input work the same as a positive one. For example, "0,5" gives
            ' -0.5 < Z < 0.5 with Z <> 0. Of several values split by ";", the largest band holds
            ' all the others.
            Dim diff As Double = Split(Replace(Parameters(0).Value.ToString, ",", "."), ";").Max(Function(v) Math.Abs(Val(v)))
            sqlparms.Add(m_ds.GetNewParameter("@pdiff", diff))
            ' The negated copy is the lower bound: for input 2, @pdiff is 2 and @ndiff is -2.
            sqlparms.Add(m_ds.GetNewParameter("@ndiff", -diff))
            ' Both bounds are strict, so an element at exactly diff or -diff is left out, and the
            ' <> test drops elements lying at zero.
            dt = m_ds.RunQuery("SELECT * FROM T_Elements where Position_Z < @pdiff AND Position_Z <> '0' AND Position_Z > @ndiff", sqlparms.ToArray)
            If dt IsNot Nothing Then
                result.Columns.Add(New SearchResultColumn("Elementtype", "Elementtyp", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Layoutname", "Layout", GetType(String)))
                result.Columns.Add(New SearchResultColumn("Position_Z", "Position Z", GetType(Double)))
                result.Columns.Add(New SearchResultColumn("Handle", "Handle", GetType(String)))
                For e = 0 To dt.Rows.Count - 1
                    result.InsertResultEntry(New SearchResultEntryForDataRow(dt.Rows(e)), e)

                Next
            End If
            Return result

        Catch ex As Exception
            LogHandler.ShowError(GetType(Z_UngleichNull), "Fehler beim Suchen nach Aufträgen." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

End Class

Public Class BlockMitAttributen
    Inherits SearchProviderBase
    Private Shared m_Instance As BlockMitAttributen

    Public Shared Property Instance As BlockMitAttributen
        Get
            Return m_Instance
        End Get
        Set(value As BlockMitAttributen)
            m_Instance = value
        End Set
    End Property
    Private m_ds As XMLStructure.TORTERIODataSource
    Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        m_Id = Guid.NewGuid
        m_ds = ds
        m_Name = "BlockMitAttributen"
        m_DisplayName = ""
        m_Description = m_DisplayName
        m_PluginName = ""
        AddParameters()
    End Sub

    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        m_Parameters.Add(New SearchParameter("Blockname", "Block Name", GetType(String), "Geben Sie "";"" ein um nach mehreren Werten zu suchen", True))

    End Sub

    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim result As New SearchResult
            ' When GetSQLWhere returns condition text in Item1, that text and its parameter list
            ' Item2 take the place of the block-name filter below.
            Dim sqlWhere = GetSQLWhere(Parameter, True, Function(name, value) m_ds.GetNewParameter(name, value))

            Dim dt As New DataTable
            Dim sqlparms As New List(Of DbParameter)
            ' Each block name split by ";" is matched as a substring. An empty input becomes "%%"
            ' and matches every block with a non-null name.
            sqlparms.Add(m_ds.GetNewParameter("@blockname", "%" & Parameters(0).Value.ToString & "%"))
            ' The whole list is swapped so that parameters and SQL text stay in step; @blockname
            ' is dropped together with the filter that used it.
            If sqlWhere.Item1 <> "" Then sqlparms = sqlWhere.Item2
            ' Either condition is joined with AND after the element type test, so both branches
            ' return only block elements, and only Blockname and ID are read back.
            dt = m_ds.RunQuery("SELECT Blockname, ID FROM T_Elements WHERE Elementtype like '%block%' AND " & If(sqlWhere.Item1 = "", "Blockname like @blockname", sqlWhere.Item1), sqlparms.ToArray)
            If dt IsNot Nothing Then
                result.Columns.Add(New SearchResultColumn("BlockName", "BlockName", GetType(String)))
                ' Scratch table whose columns grow as new attribute names appear; its first column
                ' holds the block name, which dr(0) relies on.
                Dim dt2 As New DataTable
                dt2.Columns.Add("BlockName", GetType(String))
                For e = 0 To dt.Rows.Count - 1
                    Dim Blockname = dt.Rows(e)("Blockname").ToString
                    Dim BlockID = CType(dt.Rows(e)("ID"), Guid)
                    Dim sqlparms2 As New List(Of DbParameter)
                    sqlparms2.Add(m_ds.GetNewParameter("@blockid", BlockID))
                    ' One query per block: 200 matching blocks mean 201 queries in all.
                    Dim dt3 = m_ds.RunQuery("SELECT Attribute_Name, Text FROM T_Elements WHERE Elementtype = 'AttributeReference' AND Parent_ID = @blockid", sqlparms2.ToArray)
                    For e2 = 0 To dt3.Rows.Count - 1
                        Dim attribute_Name = dt3.Rows(e2)("Attribute_Name").ToString
                        ' A name already seen on an earlier block is not added again, which keeps
                        ' dt2 and the result columns in step.
                        If Not dt2.Columns.Contains(attribute_Name) Then
                            dt2.Columns.Add(attribute_Name)
                            result.Columns.Add(New SearchResultColumn(attribute_Name, attribute_Name, GetType(String)))
                        End If
                    Next
                    ' Created after this block's columns exist, so every attribute of this block
                    ' has a cell; the row is not added to dt2 and only carries values.
                    Dim dr As DataRow = dt2.NewRow
                    For i = 0 To dt3.Rows.Count - 1
                        Dim attribute_Name = dt3.Rows(i)("Attribute_Name").ToString
                        Dim attribute_value = dt3.Rows(i)("Text").ToString
                        ' A repeated attribute name on the same block leaves the later Text in the
                        ' cell.
                        dr.Item(attribute_Name) = attribute_value
                    Next
                    ' Written last, so an attribute called BlockName would be overwritten by the
                    ' block name.
                    dr(0) = Blockname

                    result.InsertResultEntry(New SearchResultEntryForDataRow(dr), e)
                Next
            End If
            Return result

        Catch ex As Exception
            LogHandler.ShowError(GetType(BlockMitAttributen), "Fehler beim Suchen nach Aufträgen." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

End Class
