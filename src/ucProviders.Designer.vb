<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucProviders
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ehSearch = New System.Windows.Forms.Integration.ElementHost()
        Me.cmbProvider = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'ehSearch
        '
        Me.ehSearch.Location = New System.Drawing.Point(0, 97)
        Me.ehSearch.Name = "ehSearch"
        Me.ehSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ehSearch.TabIndex = 0
        Me.ehSearch.Text = "ehSearch"
        Me.ehSearch.Child = Nothing
        '
        'cmbProvider
        '
        Me.cmbProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProvider.FormattingEnabled = True
        Me.cmbProvider.Location = New System.Drawing.Point(0, 0)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.Size = New System.Drawing.Size(202, 21)
        Me.cmbProvider.TabIndex = 1
        '
        'ucProviders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbProvider)
        Me.Controls.Add(Me.ehSearch)
        Me.Name = "ucProviders"
        Me.Size = New System.Drawing.Size(711, 396)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ehSearch As System.Windows.Forms.Integration.ElementHost
    Friend WithEvents cmbProvider As System.Windows.Forms.ComboBox
End Class
