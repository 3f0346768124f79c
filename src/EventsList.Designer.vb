<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class EventsList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.EventsListView = New System.Windows.Forms.ListView()
        Me.TimeColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.SeverityColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.MessageColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.SuspendLayout()
        '
        'EventsListView
        '
        Me.EventsListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.TimeColumnHeader, Me.SeverityColumnHeader, Me.MessageColumnHeader})
        Me.EventsListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EventsListView.FullRowSelect = True
        Me.EventsListView.HideSelection = False
        Me.EventsListView.Location = New System.Drawing.Point(0, 0)
        Me.EventsListView.Name = "EventsListView"
        Me.EventsListView.Size = New System.Drawing.Size(800, 300)
        Me.EventsListView.TabIndex = 0
        Me.EventsListView.UseCompatibleStateImageBehavior = False
        Me.EventsListView.View = System.Windows.Forms.View.Details
        '
        'TimeColumnHeader
        '
        Me.TimeColumnHeader.Text = "Time"
        Me.TimeColumnHeader.Width = 150
        '
        'SeverityColumnHeader
        '
        Me.SeverityColumnHeader.Text = "Type"
        Me.SeverityColumnHeader.Width = 80
        '
        'MessageColumnHeader
        '
        Me.MessageColumnHeader.Text = "Event"
        Me.MessageColumnHeader.Width = 1000
        '
        'EventsList
        '
        Me.ClientSize = New System.Drawing.Size(800, 300)
        Me.Controls.Add(Me.EventsListView)
        Me.Name = "EventsList"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Events"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents EventsListView As ListView
    Friend WithEvents TimeColumnHeader As ColumnHeader
    Friend WithEvents SeverityColumnHeader As ColumnHeader
    Friend WithEvents MessageColumnHeader As ColumnHeader
End Class
