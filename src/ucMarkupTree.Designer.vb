<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucMarkupTree
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucMarkupTree))
        Dim defaultTheme1 As ISH.ISH_Theming.Themes.DefaultTheme = New ISH.ISH_Theming.Themes.DefaultTheme()
        Dim iSH_AlternatingRowsDefaultCellStyleDG1 As ISH.ISH_AlternatingRowsDefaultCellStyleDG = New ISH.ISH_AlternatingRowsDefaultCellStyleDG()
        Dim iSH_ColumnHeadersDefaultCellStyleDG1 As ISH.ISH_ColumnHeadersDefaultCellStyleDG = New ISH.ISH_ColumnHeadersDefaultCellStyleDG()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim iSH_RowHeadersDefaultCellStyleDG1 As ISH.ISH_RowHeadersDefaultCellStyleDG = New ISH.ISH_RowHeadersDefaultCellStyleDG()
        Me.imgTree = New System.Windows.Forms.ImageList(Me.components)
        Me.splTree = New System.Windows.Forms.SplitContainer()
        Me.trvMarkup = New ISH.ISH_TreeView()
        Me.dgNodes = New ISH.ISH_DataGridView()
        Me.colArtIcon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colBemerkung = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuFilterOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterReleased = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterReviewed = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterClosed = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterInvalid = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterAborted = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterFixed = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterCloudExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tgvMarkup = New ISH.WinForms.TreeGridView()
        Me.colStatus = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colText = New ISH.WinForms.TreeGridColumn()
        Me.colRemark = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAttribut = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colChangedBy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colChangedAt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCreatedBy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCreatetAt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatusText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFullName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.bCloudSync = New System.Windows.Forms.Button()
        Me.splFilter = New ISH.SplitButton()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.chkFilterCurrentPlan = New System.Windows.Forms.CheckBox()
        CType(Me.splTree, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splTree.Panel1.SuspendLayout()
        Me.splTree.Panel2.SuspendLayout()
        Me.splTree.SuspendLayout()
        CType(Me.dgNodes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.tgvMarkup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'imgTree
        '
        Me.imgTree.ImageStream = CType(resources.GetObject("imgTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgTree.TransparentColor = System.Drawing.Color.Transparent
        Me.imgTree.Images.SetKeyName(0, "dwf")
        Me.imgTree.Images.SetKeyName(1, "dwg")
        Me.imgTree.Images.SetKeyName(2, "Edit")
        Me.imgTree.Images.SetKeyName(3, "Folder")
        Me.imgTree.Images.SetKeyName(4, "FolderOpen")
        Me.imgTree.Images.SetKeyName(5, "RevisionCloud")
        Me.imgTree.Images.SetKeyName(6, "Tools")
        Me.imgTree.Images.SetKeyName(7, "poly")
        Me.imgTree.Images.SetKeyName(8, "move")
        Me.imgTree.Images.SetKeyName(9, "text")
        Me.imgTree.Images.SetKeyName(10, "Abgeschlossen")
        Me.imgTree.Images.SetKeyName(11, "Eingearbeitet")
        Me.imgTree.Images.SetKeyName(12, "Freigegeben")
        Me.imgTree.Images.SetKeyName(13, "Offen")
        Me.imgTree.Images.SetKeyName(14, "rotate")
        Me.imgTree.Images.SetKeyName(15, "delete")
        Me.imgTree.Images.SetKeyName(16, "Cloudexport")
        '
        'splTree
        '
        Me.splTree.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splTree.Location = New System.Drawing.Point(0, 400)
        Me.splTree.Name = "splTree"
        Me.splTree.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splTree.Panel1
        '
        Me.splTree.Panel1.Controls.Add(Me.trvMarkup)
        '
        'splTree.Panel2
        '
        Me.splTree.Panel2.Controls.Add(Me.dgNodes)
        Me.splTree.Size = New System.Drawing.Size(352, 54)
        Me.splTree.SplitterDistance = 25
        Me.splTree.TabIndex = 1
        Me.splTree.Visible = False
        '
        'trvMarkup
        '
        Me.trvMarkup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trvMarkup.BackColor = System.Drawing.Color.White
        Me.trvMarkup.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.trvMarkup.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.trvMarkup.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        Me.trvMarkup.FullRowSelect = True
        Me.trvMarkup.HideSelection = False
        Me.trvMarkup.HotTracking = True
        Me.trvMarkup.ImageIndex = 0
        Me.trvMarkup.ImageList = Me.imgTree
        Me.trvMarkup.Location = New System.Drawing.Point(0, 39)
        Me.trvMarkup.Name = "trvMarkup"
        Me.trvMarkup.SelectedImageIndex = 0
        Me.trvMarkup.ShowLines = False
        Me.trvMarkup.ShowNodeToolTips = True
        Me.trvMarkup.Size = New System.Drawing.Size(73, 238)
        Me.trvMarkup.TabIndex = 0
        Me.trvMarkup.Theme = defaultTheme1
        '
        'dgNodes
        '
        Me.dgNodes.AllowUserToAddRows = False
        Me.dgNodes.AllowUserToDeleteRows = False
        Me.dgNodes.AllowUserToResizeRows = False
        iSH_AlternatingRowsDefaultCellStyleDG1.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(246, Byte), Integer))
        iSH_AlternatingRowsDefaultCellStyleDG1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        iSH_AlternatingRowsDefaultCellStyleDG1.SelectionForeColor = System.Drawing.Color.White
        iSH_AlternatingRowsDefaultCellStyleDG1.Theme = defaultTheme1
        Me.dgNodes.AlternatingRowsDefaultCellStyle = iSH_AlternatingRowsDefaultCellStyleDG1
        Me.dgNodes.BackgroundColor = System.Drawing.Color.White
        Me.dgNodes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgNodes.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgNodes.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        iSH_ColumnHeadersDefaultCellStyleDG1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        iSH_ColumnHeadersDefaultCellStyleDG1.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(242, Byte), Integer))
        iSH_ColumnHeadersDefaultCellStyleDG1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        iSH_ColumnHeadersDefaultCellStyleDG1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        iSH_ColumnHeadersDefaultCellStyleDG1.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        iSH_ColumnHeadersDefaultCellStyleDG1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(242, Byte), Integer))
        iSH_ColumnHeadersDefaultCellStyleDG1.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        iSH_ColumnHeadersDefaultCellStyleDG1.Theme = defaultTheme1
        iSH_ColumnHeadersDefaultCellStyleDG1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgNodes.ColumnHeadersDefaultCellStyle = iSH_ColumnHeadersDefaultCellStyleDG1
        Me.dgNodes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgNodes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colArtIcon, Me.colBemerkung, Me.colFill})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Arial", 9.0!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgNodes.DefaultCellStyle = DataGridViewCellStyle1
        Me.dgNodes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgNodes.EnableHeadersVisualStyles = False
        Me.dgNodes.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.dgNodes.GridColor = System.Drawing.Color.White
        Me.dgNodes.Location = New System.Drawing.Point(0, 0)
        Me.dgNodes.Name = "dgNodes"
        iSH_RowHeadersDefaultCellStyleDG1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        iSH_RowHeadersDefaultCellStyleDG1.BackColor = System.Drawing.Color.White
        iSH_RowHeadersDefaultCellStyleDG1.Font = New System.Drawing.Font("Arial", 9.0!)
        iSH_RowHeadersDefaultCellStyleDG1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        iSH_RowHeadersDefaultCellStyleDG1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        iSH_RowHeadersDefaultCellStyleDG1.SelectionForeColor = System.Drawing.Color.White
        iSH_RowHeadersDefaultCellStyleDG1.Theme = defaultTheme1
        iSH_RowHeadersDefaultCellStyleDG1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgNodes.RowHeadersDefaultCellStyle = iSH_RowHeadersDefaultCellStyleDG1
        Me.dgNodes.RowHeadersVisible = False
        Me.dgNodes.RowHeadersWidth = 23
        Me.dgNodes.RowTemplate.Height = 24
        Me.dgNodes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgNodes.Size = New System.Drawing.Size(352, 25)
        Me.dgNodes.TabIndex = 0
        Me.dgNodes.Theme = defaultTheme1
        '
        'colArtIcon
        '
        Me.colArtIcon.DataPropertyName = "ART_ICON"
        Me.colArtIcon.HeaderText = "Art"
        Me.colArtIcon.Name = "colArtIcon"
        Me.colArtIcon.ReadOnly = True
        Me.colArtIcon.Width = 25
        '
        'colBemerkung
        '
        Me.colBemerkung.DataPropertyName = "BEMERKUNG"
        Me.colBemerkung.HeaderText = "Text"
        Me.colBemerkung.Name = "colBemerkung"
        Me.colBemerkung.ReadOnly = True
        Me.colBemerkung.Width = 210
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.Name = "colFill"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFilterOpen, Me.mnuFilterReleased, Me.mnuFilterReviewed, Me.mnuFilterClosed, Me.mnuFilterInvalid, Me.mnuFilterAborted, Me.mnuFilterFixed, Me.mnuFilterCloudExport})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(154, 180)
        '
        'mnuFilterOpen
        '
        Me.mnuFilterOpen.Checked = True
        Me.mnuFilterOpen.CheckOnClick = True
        Me.mnuFilterOpen.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuFilterOpen.Name = "mnuFilterOpen"
        Me.mnuFilterOpen.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterOpen.Text = "Offen"
        '
        'mnuFilterReleased
        '
        Me.mnuFilterReleased.Checked = True
        Me.mnuFilterReleased.CheckOnClick = True
        Me.mnuFilterReleased.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuFilterReleased.Name = "mnuFilterReleased"
        Me.mnuFilterReleased.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterReleased.Text = "Freigegeben"
        '
        'mnuFilterReviewed
        '
        Me.mnuFilterReviewed.Checked = True
        Me.mnuFilterReviewed.CheckOnClick = True
        Me.mnuFilterReviewed.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuFilterReviewed.Name = "mnuFilterReviewed"
        Me.mnuFilterReviewed.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterReviewed.Text = "Eingearbeitet"
        '
        'mnuFilterClosed
        '
        Me.mnuFilterClosed.CheckOnClick = True
        Me.mnuFilterClosed.Name = "mnuFilterClosed"
        Me.mnuFilterClosed.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterClosed.Text = "Abgeschlossen"
        '
        'mnuFilterInvalid
        '
        Me.mnuFilterInvalid.CheckOnClick = True
        Me.mnuFilterInvalid.Name = "mnuFilterInvalid"
        Me.mnuFilterInvalid.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterInvalid.Text = "Ungültig"
        '
        'mnuFilterAborted
        '
        Me.mnuFilterAborted.CheckOnClick = True
        Me.mnuFilterAborted.Name = "mnuFilterAborted"
        Me.mnuFilterAborted.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterAborted.Text = "Abgebrochen"
        '
        'mnuFilterFixed
        '
        Me.mnuFilterFixed.CheckOnClick = True
        Me.mnuFilterFixed.Name = "mnuFilterFixed"
        Me.mnuFilterFixed.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterFixed.Text = "Fixiert"
        '
        'mnuFilterCloudExport
        '
        Me.mnuFilterCloudExport.Checked = True
        Me.mnuFilterCloudExport.CheckOnClick = True
        Me.mnuFilterCloudExport.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuFilterCloudExport.Name = "mnuFilterCloudExport"
        Me.mnuFilterCloudExport.Size = New System.Drawing.Size(153, 22)
        Me.mnuFilterCloudExport.Text = "Cloudexport"
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "BEMERKUNG"
        Me.DataGridViewTextBoxColumn1.HeaderText = "Text"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Width = 210
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.HeaderText = ""
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        '
        'tgvMarkup
        '
        Me.tgvMarkup.AllowUserToAddRows = False
        Me.tgvMarkup.AllowUserToDeleteRows = False
        Me.tgvMarkup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tgvMarkup.ColumnHeadersHeight = 21
        Me.tgvMarkup.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colStatus, Me.colText, Me.colRemark, Me.colAttribut, Me.colBy, Me.colTo, Me.colChangedBy, Me.colChangedAt, Me.colCreatedBy, Me.colCreatetAt, Me.colStatusText, Me.colFullName})
        Me.tgvMarkup.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.tgvMarkup.glypthWidth = 15
        Me.tgvMarkup.ImageList = Me.imgTree
        Me.tgvMarkup.Location = New System.Drawing.Point(3, 39)
        Me.tgvMarkup.Name = "tgvMarkup"
        Me.tgvMarkup.Size = New System.Drawing.Size(349, 412)
        Me.tgvMarkup.TabIndex = 3
        '
        'colStatus
        '
        Me.colStatus.HeaderText = ""
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        Me.colStatus.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colStatus.Width = 20
        '
        'colText
        '
        Me.colText.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.colText.DefaultNodeImage = Nothing
        Me.colText.HeaderText = ""
        Me.colText.Name = "colText"
        Me.colText.ReadOnly = True
        Me.colText.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colText.Width = 5
        '
        'colRemark
        '
        Me.colRemark.HeaderText = "Bemerkung"
        Me.colRemark.Name = "colRemark"
        Me.colRemark.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colAttribut
        '
        Me.colAttribut.HeaderText = "Attribut"
        Me.colAttribut.Name = "colAttribut"
        Me.colAttribut.ReadOnly = True
        Me.colAttribut.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colBy
        '
        Me.colBy.HeaderText = "Von"
        Me.colBy.Name = "colBy"
        Me.colBy.ReadOnly = True
        Me.colBy.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colTo
        '
        Me.colTo.HeaderText = "Auf"
        Me.colTo.Name = "colTo"
        Me.colTo.ReadOnly = True
        Me.colTo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colChangedBy
        '
        Me.colChangedBy.HeaderText = "Geändert von"
        Me.colChangedBy.Name = "colChangedBy"
        Me.colChangedBy.ReadOnly = True
        Me.colChangedBy.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colChangedAt
        '
        Me.colChangedAt.HeaderText = "Geändert am"
        Me.colChangedAt.Name = "colChangedAt"
        Me.colChangedAt.ReadOnly = True
        Me.colChangedAt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colCreatedBy
        '
        Me.colCreatedBy.HeaderText = "Erstellt von"
        Me.colCreatedBy.Name = "colCreatedBy"
        Me.colCreatedBy.ReadOnly = True
        Me.colCreatedBy.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colCreatetAt
        '
        Me.colCreatetAt.HeaderText = "Erstellt am"
        Me.colCreatetAt.Name = "colCreatetAt"
        Me.colCreatetAt.ReadOnly = True
        Me.colCreatetAt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colStatusText
        '
        Me.colStatusText.HeaderText = "Status"
        Me.colStatusText.Name = "colStatusText"
        Me.colStatusText.ReadOnly = True
        Me.colStatusText.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colFullName
        '
        Me.colFullName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFullName.HeaderText = "Dateipfad"
        Me.colFullName.Name = "colFullName"
        Me.colFullName.ReadOnly = True
        Me.colFullName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'bCloudSync
        '
        Me.bCloudSync.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCloudSync.Image = My.Resources.Resources.CloudSync1
        Me.bCloudSync.Location = New System.Drawing.Point(273, 3)
        Me.bCloudSync.Name = "bCloudSync"
        Me.bCloudSync.Size = New System.Drawing.Size(30, 30)
        Me.bCloudSync.TabIndex = 4
        Me.bCloudSync.UseVisualStyleBackColor = True
        Me.bCloudSync.Visible = False
        '
        'splFilter
        '
        Me.splFilter.AutoSize = True
        Me.splFilter.ContextMenuStrip = Me.ContextMenuStrip1
        Me.splFilter.Image = CType(resources.GetObject("splFilter.Image"), System.Drawing.Image)
        Me.splFilter.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.splFilter.Location = New System.Drawing.Point(3, 3)
        Me.splFilter.Name = "splFilter"
        Me.splFilter.Size = New System.Drawing.Size(102, 30)
        Me.splFilter.SplitMenu = Nothing
        Me.splFilter.SplitMenuStrip = Me.ContextMenuStrip1
        Me.splFilter.TabIndex = 2
        Me.splFilter.Text = "Filter"
        Me.splFilter.UseVisualStyleBackColor = True
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRefresh.Image = CType(resources.GetObject("cmdRefresh.Image"), System.Drawing.Image)
        Me.cmdRefresh.Location = New System.Drawing.Point(309, 3)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(30, 30)
        Me.cmdRefresh.TabIndex = 1
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'chkFilterCurrentPlan
        '
        Me.chkFilterCurrentPlan.AutoSize = True
        Me.chkFilterCurrentPlan.Checked = True
        Me.chkFilterCurrentPlan.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFilterCurrentPlan.Location = New System.Drawing.Point(111, 16)
        Me.chkFilterCurrentPlan.Name = "chkFilterCurrentPlan"
        Me.chkFilterCurrentPlan.Size = New System.Drawing.Size(139, 17)
        Me.chkFilterCurrentPlan.TabIndex = 5
        Me.chkFilterCurrentPlan.Text = "auf aktuellen Plan filtern"
        Me.chkFilterCurrentPlan.UseVisualStyleBackColor = True
        Me.chkFilterCurrentPlan.Visible = False
        '
        'ucMarkupTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkFilterCurrentPlan)
        Me.Controls.Add(Me.bCloudSync)
        Me.Controls.Add(Me.tgvMarkup)
        Me.Controls.Add(Me.splTree)
        Me.Controls.Add(Me.splFilter)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Name = "ucMarkupTree"
        Me.Size = New System.Drawing.Size(352, 454)
        Me.splTree.Panel1.ResumeLayout(False)
        Me.splTree.Panel2.ResumeLayout(False)
        CType(Me.splTree, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splTree.ResumeLayout(False)
        CType(Me.dgNodes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.tgvMarkup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents imgTree As System.Windows.Forms.ImageList

    Friend WithEvents splTree As SplitContainer
    Friend WithEvents dgNodes As ISH.ISH_DataGridView
    Friend WithEvents colArtIcon As DataGridViewImageColumn
    Friend WithEvents colBemerkung As DataGridViewTextBoxColumn
    Friend WithEvents colFill As DataGridViewTextBoxColumn
    Friend WithEvents splFilter As ISH.SplitButton
    Friend WithEvents cmdRefresh As Button
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents mnuFilterOpen As ToolStripMenuItem
    Friend WithEvents mnuFilterReleased As ToolStripMenuItem
    Friend WithEvents mnuFilterReviewed As ToolStripMenuItem
    Friend WithEvents mnuFilterInvalid As ToolStripMenuItem
    Friend WithEvents mnuFilterAborted As ToolStripMenuItem
    Friend WithEvents mnuFilterClosed As ToolStripMenuItem
    Friend WithEvents tgvMarkup As ISH.WinForms.TreeGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents colStatus As DataGridViewImageColumn
    Friend WithEvents colText As ISH.WinForms.TreeGridColumn
    Friend WithEvents colRemark As DataGridViewTextBoxColumn
    Friend WithEvents colAttribut As DataGridViewTextBoxColumn
    Friend WithEvents colBy As DataGridViewTextBoxColumn
    Friend WithEvents colTo As DataGridViewTextBoxColumn
    Friend WithEvents colChangedBy As DataGridViewTextBoxColumn
    Friend WithEvents colChangedAt As DataGridViewTextBoxColumn
    Friend WithEvents colCreatedBy As DataGridViewTextBoxColumn
    Friend WithEvents colCreatetAt As DataGridViewTextBoxColumn
    Friend WithEvents colStatusText As DataGridViewTextBoxColumn
    Friend WithEvents colFullName As DataGridViewTextBoxColumn
    Friend WithEvents mnuFilterFixed As ToolStripMenuItem
    Friend WithEvents bCloudSync As Button
    Friend WithEvents mnuFilterCloudExport As ToolStripMenuItem
    Friend WithEvents chkFilterCurrentPlan As CheckBox
    Friend WithEvents trvMarkup As ISH.ISH_TreeView
End Class
