' A WinForms user control lets the user choose a search provider from a combo box and shows a WPF
' search surface for it. On Load, LoadProviders builds the provider list on the shared data
' source, binds it to the combo box and restores a selection. Every selection change goes through
' SetProvider, which builds a fresh surface and view model and places them in the element host.
' Picking a result that has handle and layout columns zooms to that object.
Imports DataSearch.Core
Imports TORTERIO.Search
Imports TORTERIO.XMLStructure
Imports System.Windows.Forms.Integration

Public Class ucProviders

#Region "Declarations"

    Private m_ds As TORTERIODataSource

    ''' <summary>
    ''' While true, SetProvider does nothing, so selection events raised during rebinding are
    ''' ignored.
    ''' </summary>
    Private m_RejectEvents As Boolean = False

    Friend Const ProvidedName As String = "DataSearch"

#End Region

#Region "Properties"

    ''' <summary>
    ''' When true, each newly built surface gets its InSave element set to Visible.
    ''' </summary>
    Public Property InSave As Boolean = True

    Public Property Providers As List(Of ISearchProvider)

    Public Property Surface As GenericSearchSurface

    Public Property SurfaceVM As TORTERIOPlugIn.GenericSearchSurfaceViewModel

    Public Property SelectedProvider As ISearchProvider
        Get
            Return cmbProvider.SelectedItem
        End Get
        Set
            cmbProvider.SelectedItem = Value
            ' SetProvider is also reached through the combo box change event, but it returns early
            ' when the current view model already holds this same instance.
            SetProvider(Value)
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initialisiertes Provider Steuerelement
    ''' </summary>
    ''' <param name="ds">TORTERIO DataSource Proxy Klasse</param>
    Public Sub New(ByVal ds As TORTERIODataSource)
        Me.New
        Me.m_ds = ds
    End Sub

#End Region

#Region "Methods"

    Private Sub ucProviders_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LoadProviders()

    End Sub

    Private Sub LoadProviders()

        If Me.Providers Is Nothing Then Me.Providers = New List(Of ISearchProvider)
        Me.Providers.Clear()

        m_RejectEvents = True

        Dim oldProv As ISearchProvider = cmbProvider.SelectedItem
        ' Prefer the provider of the active view model, so a reload keeps the user's current
        ' search.
        If Me.SurfaceVM IsNot Nothing AndAlso oldProv IsNot SurfaceVM.Provider Then oldProv = SurfaceVM.Provider

        Dim p As New AttributSuche(m_ds)
        Me.Providers.Add(p)

        Dim txt = New TextSuche(m_ds)
        Me.Providers.Add(txt)

        Dim BlockSuche = New BlockSuche(m_ds)
        Me.Providers.Add(BlockSuche)

        Dim DWGSuche = New DWGSuche(m_ds)
        Me.Providers.Add(DWGSuche)

        Dim CmdOhneEnde = New CommandOhneEnde(m_ds)
        Me.Providers.Add(CmdOhneEnde)

        Dim LastCmd = New LetzteAktion(m_ds)
        Me.Providers.Add(LastCmd)

        Dim BlockAttributen = New BlockMitAttributen(m_ds)
        Me.Providers.Add(BlockAttributen)

        Dim NichtNull = New Z_UngleichNull(m_ds)
        Me.Providers.Add(NichtNull)

        Dim OftGespeichert = New OftGespeichert(m_ds)
        Me.Providers.Add(OftGespeichert)

        Dim LadezeitVerlauf = New LadezeitVerlauf(m_ds)
        Me.Providers.Add(LadezeitVerlauf)

        Me.Providers.Add(New LaengsteLadezeit(m_ds))

        ' The empty placeholder shifts the others up by one, so index 2 below is the TextSuche
        ' instance.
        Me.Providers.Insert(0, New TORTERIOPlugIn.EmptyProvider)

        cmbProvider.DataSource = Me.Providers
        ' Selection events from binding were ignored, so the assignment below is what builds the
        ' surface.
        m_RejectEvents = False

        If oldProv Is Nothing Then
            cmbProvider.SelectedItem = Me.Providers(2)
        Else
            cmbProvider.SelectedItem = oldProv
        End If

    End Sub

    Public Sub SetProvider(ByVal provider As ISearchProvider)
        Try
            If Not m_RejectEvents Then
                Dim oldProv As ISearchProvider = If(SurfaceVM Is Nothing, Nothing, SurfaceVM.Provider)
                ' The same instance is already shown, so nothing is rebuilt.
                If oldProv Is provider Then Exit Sub
                ' Detach the old surface before the host is cleared or refilled.
                ehSearch.Child = Nothing
                If TypeOf provider Is TORTERIOPlugIn.EmptyProvider Then
                    ' Clearing the view model means choosing a real provider later is never taken
                    ' as unchanged.
                    SurfaceVM = Nothing
                    Exit Sub
                End If

                Surface = New GenericSearchSurface
                SurfaceVM = New TORTERIOPlugIn.GenericSearchSurfaceViewModel(m_ds, provider, Surface)
                If Me.InSave Then Surface.InSave = System.Windows.Visibility.Visible
                Surface.DataContext = SurfaceVM
                ' NaN means automatic size in WPF, so the surface sizes to its host.
                Surface.Width = Double.NaN
                Surface.Height = Double.NaN
                AddHandler SurfaceVM.OnSelectedResultChanged, AddressOf OnSelectedResultChanged
                ehSearch.Child = Surface
            End If
        Catch ex As Exception
            ' Errors are logged and shown, not passed on to the event's caller.
            LogHandler.ShowError(GetType(F_DataSearch), "Fehler " & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmbProvider_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbProvider.SelectedValueChanged

        SetProvider(cmbProvider.SelectedItem)

    End Sub

    Private Sub OnSelectedResultChanged(selectedResult As DataRowView)
        Try
            ' Only results whose table has both columns trigger a zoom; all others are ignored.
            If selectedResult.Row.Table.Columns.Contains("Handle") AndAlso selectedResult.Row.Table.Columns.Contains("Layoutname") Then
                Dim handle = selectedResult.Item("Handle").ToString
                Dim layoutname = selectedResult.Item("Layoutname").ToString
                RalriFen.zoomToObject(handle, layoutname)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(F_DataSearch), "Fehler " & ex.Message, ex)
        End Try
    End Sub

#End Region

End Class
