Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Search

    ''' <summary>
    ''' The surface of one search provider, built in code: a captioned field per parameter bound to
    ''' its Value, a search button, the result grid bound to the view model and a save button that
    ''' InSave shows.
    ''' </summary>
    Public Class GenericSearchSurface
        Inherits UserControl
        ''' <summary>
        ''' The save button is made once with the control and starts collapsed, so InSave can show
        ''' or hide it before or after Build runs; Build only places it in the field panel and wires
        ''' its Click.
        ''' </summary>
        Private ReadOnly pSave As New Button With {.Content = "Speichern", .Visibility = Visibility.Collapsed}

        Public Property InSave As Visibility
            Get
                Return pSave.Visibility
            End Get
            Set(value As Visibility)
                pSave.Visibility = value
            End Set
        End Property

        Public Sub New()
            ' The whole surface is built when the DataContext is set, and it must then be a
            ' GenericSearchSurfaceViewModel, because Build casts it and reads its provider's
            ' parameters at once.
            AddHandler DataContextChanged, AddressOf Build
        End Sub

        Private Sub Build(sender As Object, e As DependencyPropertyChangedEventArgs)
            Dim vm = CType(DataContext, TORTERIOPlugIn.GenericSearchSurfaceViewModel)
            Dim fields As New StackPanel
            For Each p In vm.Provider.Parameters
                fields.Children.Add(New Label With {.Content = p.Caption})
                Dim box As New TextBox With {.ToolTip = p.Description}
                ' The binding's source is the parameter itself, not the DataContext, and each
                ' keystroke writes the text to Value, so a search started while the box still has
                ' focus sees the last text typed.
                box.SetBinding(TextBox.TextProperty, New Binding("Value") With {.Source = p, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
                fields.Children.Add(box)
            Next
            Dim searchButton As New Button With {.Content = "Suchen"}
            AddHandler searchButton.Click, Sub() vm.Search()
            AddHandler pSave.Click, Sub() Save(vm.Results)
            fields.Children.Add(searchButton)
            fields.Children.Add(pSave)

            Dim grid As New DataGrid With {.IsReadOnly = True}
            ' With no source given, this binding resolves against the view model and re-reads
            ' Results when Search raises PropertyChanged for it.
            grid.SetBinding(DataGrid.ItemsSourceProperty, New Binding("Results"))
            grid.SetBinding(DataGrid.SelectedItemProperty, New Binding("SelectedResult") With {.Mode = BindingMode.TwoWay})
            ' Generated columns are named by the DataView's column names; the header is swapped
            ' for the column's Caption, so a column "FileName" captioned "Datei" shows "Datei".
            AddHandler grid.AutoGeneratingColumn, Sub(s, a) a.Column.Header = vm.Results.Table.Columns(a.PropertyName).Caption

            Dim panel As New DockPanel
            ' A DockPanel by default fills its last child, so the grid takes all the space under
            ' the fields.
            DockPanel.SetDock(fields, Dock.Top)
            panel.Children.Add(fields)
            panel.Children.Add(grid)
            Content = panel
        End Sub

        ''' <summary>
        ''' Writes the shown results, tab-separated under their captions, to a file the user picks.
        ''' </summary>
        Private Sub Save(results As DataView)
            If results Is Nothing Then Return
            Dim dialog As New Microsoft.Win32.SaveFileDialog With {.Filter = "Text (*.txt)|*.txt"}
            ' ShowDialog gives a nullable Boolean, and both Nothing and False count as cancelled.
            If Not dialog.ShowDialog().GetValueOrDefault Then Return
            Dim lines As New List(Of String) From {String.Join(vbTab, results.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.Caption))}
            ' Rows come in the view's order and filter, not the table's, and each value is written
            ' by its ToString, so DBNull gives an empty cell.
            lines.AddRange(results.Cast(Of DataRowView).Select(Function(r) String.Join(vbTab, r.Row.ItemArray)))
            IO.File.WriteAllLines(dialog.FileName, lines)
        End Sub
    End Class

End Namespace
