Partial Class Form1
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtLogin = New System.Windows.Forms.Button()
        Me.TBLogin = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TBPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CBDatabase = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TBServer = New System.Windows.Forms.TextBox()
        Me.BtDbUpdate = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabelIdentity = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ActionLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ActionProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel5 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.DataGridViewSearch = New System.Windows.Forms.DataGridView()
        Me.id = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DG1_lock_state = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.item_number = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.generation = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.classification = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.authoring_tool = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.state = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DG1_File = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuLock = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuUnlock = New System.Windows.Forms.ToolStripMenuItem()
        Me.LockParentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnlockParentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuCompletudeReleased = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuCompletudeAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridViewCheckin = New System.Windows.Forms.DataGridView()
        Me.DG2_action = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DG2_part_number = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DG2_save_state = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DG2_revision = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DG2_fullname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SearchItemNumber = New System.Windows.Forms.TextBox()
        Me.BtSearch = New System.Windows.Forms.Button()
        Me.BtUpdateList = New System.Windows.Forms.Button()
        Me.BtCheckActions = New System.Windows.Forms.Button()
        Me.SearchType = New System.Windows.Forms.ComboBox()
        Me.BtCheckin = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LabelWorkingDirectory = New System.Windows.Forms.Label()
        Me.BtChangeWDir = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.LabelRevision = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.LabelMainDocumentNumber = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.BtUpdateContacts = New System.Windows.Forms.Button()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.DataGridViewSearch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.DataGridViewCheckin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtLogin
        '
        Me.BtLogin.Enabled = False
        Me.BtLogin.Location = New System.Drawing.Point(839, 17)
        Me.BtLogin.Name = "BtLogin"
        Me.BtLogin.Size = New System.Drawing.Size(89, 23)
        Me.BtLogin.TabIndex = 10
        Me.BtLogin.Text = "Connect"
        Me.BtLogin.UseVisualStyleBackColor = True
        '
        'TBLogin
        '
        Me.TBLogin.Location = New System.Drawing.Point(568, 19)
        Me.TBLogin.Name = "TBLogin"
        Me.TBLogin.Size = New System.Drawing.Size(100, 20)
        Me.TBLogin.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(529, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Login"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(674, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Password"
        '
        'TBPassword
        '
        Me.TBPassword.Location = New System.Drawing.Point(733, 19)
        Me.TBPassword.Name = "TBPassword"
        Me.TBPassword.Size = New System.Drawing.Size(100, 20)
        Me.TBPassword.TabIndex = 4
        Me.TBPassword.UseSystemPasswordChar = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(343, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Database"
        '
        'CBDatabase
        '
        Me.CBDatabase.FormattingEnabled = True
        Me.CBDatabase.Location = New System.Drawing.Point(402, 19)
        Me.CBDatabase.Name = "CBDatabase"
        Me.CBDatabase.Size = New System.Drawing.Size(121, 21)
        Me.CBDatabase.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Server"
        '
        'TBServer
        '
        Me.TBServer.Location = New System.Drawing.Point(50, 19)
        Me.TBServer.Name = "TBServer"
        Me.TBServer.Size = New System.Drawing.Size(207, 20)
        Me.TBServer.TabIndex = 13
        '
        'BtDbUpdate
        '
        Me.BtDbUpdate.Location = New System.Drawing.Point(263, 17)
        Me.BtDbUpdate.Name = "BtDbUpdate"
        Me.BtDbUpdate.Size = New System.Drawing.Size(74, 23)
        Me.BtDbUpdate.TabIndex = 16
        Me.BtDbUpdate.Text = "Update DB"
        Me.BtDbUpdate.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabelIdentity, Me.ActionLabel, Me.ActionProgressBar, Me.ToolStripStatusLabel5})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 725)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(959, 26)
        Me.StatusStrip1.TabIndex = 17
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(124, 21)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'ToolStripStatusLabelIdentity
        '
        Me.ToolStripStatusLabelIdentity.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.ToolStripStatusLabelIdentity.Name = "ToolStripStatusLabelIdentity"
        Me.ToolStripStatusLabelIdentity.Size = New System.Drawing.Size(118, 21)
        Me.ToolStripStatusLabelIdentity.Text = "!!! missing IOM.dll !!!"
        '
        'ActionLabel
        '
        Me.ActionLabel.Name = "ActionLabel"
        Me.ActionLabel.Size = New System.Drawing.Size(59, 21)
        Me.ActionLabel.Text = "No action"
        '
        'ActionProgressBar
        '
        Me.ActionProgressBar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ActionProgressBar.Name = "ActionProgressBar"
        Me.ActionProgressBar.Size = New System.Drawing.Size(100, 20)
        '
        'ToolStripStatusLabel5
        '
        Me.ToolStripStatusLabel5.Name = "ToolStripStatusLabel5"
        Me.ToolStripStatusLabel5.Size = New System.Drawing.Size(81, 21)
        Me.ToolStripStatusLabel5.Text = "© 2025 PRIREVIK"
        '
        'DataGridViewSearch
        '
        Me.DataGridViewSearch.AllowUserToAddRows = False
        Me.DataGridViewSearch.AllowUserToDeleteRows = False
        Me.DataGridViewSearch.AllowUserToResizeRows = False
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewSearch.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewSearch.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewSearch.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.id, Me.DG1_lock_state, Me.item_number, Me.generation, Me.classification, Me.authoring_tool, Me.state, Me.DG1_File})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewSearch.DefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewSearch.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DataGridViewSearch.Location = New System.Drawing.Point(6, 45)
        Me.DataGridViewSearch.MultiSelect = False
        Me.DataGridViewSearch.Name = "DataGridViewSearch"
        Me.DataGridViewSearch.RowHeadersVisible = False
        Me.DataGridViewSearch.RowHeadersWidth = 51
        Me.DataGridViewSearch.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewSearch.Size = New System.Drawing.Size(922, 165)
        Me.DataGridViewSearch.TabIndex = 18
        '
        'id
        '
        Me.id.HeaderText = "Id"
        Me.id.MinimumWidth = 6
        Me.id.Name = "id"
        Me.id.ReadOnly = True
        Me.id.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.id.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.id.Width = 125
        '
        'DG1_lock_state
        '
        Me.DG1_lock_state.HeaderText = "Lock State"
        Me.DG1_lock_state.MinimumWidth = 6
        Me.DG1_lock_state.Name = "DG1_lock_state"
        Me.DG1_lock_state.ReadOnly = True
        Me.DG1_lock_state.Width = 90
        '
        'item_number
        '
        Me.item_number.HeaderText = "Document Number"
        Me.item_number.MinimumWidth = 6
        Me.item_number.Name = "item_number"
        Me.item_number.ReadOnly = True
        Me.item_number.Width = 150
        '
        'generation
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.generation.DefaultCellStyle = DataGridViewCellStyle4
        Me.generation.HeaderText = "Revision"
        Me.generation.MinimumWidth = 6
        Me.generation.Name = "generation"
        Me.generation.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.generation.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.generation.Width = 60
        '
        'classification
        '
        Me.classification.HeaderText = "Type"
        Me.classification.MinimumWidth = 6
        Me.classification.Name = "classification"
        Me.classification.ReadOnly = True
        Me.classification.Width = 130
        '
        'authoring_tool
        '
        Me.authoring_tool.HeaderText = "Authoring tool"
        Me.authoring_tool.MinimumWidth = 6
        Me.authoring_tool.Name = "authoring_tool"
        Me.authoring_tool.ReadOnly = True
        Me.authoring_tool.Width = 125
        '
        'state
        '
        Me.state.HeaderText = "State"
        Me.state.MinimumWidth = 6
        Me.state.Name = "state"
        Me.state.ReadOnly = True
        Me.state.Width = 70
        '
        'DG1_File
        '
        Me.DG1_File.HeaderText = "File"
        Me.DG1_File.MinimumWidth = 6
        Me.DG1_File.Name = "DG1_File"
        Me.DG1_File.ReadOnly = True
        Me.DG1_File.Width = 200
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuView, Me.ToolStripMenuEdit, Me.ToolStripMenuLock, Me.ToolStripMenuUnlock, Me.LockParentsToolStripMenuItem, Me.UnlockParentsToolStripMenuItem, Me.ToolStripMenuCompletudeReleased, Me.ToolStripMenuCompletudeAll})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.ShowImageMargin = False
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(346, 180)
        '
        'ToolStripMenuView
        '
        Me.ToolStripMenuView.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripMenuView.Name = "ToolStripMenuView"
        Me.ToolStripMenuView.Size = New System.Drawing.Size(345, 22)
        Me.ToolStripMenuView.Text = "View (do not lock hierarchy)"
        '
        'ToolStripMenuEdit
        '
        Me.ToolStripMenuEdit.Name = "ToolStripMenuEdit"
        Me.ToolStripMenuEdit.Size = New System.Drawing.Size(345, 22)
        Me.ToolStripMenuEdit.Text = "Edit (lock hierarchy)"
        '
        'ToolStripMenuLock
        '
        Me.ToolStripMenuLock.Name = "ToolStripMenuLock"
        Me.ToolStripMenuLock.Size = New System.Drawing.Size(345, 22)
        Me.ToolStripMenuLock.Text = "Lock hierarchy"
        '
        'ToolStripMenuUnlock
        '
        Me.ToolStripMenuUnlock.Name = "ToolStripMenuUnlock"
        Me.ToolStripMenuUnlock.Size = New System.Drawing.Size(345, 22)
        Me.ToolStripMenuUnlock.Text = "Unlock hierarchy"
        '
        'LockParentsToolStripMenuItem
        '
        Me.LockParentsToolStripMenuItem.Name = "LockParentsToolStripMenuItem"
        Me.LockParentsToolStripMenuItem.Size = New System.Drawing.Size(345, 22)
        Me.LockParentsToolStripMenuItem.Text = "Lock parents"
        '
        'UnlockParentsToolStripMenuItem
        '
        Me.UnlockParentsToolStripMenuItem.Name = "UnlockParentsToolStripMenuItem"
        Me.UnlockParentsToolStripMenuItem.Size = New System.Drawing.Size(345, 22)
        Me.UnlockParentsToolStripMenuItem.Text = "Unlock Parents"
        '
        'ToolStripMenuCompletudeReleased
        '
        Me.ToolStripMenuCompletudeReleased.Name = "ToolStripMenuCompletudeReleased"
        Me.ToolStripMenuCompletudeReleased.Size = New System.Drawing.Size(345, 22)
        Me.ToolStripMenuCompletudeReleased.Text = "Generate CAD Completeness Report (Released revisions)"
        '
        'ToolStripMenuCompletudeAll
        '
        Me.ToolStripMenuCompletudeAll.Name = "ToolStripMenuCompletudeAll"
        Me.ToolStripMenuCompletudeAll.Size = New System.Drawing.Size(345, 22)
        Me.ToolStripMenuCompletudeAll.Text = "Generate CAD Completeness Report (All revisions)"
        '
        'DataGridViewCheckin
        '
        Me.DataGridViewCheckin.AllowUserToAddRows = False
        Me.DataGridViewCheckin.AllowUserToDeleteRows = False
        Me.DataGridViewCheckin.AllowUserToResizeRows = False
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewCheckin.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewCheckin.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewCheckin.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DG2_action, Me.DG2_part_number, Me.DG2_save_state, Me.DG2_revision, Me.DG2_fullname})
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewCheckin.DefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridViewCheckin.Location = New System.Drawing.Point(6, 73)
        Me.DataGridViewCheckin.MultiSelect = False
        Me.DataGridViewCheckin.Name = "DataGridViewCheckin"
        Me.DataGridViewCheckin.RowHeadersVisible = False
        Me.DataGridViewCheckin.RowHeadersWidth = 51
        Me.DataGridViewCheckin.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewCheckin.Size = New System.Drawing.Size(922, 329)
        Me.DataGridViewCheckin.TabIndex = 19
        '
        'DG2_action
        '
        Me.DG2_action.HeaderText = "Action"
        Me.DG2_action.MinimumWidth = 100
        Me.DG2_action.Name = "DG2_action"
        Me.DG2_action.ReadOnly = True
        Me.DG2_action.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DG2_action.Width = 125
        '
        'DG2_part_number
        '
        Me.DG2_part_number.HeaderText = "Document Number"
        Me.DG2_part_number.MinimumWidth = 200
        Me.DG2_part_number.Name = "DG2_part_number"
        Me.DG2_part_number.ReadOnly = True
        Me.DG2_part_number.Width = 200
        '
        'DG2_save_state
        '
        Me.DG2_save_state.HeaderText = "State"
        Me.DG2_save_state.MinimumWidth = 57
        Me.DG2_save_state.Name = "DG2_save_state"
        Me.DG2_save_state.ReadOnly = True
        Me.DG2_save_state.Width = 57
        '
        'DG2_revision
        '
        Me.DG2_revision.HeaderText = "Revision"
        Me.DG2_revision.MinimumWidth = 60
        Me.DG2_revision.Name = "DG2_revision"
        Me.DG2_revision.ReadOnly = True
        Me.DG2_revision.Width = 60
        '
        'DG2_fullname
        '
        Me.DG2_fullname.HeaderText = "Full Name"
        Me.DG2_fullname.MinimumWidth = 400
        Me.DG2_fullname.Name = "DG2_fullname"
        Me.DG2_fullname.ReadOnly = True
        Me.DG2_fullname.Width = 400
        '
        'SearchItemNumber
        '
        Me.SearchItemNumber.Location = New System.Drawing.Point(197, 20)
        Me.SearchItemNumber.Name = "SearchItemNumber"
        Me.SearchItemNumber.Size = New System.Drawing.Size(150, 20)
        Me.SearchItemNumber.TabIndex = 22
        Me.SearchItemNumber.Text = "*"
        '
        'BtSearch
        '
        Me.BtSearch.Enabled = False
        Me.BtSearch.Location = New System.Drawing.Point(853, 16)
        Me.BtSearch.Name = "BtSearch"
        Me.BtSearch.Size = New System.Drawing.Size(75, 23)
        Me.BtSearch.TabIndex = 23
        Me.BtSearch.Text = "Search"
        Me.BtSearch.UseVisualStyleBackColor = True
        '
        'BtUpdateList
        '
        Me.BtUpdateList.Location = New System.Drawing.Point(853, 44)
        Me.BtUpdateList.Name = "BtUpdateList"
        Me.BtUpdateList.Size = New System.Drawing.Size(75, 23)
        Me.BtUpdateList.TabIndex = 24
        Me.BtUpdateList.Text = "Refresh List"
        Me.BtUpdateList.UseVisualStyleBackColor = True
        '
        'BtCheckActions
        '
        Me.BtCheckActions.Enabled = False
        Me.BtCheckActions.Location = New System.Drawing.Point(734, 15)
        Me.BtCheckActions.Name = "BtCheckActions"
        Me.BtCheckActions.Size = New System.Drawing.Size(116, 23)
        Me.BtCheckActions.TabIndex = 25
        Me.BtCheckActions.Text = "Checkin possible ?"
        Me.BtCheckActions.UseVisualStyleBackColor = True
        '
        'SearchType
        '
        Me.SearchType.FormattingEnabled = True
        Me.SearchType.Items.AddRange(New Object() {"All types", "Mechanical/Part", "Mechanical/Assembly"})
        Me.SearchType.Location = New System.Drawing.Point(402, 19)
        Me.SearchType.Name = "SearchType"
        Me.SearchType.Size = New System.Drawing.Size(131, 21)
        Me.SearchType.TabIndex = 26
        '
        'BtCheckin
        '
        Me.BtCheckin.Enabled = False
        Me.BtCheckin.Location = New System.Drawing.Point(856, 15)
        Me.BtCheckin.Name = "BtCheckin"
        Me.BtCheckin.Size = New System.Drawing.Size(72, 23)
        Me.BtCheckin.TabIndex = 32
        Me.BtCheckin.Text = "Do checkin"
        Me.BtCheckin.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LabelWorkingDirectory)
        Me.GroupBox1.Controls.Add(Me.BtChangeWDir)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.TBServer)
        Me.GroupBox1.Controls.Add(Me.BtDbUpdate)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.CBDatabase)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.TBLogin)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.TBPassword)
        Me.GroupBox1.Controls.Add(Me.BtLogin)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(934, 76)
        Me.GroupBox1.TabIndex = 33
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Connection"
        '
        'LabelWorkingDirectory
        '
        Me.LabelWorkingDirectory.AutoSize = True
        Me.LabelWorkingDirectory.Location = New System.Drawing.Point(105, 51)
        Me.LabelWorkingDirectory.Name = "LabelWorkingDirectory"
        Me.LabelWorkingDirectory.Size = New System.Drawing.Size(31, 13)
        Me.LabelWorkingDirectory.TabIndex = 19
        Me.LabelWorkingDirectory.Text = "none"
        '
        'BtChangeWDir
        '
        Me.BtChangeWDir.Enabled = False
        Me.BtChangeWDir.Location = New System.Drawing.Point(784, 46)
        Me.BtChangeWDir.Name = "BtChangeWDir"
        Me.BtChangeWDir.Size = New System.Drawing.Size(144, 23)
        Me.BtChangeWDir.TabIndex = 18
        Me.BtChangeWDir.Text = "Change Working Directory"
        Me.BtChangeWDir.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 51)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(93, 13)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Working directory:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.SearchItemNumber)
        Me.GroupBox2.Controls.Add(Me.SearchType)
        Me.GroupBox2.Controls.Add(Me.BtSearch)
        Me.GroupBox2.Controls.Add(Me.DataGridViewSearch)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 94)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(934, 216)
        Me.GroupBox2.TabIndex = 34
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Search in database"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.LabelRevision)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.LabelMainDocumentNumber)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.BtUpdateContacts)
        Me.GroupBox3.Controls.Add(Me.DataGridViewCheckin)
        Me.GroupBox3.Controls.Add(Me.BtUpdateList)
        Me.GroupBox3.Controls.Add(Me.BtCheckActions)
        Me.GroupBox3.Controls.Add(Me.BtCheckin)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 316)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(934, 408)
        Me.GroupBox3.TabIndex = 35
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Opened CAD FIles"
        '
        'LabelRevision
        '
        Me.LabelRevision.AutoSize = True
        Me.LabelRevision.Location = New System.Drawing.Point(141, 44)
        Me.LabelRevision.Name = "LabelRevision"
        Me.LabelRevision.Size = New System.Drawing.Size(39, 13)
        Me.LabelRevision.TabIndex = 37
        Me.LabelRevision.Text = "Label8"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(85, 44)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(51, 13)
        Me.Label7.TabIndex = 36
        Me.Label7.Text = "Revision:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabelMainDocumentNumber
        '
        Me.LabelMainDocumentNumber.AutoSize = True
        Me.LabelMainDocumentNumber.Location = New System.Drawing.Point(141, 20)
        Me.LabelMainDocumentNumber.Name = "LabelMainDocumentNumber"
        Me.LabelMainDocumentNumber.Size = New System.Drawing.Size(39, 13)
        Me.LabelMainDocumentNumber.TabIndex = 35
        Me.LabelMainDocumentNumber.Text = "Label7"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 20)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(125, 13)
        Me.Label6.TabIndex = 34
        Me.Label6.Text = "Main Document Number:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'BtUpdateContacts
        '
        Me.BtUpdateContacts.Location = New System.Drawing.Point(750, 44)
        Me.BtUpdateContacts.Name = "BtUpdateContacts"
        Me.BtUpdateContacts.Size = New System.Drawing.Size(97, 23)
        Me.BtUpdateContacts.TabIndex = 33
        Me.BtUpdateContacts.Text = "Update Contacts"
        Me.BtUpdateContacts.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(959, 751)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "CATIA Innovator Connector v3.1 (CATIA V5-6R2022)"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.DataGridViewSearch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.DataGridViewCheckin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtLogin As Windows.Forms.Button
End Class
