Imports System.Data.Common

Namespace Search

    Public Interface ISearchParameter
        ReadOnly Property Name As String
        ReadOnly Property Caption As String
        ReadOnly Property Description As String
        ReadOnly Property MultipleValues As Boolean
        Property Value As Object
    End Interface

    Public Interface ISearchResultList
        ReadOnly Property Columns As List(Of SearchResultColumn)
        ReadOnly Property Entries As List(Of SearchResultEntryForDataRow)
    End Interface

    Public Interface ISearchProvider
        ReadOnly Property Parameters As List(Of ISearchParameter)
        Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
    End Interface

    ''' <summary>
    ''' One field of a search; the surface takes every ParameterType as text. Value starts empty,
    ''' so a blank field falls to the provider's default.
    ''' </summary>
    Public Class SearchParameter
        Implements ISearchParameter

        Public Sub New(ByVal Name As String, ByVal Caption As String, ByVal ParameterType As Type, ByVal Description As String, ByVal MultipleValues As Boolean)
            Me.Name = Name
            Me.Caption = Caption
            Me.Description = Description
            Me.MultipleValues = MultipleValues
        End Sub

        Public ReadOnly Property Name As String Implements ISearchParameter.Name
        Public ReadOnly Property Caption As String Implements ISearchParameter.Caption
        Public ReadOnly Property Description As String Implements ISearchParameter.Description
        ''' <summary>The value may hold several alternatives split by ";".</summary>
        Public ReadOnly Property MultipleValues As Boolean Implements ISearchParameter.MultipleValues
        Public Property Value As Object = "" Implements ISearchParameter.Value
    End Class

    Public Class SearchResultColumn
        Public Sub New(ByVal Name As String, ByVal Caption As String, ByVal ColumnType As Type)
            Me.Name = Name
            Me.Caption = Caption
            Me.ColumnType = ColumnType
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property ColumnType As Type
    End Class

    Public Class SearchResultEntryForDataRow
        Private ReadOnly pRow As DataRow

        Public Sub New(ByVal Row As DataRow)
            pRow = Row
        End Sub

        ''' <summary>The row's value in the column of that name, DBNull when the row has no such column.</summary>
        Public Function GetValue(ByVal ColumnName As String) As Object
            Return If(pRow.Table.Columns.Contains(ColumnName), pRow(ColumnName), DBNull.Value)
        End Function
    End Class

    Public Class SearchResult
        Implements ISearchResultList

        Public ReadOnly Property Columns As New List(Of SearchResultColumn) Implements ISearchResultList.Columns
        Public ReadOnly Property Entries As New List(Of SearchResultEntryForDataRow) Implements ISearchResultList.Entries

        Public Sub InsertResultEntry(ByVal Entry As SearchResultEntryForDataRow, ByVal Index As Integer)
            Entries.Insert(Index, Entry)
        End Sub
    End Class

    Public MustInherit Class SearchProviderBase
        Implements ISearchProvider

        Protected m_Id As Guid
        Protected m_Name As String
        Protected m_DisplayName As String
        Protected m_Description As String
        Protected m_PluginName As String
        Protected m_Parameters As List(Of ISearchParameter)

        Public ReadOnly Property Parameters As List(Of ISearchParameter) Implements ISearchProvider.Parameters
            Get
                Return m_Parameters
            End Get
        End Property

        Public MustOverride Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList Implements ISearchProvider.Search

        ''' <summary>The name the provider list shows.</summary>
        Public Overrides Function ToString() As String
            Return m_Name
        End Function

        ''' <summary>
        ''' The where text of the parameters that have a value, joined by AND, with its parameters
        ''' made by CreateParameter. The alternatives of a value that may hold several are joined by
        ''' OR; with UseLike each is matched as a substring. The text is empty when no parameter has
        ''' a value.
        ''' </summary>
        Protected Function GetSQLWhere(ByVal Parameters As List(Of ISearchParameter), ByVal UseLike As Boolean, ByVal CreateParameter As Func(Of String, Object, DbParameter)) As (String, List(Of DbParameter))
            Dim conditions As New List(Of String)
            Dim dbParameters As New List(Of DbParameter)
            For Each p In Parameters.Where(Function(x) Not String.IsNullOrWhiteSpace(CStr(x.Value)))
                Dim alternatives As New List(Of String)
                For Each v In If(p.MultipleValues, CStr(p.Value).Split(";"c), {CStr(p.Value)}).Select(Function(x) x.Trim).Where(Function(x) x <> "")
                    Dim name As String = "@" & p.Name & dbParameters.Count
                    dbParameters.Add(CreateParameter(name, If(UseLike, "%" & v & "%", v)))
                    alternatives.Add(p.Name & If(UseLike, " LIKE ", " = ") & name)
                Next
                conditions.Add("(" & String.Join(" OR ", alternatives) & ")")
            Next
            Return (String.Join(" AND ", conditions), dbParameters)
        End Function
    End Class

End Namespace
