Imports System.ComponentModel
Imports TORTERIO.Search

Namespace TORTERIOPlugIn

    ''' <summary>
    ''' The blank first entry of the provider list: no parameters and no result.
    ''' </summary>
    Public Class EmptyProvider
        Inherits SearchProviderBase

        Public Sub New()
            m_Name = ""
            m_Parameters = New List(Of ISearchParameter)
        End Sub

        Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Runs the provider's search for the surface and holds the result as a DataView whose columns
    ''' are the result's columns, captioned. Choosing a row raises OnSelectedResultChanged. The data
    ''' source and the surface are the caller's; the provider queries its own data source.
    ''' </summary>
    Public Class GenericSearchSurfaceViewModel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event OnSelectedResultChanged(ByVal selectedResult As DataRowView)
        Private pSelectedResult As DataRowView

        Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource, ByVal provider As ISearchProvider, ByVal surface As GenericSearchSurface)
            Me.Provider = provider
        End Sub

        Public ReadOnly Property Provider As ISearchProvider
        Public ReadOnly Property Results As DataView

        Public Sub Search()
            Dim result As ISearchResultList = Provider.Search(Provider.Parameters)
            Dim table As New DataTable
            If result IsNot Nothing Then
                For Each column In result.Columns
                    table.Columns.Add(column.Name, column.ColumnType).Caption = column.Caption
                Next
                For Each entry In result.Entries
                    table.Rows.Add(result.Columns.Select(Function(c) entry.GetValue(c.Name)).ToArray)
                Next
            End If
            _Results = table.DefaultView
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Results)))
        End Sub

        Public Property SelectedResult As DataRowView
            Get
                Return pSelectedResult
            End Get
            Set(value As DataRowView)
                pSelectedResult = value
                If value IsNot Nothing Then RaiseEvent OnSelectedResultChanged(value)
            End Set
        End Property
    End Class

End Namespace
