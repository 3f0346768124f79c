<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MessagingForm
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
        ToolStrip1 = New ToolStrip()
        NewButton = New ToolStripButton()
        ReplyButton = New ToolStripButton()
        EditDraftButton = New ToolStripButton()
        ToolStripSeparator1 = New ToolStripSeparator()
        MarkReadButton = New ToolStripButton()
        MarkUnreadButton = New ToolStripButton()
        ToolStripSeparator2 = New ToolStripSeparator()
        DeleteButton = New ToolStripButton()
        DeleteAllButton = New ToolStripButton()
        RestoreButton = New ToolStripButton()
        EmptyDeletedButton = New ToolStripButton()
        ToolStripSeparator3 = New ToolStripSeparator()
        ResendButton = New ToolStripButton()
        CancelRetryButton = New ToolStripButton()
        ReadingPaneButton = New ToolStripButton()
        OuterSplit = New SplitContainer()
        FolderTree = New TreeView()
        InnerSplit = New SplitContainer()
        MessageList = New ListView()
        PeerColumn = New ColumnHeader()
        BodyColumn = New ColumnHeader()
        TimeColumn = New ColumnHeader()
        StatusColumn = New ColumnHeader()
        ReadingPane = New MessageThreadView()
        ToolStrip1.SuspendLayout()
        CType(OuterSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        OuterSplit.Panel1.SuspendLayout()
        OuterSplit.Panel2.SuspendLayout()
        OuterSplit.SuspendLayout()
        CType(InnerSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        InnerSplit.Panel1.SuspendLayout()
        InnerSplit.Panel2.SuspendLayout()
        InnerSplit.SuspendLayout()
        SuspendLayout()
        '
        ' ToolStrip1
        '
        ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        ToolStrip1.Items.AddRange(New ToolStripItem() {NewButton, ReplyButton, EditDraftButton, ToolStripSeparator1, MarkReadButton, MarkUnreadButton, ToolStripSeparator2, DeleteButton, DeleteAllButton, RestoreButton, EmptyDeletedButton, ToolStripSeparator3, ResendButton, CancelRetryButton, ReadingPaneButton})
        ToolStrip1.Name = "ToolStrip1"
        '
        ' Tool buttons
        '
        NewButton.Text = "New"
        NewButton.ToolTipText = "Write a new message (F6)"
        ReplyButton.Text = "Reply"
        EditDraftButton.Text = "Edit Draft"
        MarkReadButton.Text = "Mark Read"
        MarkUnreadButton.Text = "Mark Unread"
        DeleteButton.Text = "Delete"
        DeleteAllButton.Text = "Delete All"
        DeleteAllButton.ToolTipText = "Move every message of this folder to Deleted"
        RestoreButton.Text = "Restore"
        RestoreButton.ToolTipText = "Move the messages back to the folder they were deleted from"
        EmptyDeletedButton.Text = "Empty Deleted"
        ResendButton.Text = "Resend"
        CancelRetryButton.Text = "Stop Retrying"
        CancelRetryButton.ToolTipText = "Stop resending the message while it waits for its ack"
        ReadingPaneButton.Alignment = ToolStripItemAlignment.Right
        ReadingPaneButton.CheckOnClick = True
        ReadingPaneButton.Text = "Reading Pane"
        '
        ' OuterSplit
        '
        OuterSplit.Dock = DockStyle.Fill
        OuterSplit.Name = "OuterSplit"
        OuterSplit.Panel1.Controls.Add(FolderTree)
        OuterSplit.Panel2.Controls.Add(InnerSplit)
        OuterSplit.Size = New Size(900, 540)
        OuterSplit.SplitterDistance = 160
        '
        ' FolderTree
        '
        FolderTree.Dock = DockStyle.Fill
        FolderTree.Font = New Font("Segoe UI", 10.0!)
        FolderTree.FullRowSelect = True
        FolderTree.HideSelection = False
        FolderTree.ItemHeight = 26
        FolderTree.Name = "FolderTree"
        FolderTree.ShowLines = False
        FolderTree.ShowPlusMinus = False
        FolderTree.ShowRootLines = False
        '
        ' InnerSplit
        '
        InnerSplit.Dock = DockStyle.Fill
        InnerSplit.Name = "InnerSplit"
        InnerSplit.Orientation = Orientation.Horizontal
        InnerSplit.Panel1.Controls.Add(MessageList)
        InnerSplit.Panel2.Controls.Add(ReadingPane)
        InnerSplit.Size = New Size(736, 540)
        InnerSplit.SplitterDistance = 261
        '
        ' MessageList
        '
        MessageList.Columns.AddRange(New ColumnHeader() {PeerColumn, BodyColumn, TimeColumn, StatusColumn})
        MessageList.Dock = DockStyle.Fill
        MessageList.Font = New Font("Segoe UI", 9.0!)
        MessageList.FullRowSelect = True
        MessageList.HideSelection = False
        MessageList.Name = "MessageList"
        MessageList.View = View.Details
        PeerColumn.Text = "From"
        PeerColumn.Width = 110
        BodyColumn.Text = "Message"
        BodyColumn.Width = 380
        TimeColumn.Text = "Time"
        TimeColumn.Width = 130
        StatusColumn.Text = "Status"
        StatusColumn.Width = 110
        '
        ' ReadingPane
        '
        ReadingPane.Dock = DockStyle.Fill
        ReadingPane.Name = "ReadingPane"
        ReadingPane.ShowSenderActions = True
        '
        ' MessagingForm
        '
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(900, 565)
        Controls.Add(OuterSplit)
        Controls.Add(ToolStrip1)
        KeyPreview = True
        MinimumSize = New Size(520, 320)
        Name = "MessagingForm"
        StartPosition = FormStartPosition.Manual
        Text = "Messages"
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        OuterSplit.Panel1.ResumeLayout(False)
        OuterSplit.Panel2.ResumeLayout(False)
        CType(OuterSplit, System.ComponentModel.ISupportInitialize).EndInit()
        OuterSplit.ResumeLayout(False)
        InnerSplit.Panel1.ResumeLayout(False)
        InnerSplit.Panel2.ResumeLayout(False)
        CType(InnerSplit, System.ComponentModel.ISupportInitialize).EndInit()
        InnerSplit.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents NewButton As ToolStripButton
    Friend WithEvents ReplyButton As ToolStripButton
    Friend WithEvents EditDraftButton As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents MarkReadButton As ToolStripButton
    Friend WithEvents MarkUnreadButton As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents DeleteButton As ToolStripButton
    Friend WithEvents DeleteAllButton As ToolStripButton
    Friend WithEvents RestoreButton As ToolStripButton
    Friend WithEvents EmptyDeletedButton As ToolStripButton
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ResendButton As ToolStripButton
    Friend WithEvents CancelRetryButton As ToolStripButton
    Friend WithEvents ReadingPaneButton As ToolStripButton
    Friend WithEvents OuterSplit As SplitContainer
    Friend WithEvents FolderTree As TreeView
    Friend WithEvents InnerSplit As SplitContainer
    Friend WithEvents MessageList As ListView
    Friend WithEvents PeerColumn As ColumnHeader
    Friend WithEvents BodyColumn As ColumnHeader
    Friend WithEvents TimeColumn As ColumnHeader
    Friend WithEvents StatusColumn As ColumnHeader
    Friend WithEvents ReadingPane As MessageThreadView
End Class
