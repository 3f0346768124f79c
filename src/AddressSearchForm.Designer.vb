Partial Class AddressSearchForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents picSpinner As System.Windows.Forms.PictureBox
    Friend WithEvents pnlResults As System.Windows.Forms.Panel
    Friend WithEvents lblResultsHeader As System.Windows.Forms.Label
    Friend WithEvents lstResults As System.Windows.Forms.ListBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnNavigate As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ttTip As System.Windows.Forms.ToolTip

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddressSearchForm))
        pnlSearch = New System.Windows.Forms.Panel()
        btnSearch = New System.Windows.Forms.Button()
        txtAddress = New System.Windows.Forms.TextBox()
        lblAddress = New System.Windows.Forms.Label()
        pnlResults = New System.Windows.Forms.Panel()
        lstResults = New System.Windows.Forms.ListBox()
        lblStatus = New System.Windows.Forms.Label()
        lblResultsHeader = New System.Windows.Forms.Label()
        pnlButtons = New System.Windows.Forms.Panel()
        btnCancel = New System.Windows.Forms.Button()
        btnOK = New System.Windows.Forms.Button()
        btnNavigate = New System.Windows.Forms.Button()
        ttTip = New System.Windows.Forms.ToolTip(components)
        picSpinner = New System.Windows.Forms.PictureBox()
        pnlSearch.SuspendLayout()
        pnlResults.SuspendLayout()
        pnlButtons.SuspendLayout()
        CType(picSpinner, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlSearch
        ' 
        pnlSearch.Controls.Add(picSpinner)
        pnlSearch.Controls.Add(btnSearch)
        pnlSearch.Controls.Add(txtAddress)
        pnlSearch.Controls.Add(lblAddress)
        pnlSearch.Dock = System.Windows.Forms.DockStyle.Top
        pnlSearch.Location = New System.Drawing.Point(0, 0)
        pnlSearch.Name = "pnlSearch"
        pnlSearch.Padding = New System.Windows.Forms.Padding(10, 8, 10, 4)
        pnlSearch.Size = New System.Drawing.Size(546, 52)
        pnlSearch.TabIndex = 1
        ' 
        ' btnSearch
        ' 
        btnSearch.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        btnSearch.BackColor = System.Drawing.Color.FromArgb(CByte(45), CByte(90), CByte(140))
        btnSearch.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CByte(30), CByte(60), CByte(110))
        btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnSearch.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnSearch.ForeColor = System.Drawing.Color.White
        btnSearch.Location = New System.Drawing.Point(466, 11)
        btnSearch.Name = "btnSearch"
        btnSearch.Size = New System.Drawing.Size(68, 26)
        btnSearch.TabIndex = 2
        btnSearch.Text = "Search"
        btnSearch.UseVisualStyleBackColor = False
        ' 
        ' txtAddress
        ' 
        txtAddress.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtAddress.Font = New System.Drawing.Font("Segoe UI", 9.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtAddress.Location = New System.Drawing.Point(68, 12)
        txtAddress.Name = "txtAddress"
        txtAddress.Size = New System.Drawing.Size(390, 33)
        txtAddress.TabIndex = 1
        ' 
        ' lblAddress
        ' 
        lblAddress.AutoSize = True
        lblAddress.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblAddress.Location = New System.Drawing.Point(10, 16)
        lblAddress.Name = "lblAddress"
        lblAddress.Size = New System.Drawing.Size(81, 25)
        lblAddress.TabIndex = 0
        lblAddress.Text = "Address:"
        ' 
        ' pnlResults
        ' 
        pnlResults.Controls.Add(lstResults)
        pnlResults.Controls.Add(lblStatus)
        pnlResults.Controls.Add(lblResultsHeader)
        pnlResults.Dock = System.Windows.Forms.DockStyle.Fill
        pnlResults.Location = New System.Drawing.Point(0, 52)
        pnlResults.Name = "pnlResults"
        pnlResults.Padding = New System.Windows.Forms.Padding(10, 4, 10, 4)
        pnlResults.Size = New System.Drawing.Size(546, 246)
        pnlResults.TabIndex = 2
        ' 
        ' lstResults
        ' 
        lstResults.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lstResults.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lstResults.HorizontalScrollbar = True
        lstResults.IntegralHeight = False
        lstResults.ItemHeight = 25
        lstResults.Location = New System.Drawing.Point(10, 22)
        lstResults.Name = "lstResults"
        lstResults.Size = New System.Drawing.Size(526, 202)
        lstResults.TabIndex = 1
        ' 
        ' lblStatus
        ' 
        lblStatus.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        lblStatus.Font = New System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblStatus.ForeColor = System.Drawing.SystemColors.GrayText
        lblStatus.Location = New System.Drawing.Point(10, 229)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New System.Drawing.Size(526, 16)
        lblStatus.TabIndex = 2
        lblStatus.Text = "Enter an address above and press Enter or click Search."
        ' 
        ' lblResultsHeader
        ' 
        lblResultsHeader.AutoSize = True
        lblResultsHeader.Font = New System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblResultsHeader.ForeColor = System.Drawing.SystemColors.GrayText
        lblResultsHeader.Location = New System.Drawing.Point(10, 4)
        lblResultsHeader.Name = "lblResultsHeader"
        lblResultsHeader.Size = New System.Drawing.Size(478, 23)
        lblResultsHeader.TabIndex = 0
        lblResultsHeader.Text = "Results  (double-click to go, or select and click Navigate / OK)"
        ' 
        ' pnlButtons
        ' 
        pnlButtons.BackColor = System.Drawing.Color.FromArgb(CByte(240), CByte(240), CByte(240))
        pnlButtons.Controls.Add(btnCancel)
        pnlButtons.Controls.Add(btnOK)
        pnlButtons.Controls.Add(btnNavigate)
        pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        pnlButtons.Location = New System.Drawing.Point(0, 298)
        pnlButtons.Name = "pnlButtons"
        pnlButtons.Padding = New System.Windows.Forms.Padding(0, 6, 10, 0)
        pnlButtons.Size = New System.Drawing.Size(546, 42)
        pnlButtons.TabIndex = 3
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btnCancel.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnCancel.Location = New System.Drawing.Point(458, 7)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New System.Drawing.Size(78, 26)
        btnCancel.TabIndex = 2
        btnCancel.Text = "&Close"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        btnOK.BackColor = System.Drawing.Color.FromArgb(CByte(45), CByte(90), CByte(140))
        btnOK.Enabled = False
        btnOK.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CByte(30), CByte(60), CByte(110))
        btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnOK.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnOK.ForeColor = System.Drawing.Color.White
        btnOK.Location = New System.Drawing.Point(340, 7)
        btnOK.Name = "btnOK"
        btnOK.Size = New System.Drawing.Size(110, 26)
        btnOK.TabIndex = 1
        btnOK.Text = "Go To &Address"
        btnOK.UseVisualStyleBackColor = False
        ' 
        ' btnNavigate
        ' 
        btnNavigate.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        btnNavigate.Enabled = False
        btnNavigate.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnNavigate.Location = New System.Drawing.Point(212, 7)
        btnNavigate.Name = "btnNavigate"
        btnNavigate.Size = New System.Drawing.Size(120, 26)
        btnNavigate.TabIndex = 0
        btnNavigate.Text = "Preview on Map"
        btnNavigate.UseVisualStyleBackColor = True
        ' 
        ' picSpinner
        ' 
        picSpinner.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        picSpinner.Location = New System.Drawing.Point(446, 16)
        picSpinner.Name = "picSpinner"
        picSpinner.Size = New System.Drawing.Size(16, 16)
        picSpinner.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        picSpinner.TabIndex = 3
        picSpinner.TabStop = False
        picSpinner.Visible = False
        ' 
        ' AddressSearchForm
        ' 
        AcceptButton = btnSearch
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(546, 340)
        ControlBox = False
        Controls.Add(pnlResults)
        Controls.Add(pnlButtons)
        Controls.Add(pnlSearch)
        Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MinimumSize = New System.Drawing.Size(460, 320)
        Name = "AddressSearchForm"
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Text = "Address Search"
        pnlSearch.ResumeLayout(False)
        pnlSearch.PerformLayout()
        pnlResults.ResumeLayout(False)
        pnlResults.PerformLayout()
        pnlButtons.ResumeLayout(False)
        CType(picSpinner, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

End Class
