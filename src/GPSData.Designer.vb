<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GPSData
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
        Me.FixListView = New System.Windows.Forms.ListView()
        Me.FieldColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.ValueColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.SatellitesListView = New System.Windows.Forms.ListView()
        Me.PrnColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.ElevationColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.AzimuthColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.SnrColumnHeader = New System.Windows.Forms.ColumnHeader()
        Me.SuspendLayout()
        '
        'FixListView
        '
        Me.FixListView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.FixListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.FieldColumnHeader, Me.ValueColumnHeader})
        Me.FixListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.FixListView.Location = New System.Drawing.Point(8, 8)
        Me.FixListView.Name = "FixListView"
        Me.FixListView.Size = New System.Drawing.Size(250, 325)
        Me.FixListView.TabIndex = 0
        Me.FixListView.UseCompatibleStateImageBehavior = False
        Me.FixListView.View = System.Windows.Forms.View.Details
        '
        'FieldColumnHeader
        '
        Me.FieldColumnHeader.Width = 110
        '
        'ValueColumnHeader
        '
        Me.ValueColumnHeader.Width = 130
        '
        'SatellitesListView
        '
        Me.SatellitesListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SatellitesListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.PrnColumnHeader, Me.ElevationColumnHeader, Me.AzimuthColumnHeader, Me.SnrColumnHeader})
        Me.SatellitesListView.Location = New System.Drawing.Point(266, 8)
        Me.SatellitesListView.Name = "SatellitesListView"
        Me.SatellitesListView.Size = New System.Drawing.Size(240, 325)
        Me.SatellitesListView.TabIndex = 1
        Me.SatellitesListView.UseCompatibleStateImageBehavior = False
        Me.SatellitesListView.View = System.Windows.Forms.View.Details
        '
        'PrnColumnHeader
        '
        Me.PrnColumnHeader.Text = "Satellite"
        Me.PrnColumnHeader.Width = 60
        '
        'ElevationColumnHeader
        '
        Me.ElevationColumnHeader.Text = "Elevation"
        Me.ElevationColumnHeader.Width = 60
        '
        'AzimuthColumnHeader
        '
        Me.AzimuthColumnHeader.Text = "Azimuth"
        Me.AzimuthColumnHeader.Width = 60
        '
        'SnrColumnHeader
        '
        Me.SnrColumnHeader.Text = "Signal"
        Me.SnrColumnHeader.Width = 55
        '
        'GPSData
        '
        Me.ClientSize = New System.Drawing.Size(514, 341)
        Me.Controls.Add(Me.SatellitesListView)
        Me.Controls.Add(Me.FixListView)
        Me.Name = "GPSData"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "GPS Dashboard"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents FixListView As ListView
    Friend WithEvents FieldColumnHeader As ColumnHeader
    Friend WithEvents ValueColumnHeader As ColumnHeader
    Friend WithEvents SatellitesListView As ListView
    Friend WithEvents PrnColumnHeader As ColumnHeader
    Friend WithEvents ElevationColumnHeader As ColumnHeader
    Friend WithEvents AzimuthColumnHeader As ColumnHeader
    Friend WithEvents SnrColumnHeader As ColumnHeader
End Class
