<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnsrvrGroupsForm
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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        GroupTabs = New TabControl()
        GroupsPage = New TabPage()
        GroupList = New ListView()
        NameColumn = New ColumnHeader()
        MembersColumn = New ColumnHeader()
        RoleColumn = New ColumnHeader()
        DescriptionColumn = New ColumnHeader()
        TopPanel = New FlowLayoutPanel()
        GroupNameLabel = New Label()
        GroupNameBox = New TextBox()
        JoinButton = New Button()
        LeaveButton = New Button()
        OpenButton = New Button()
        InfoButton = New Button()
        ListButton = New Button()
        BottomPanel = New FlowLayoutPanel()
        GroupsSendVia = New AnsrvrSendViaPanel()
        StatusLabel = New Label()
        DestinationTimer = New Timer(components)
        GroupTabs.SuspendLayout()
        GroupsPage.SuspendLayout()
        TopPanel.SuspendLayout()
        BottomPanel.SuspendLayout()
        SuspendLayout()
        '
        ' GroupTabs
        '
        GroupTabs.Controls.Add(GroupsPage)
        GroupTabs.Dock = DockStyle.Fill
        GroupTabs.Name = "GroupTabs"
        '
        ' GroupsPage
        '
        GroupsPage.Controls.Add(GroupList)
        GroupsPage.Controls.Add(TopPanel)
        GroupsPage.Controls.Add(BottomPanel)
        GroupsPage.Name = "GroupsPage"
        GroupsPage.Padding = New Padding(6)
        GroupsPage.Text = "Groups"
        '
        ' GroupList
        '
        GroupList.Columns.AddRange(New ColumnHeader() {NameColumn, MembersColumn, RoleColumn, DescriptionColumn})
        GroupList.Dock = DockStyle.Fill
        GroupList.FullRowSelect = True
        GroupList.HideSelection = False
        GroupList.MultiSelect = False
        GroupList.Name = "GroupList"
        GroupList.View = View.Details
        NameColumn.Text = "Group"
        NameColumn.Width = 110
        MembersColumn.Text = "Members"
        MembersColumn.Width = 80
        RoleColumn.Text = "You"
        RoleColumn.Width = 120
        DescriptionColumn.Text = "Description"
        DescriptionColumn.Width = 300
        '
        ' TopPanel
        '
        TopPanel.AutoSize = True
        TopPanel.Controls.AddRange(New Control() {GroupNameLabel, GroupNameBox, JoinButton, LeaveButton, OpenButton, InfoButton, ListButton})
        TopPanel.Dock = DockStyle.Top
        TopPanel.Name = "TopPanel"
        GroupNameLabel.AutoSize = True
        GroupNameLabel.Margin = New Padding(3, 8, 3, 0)
        GroupNameLabel.Text = "Group"
        GroupNameBox.CharacterCasing = CharacterCasing.Upper
        GroupNameBox.Name = "GroupNameBox"
        GroupNameBox.Width = 120
        JoinButton.AutoSize = True
        JoinButton.Text = "Join"
        LeaveButton.AutoSize = True
        LeaveButton.Text = "Leave"
        OpenButton.AutoSize = True
        OpenButton.Text = "Open Chat"
        InfoButton.AutoSize = True
        InfoButton.Text = "Info"
        ListButton.AutoSize = True
        ListButton.Text = "My Groups"
        '
        ' BottomPanel
        '
        BottomPanel.AutoSize = True
        BottomPanel.Controls.Add(GroupsSendVia)
        BottomPanel.Controls.Add(StatusLabel)
        BottomPanel.Dock = DockStyle.Bottom
        BottomPanel.FlowDirection = FlowDirection.TopDown
        BottomPanel.Name = "BottomPanel"
        BottomPanel.WrapContents = False
        StatusLabel.AutoSize = True
        StatusLabel.ForeColor = Color.DimGray
        StatusLabel.Margin = New Padding(3, 4, 3, 4)
        StatusLabel.Name = "StatusLabel"
        '
        ' DestinationTimer
        '
        DestinationTimer.Interval = 2000
        '
        ' AnsrvrGroupsForm
        '
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(680, 560)
        Controls.Add(GroupTabs)
        MinimumSize = New Size(480, 360)
        Name = "AnsrvrGroupsForm"
        StartPosition = FormStartPosition.WindowsDefaultLocation
        Text = "ANSRVR Groups"
        GroupTabs.ResumeLayout(False)
        GroupsPage.ResumeLayout(False)
        GroupsPage.PerformLayout()
        TopPanel.ResumeLayout(False)
        TopPanel.PerformLayout()
        BottomPanel.ResumeLayout(False)
        BottomPanel.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents GroupTabs As TabControl
    Friend WithEvents GroupsPage As TabPage
    Friend WithEvents GroupList As ListView
    Friend WithEvents NameColumn As ColumnHeader
    Friend WithEvents MembersColumn As ColumnHeader
    Friend WithEvents RoleColumn As ColumnHeader
    Friend WithEvents DescriptionColumn As ColumnHeader
    Friend WithEvents TopPanel As FlowLayoutPanel
    Friend WithEvents GroupNameLabel As Label
    Friend WithEvents GroupNameBox As TextBox
    Friend WithEvents JoinButton As Button
    Friend WithEvents LeaveButton As Button
    Friend WithEvents OpenButton As Button
    Friend WithEvents InfoButton As Button
    Friend WithEvents ListButton As Button
    Friend WithEvents BottomPanel As FlowLayoutPanel
    Friend WithEvents GroupsSendVia As AnsrvrSendViaPanel
    Friend WithEvents StatusLabel As Label
    Friend WithEvents DestinationTimer As Timer
End Class
