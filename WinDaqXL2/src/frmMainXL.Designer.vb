Partial Class frmMainXL
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMainXL))
        Me.tabOptions = New System.Windows.Forms.TabPage()
        Me.groupImport = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbBeforeAfterCursor = New System.Windows.Forms.ComboBox()
        Me.picShowMeTMCursor = New System.Windows.Forms.PictureBox()
        Me.picShowMeAfterCursor = New System.Windows.Forms.PictureBox()
        Me.HelpExport = New System.Windows.Forms.PictureBox()
        Me.lblShowMeEMCursor = New System.Windows.Forms.LinkLabel()
        Me.lblShowMeAfterCursor = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtRowsToFill = New System.Windows.Forms.TextBox()
        Me.rdEntireFile = New System.Windows.Forms.RadioButton()
        Me.rdCursor = New System.Windows.Forms.RadioButton()
        Me.rdTMCursor = New System.Windows.Forms.RadioButton()
        Me.tabExport = New System.Windows.Forms.TabControl()
        Me.tabTimeStamp = New System.Windows.Forms.TabPage()
        Me.groupTimeStamp = New System.Windows.Forms.GroupBox()
        Me.lblTimeFormat = New System.Windows.Forms.Label()
        Me.lblDateFormat = New System.Windows.Forms.Label()
        Me.cmbTimeOnly = New System.Windows.Forms.ComboBox()
        Me.cmbDateTimeFormat = New System.Windows.Forms.ComboBox()
        Me.HelpTimeStamp = New System.Windows.Forms.PictureBox()
        Me.grpTimeZone = New System.Windows.Forms.GroupBox()
        Me.optLocalTime = New System.Windows.Forms.RadioButton()
        Me.optUTC = New System.Windows.Forms.RadioButton()
        Me.chkTimeOnly = New System.Windows.Forms.CheckBox()
        Me.chkDateTime = New System.Windows.Forms.CheckBox()
        Me.chkRelativeTimeStamp = New System.Windows.Forms.CheckBox()
        Me.tabEventMarkers = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.HelpEM = New System.Windows.Forms.PictureBox()
        Me.optEMNone = New System.Windows.Forms.RadioButton()
        Me.optEMChannel = New System.Windows.Forms.RadioButton()
        Me.optEMAll = New System.Windows.Forms.RadioButton()
        Me.cmbEventMarkers = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmdSelectColor = New System.Windows.Forms.Button()
        Me.chkHighlightEM = New System.Windows.Forms.CheckBox()
        Me.chkEventMarker = New System.Windows.Forms.CheckBox()
        Me.tabWorksheet = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.chkExistingSheet = New System.Windows.Forms.CheckBox()
        Me.txtExistingSheet = New System.Windows.Forms.TextBox()
        Me.HelpWorksheet = New System.Windows.Forms.PictureBox()
        Me.chkWorksheetName = New System.Windows.Forms.CheckBox()
        Me.txtWorksheetName = New System.Windows.Forms.TextBox()
        Me.txtStartCell = New System.Windows.Forms.TextBox()
        Me.lblStartCell = New System.Windows.Forms.Label()
        Me.tabComments = New System.Windows.Forms.TabPage()
        Me.grpHeader = New System.Windows.Forms.GroupBox()
        Me.chkFileName = New System.Windows.Forms.CheckBox()
        Me.chkSampleRate = New System.Windows.Forms.CheckBox()
        Me.chkEU = New System.Windows.Forms.CheckBox()
        Me.chkAnnotation = New System.Windows.Forms.CheckBox()
        Me.grpComments = New System.Windows.Forms.GroupBox()
        Me.HelpComments = New System.Windows.Forms.PictureBox()
        Me.txtComment2 = New System.Windows.Forms.TextBox()
        Me.txtComment1 = New System.Windows.Forms.TextBox()
        Me.chkComment2 = New System.Windows.Forms.CheckBox()
        Me.chkComment1 = New System.Windows.Forms.CheckBox()
        Me.tabBack = New System.Windows.Forms.TabPage()
        Me.grpBackButton = New System.Windows.Forms.GroupBox()
        Me.panOverwriteWarning = New System.Windows.Forms.Panel()
        Me.lblOverwriteWarning = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.optNewWSinCurrentExcel = New System.Windows.Forms.RadioButton()
        Me.optBackOverwriteWS = New System.Windows.Forms.RadioButton()
        Me.optBackNewWS = New System.Windows.Forms.RadioButton()
        Me.picBack2 = New System.Windows.Forms.PictureBox()
        Me.lblBack2 = New System.Windows.Forms.Label()
        Me.tabAbout = New System.Windows.Forms.TabPage()
        Me.lblQuestions = New System.Windows.Forms.Label()
        Me.lnkTicket = New System.Windows.Forms.LinkLabel()
        Me.lblRevision = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblURL = New System.Windows.Forms.LinkLabel()
        Me.lblAbout = New System.Windows.Forms.Label()
        Me.openExistingWorksheet = New System.Windows.Forms.OpenFileDialog()
        Me.WWB1 = New AxWWBLib.AxWWB()
        Me.cmdStart = New System.Windows.Forms.Button()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.WWB_BackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.ColorDialogEM = New System.Windows.Forms.ColorDialog()
        Me.xlProgressBar = New System.Windows.Forms.ProgressBar()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.ProcessWWB = New System.Diagnostics.Process()
        Me.tabOptions.SuspendLayout()
        Me.groupImport.SuspendLayout()
        CType(Me.picShowMeTMCursor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picShowMeAfterCursor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HelpExport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabExport.SuspendLayout()
        Me.tabTimeStamp.SuspendLayout()
        Me.groupTimeStamp.SuspendLayout()
        CType(Me.HelpTimeStamp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpTimeZone.SuspendLayout()
        Me.tabEventMarkers.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.HelpEM, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.tabWorksheet.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.HelpWorksheet, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabComments.SuspendLayout()
        Me.grpHeader.SuspendLayout()
        Me.grpComments.SuspendLayout()
        CType(Me.HelpComments, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabBack.SuspendLayout()
        Me.grpBackButton.SuspendLayout()
        Me.panOverwriteWarning.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBack2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabAbout.SuspendLayout()
        CType(Me.WWB1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tabOptions
        '
        Me.tabOptions.Controls.Add(Me.groupImport)
        Me.tabOptions.Location = New System.Drawing.Point(4, 22)
        Me.tabOptions.Name = "tabOptions"
        Me.tabOptions.Padding = New System.Windows.Forms.Padding(3)
        Me.tabOptions.Size = New System.Drawing.Size(380, 108)
        Me.tabOptions.TabIndex = 1
        Me.tabOptions.Text = "Export"
        Me.tabOptions.UseVisualStyleBackColor = True
        '
        'groupImport
        '
        Me.groupImport.Controls.Add(Me.Label3)
        Me.groupImport.Controls.Add(Me.cmbBeforeAfterCursor)
        Me.groupImport.Controls.Add(Me.picShowMeTMCursor)
        Me.groupImport.Controls.Add(Me.picShowMeAfterCursor)
        Me.groupImport.Controls.Add(Me.HelpExport)
        Me.groupImport.Controls.Add(Me.lblShowMeEMCursor)
        Me.groupImport.Controls.Add(Me.lblShowMeAfterCursor)
        Me.groupImport.Controls.Add(Me.Label1)
        Me.groupImport.Controls.Add(Me.txtRowsToFill)
        Me.groupImport.Controls.Add(Me.rdEntireFile)
        Me.groupImport.Controls.Add(Me.rdCursor)
        Me.groupImport.Controls.Add(Me.rdTMCursor)
        Me.groupImport.Location = New System.Drawing.Point(7, 3)
        Me.groupImport.Name = "groupImport"
        Me.groupImport.Size = New System.Drawing.Size(365, 99)
        Me.groupImport.TabIndex = 3
        Me.groupImport.TabStop = False
        Me.groupImport.Text = "Export Options"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(165, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(37, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Cursor"
        '
        'cmbBeforeAfterCursor
        '
        Me.cmbBeforeAfterCursor.FormattingEnabled = True
        Me.cmbBeforeAfterCursor.Items.AddRange(New Object() {"After", "Before"})
        Me.cmbBeforeAfterCursor.Location = New System.Drawing.Point(302, 44)
        Me.cmbBeforeAfterCursor.Name = "cmbBeforeAfterCursor"
        Me.cmbBeforeAfterCursor.Size = New System.Drawing.Size(57, 21)
        Me.cmbBeforeAfterCursor.TabIndex = 11
        Me.cmbBeforeAfterCursor.Text = "After"
        Me.cmbBeforeAfterCursor.Visible = False
        '
        'picShowMeTMCursor
        '
        Me.picShowMeTMCursor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picShowMeTMCursor.Image = My.Resources.Resources.video1
        Me.picShowMeTMCursor.Location = New System.Drawing.Point(240, 45)
        Me.picShowMeTMCursor.Name = "picShowMeTMCursor"
        Me.picShowMeTMCursor.Size = New System.Drawing.Size(22, 20)
        Me.picShowMeTMCursor.TabIndex = 10
        Me.picShowMeTMCursor.TabStop = False
        '
        'picShowMeAfterCursor
        '
        Me.picShowMeAfterCursor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picShowMeAfterCursor.Image = My.Resources.Resources.video1
        Me.picShowMeAfterCursor.Location = New System.Drawing.Point(253, 15)
        Me.picShowMeAfterCursor.Name = "picShowMeAfterCursor"
        Me.picShowMeAfterCursor.Size = New System.Drawing.Size(25, 20)
        Me.picShowMeAfterCursor.TabIndex = 9
        Me.picShowMeAfterCursor.TabStop = False
        '
        'HelpExport
        '
        Me.HelpExport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpExport.Image = My.Resources.Resources.help2
        Me.HelpExport.Location = New System.Drawing.Point(337, 8)
        Me.HelpExport.Name = "HelpExport"
        Me.HelpExport.Size = New System.Drawing.Size(26, 28)
        Me.HelpExport.TabIndex = 8
        Me.HelpExport.TabStop = False
        '
        'lblShowMeEMCursor
        '
        Me.lblShowMeEMCursor.AutoSize = True
        Me.lblShowMeEMCursor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShowMeEMCursor.Location = New System.Drawing.Point(190, 50)
        Me.lblShowMeEMCursor.Name = "lblShowMeEMCursor"
        Me.lblShowMeEMCursor.Size = New System.Drawing.Size(52, 13)
        Me.lblShowMeEMCursor.TabIndex = 7
        Me.lblShowMeEMCursor.TabStop = True
        Me.lblShowMeEMCursor.Text = "Show Me"
        '
        'lblShowMeAfterCursor
        '
        Me.lblShowMeAfterCursor.AutoSize = True
        Me.lblShowMeAfterCursor.Location = New System.Drawing.Point(202, 22)
        Me.lblShowMeAfterCursor.Name = "lblShowMeAfterCursor"
        Me.lblShowMeAfterCursor.Size = New System.Drawing.Size(52, 13)
        Me.lblShowMeAfterCursor.TabIndex = 6
        Me.lblShowMeAfterCursor.TabStop = True
        Me.lblShowMeAfterCursor.Text = "Show Me"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(82, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(87, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Data Points After"
        '
        'txtRowsToFill
        '
        Me.txtRowsToFill.Location = New System.Drawing.Point(30, 19)
        Me.txtRowsToFill.Name = "txtRowsToFill"
        Me.txtRowsToFill.Size = New System.Drawing.Size(51, 20)
        Me.txtRowsToFill.TabIndex = 3
        Me.txtRowsToFill.Text = "100"
        Me.txtRowsToFill.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rdEntireFile
        '
        Me.rdEntireFile.AutoSize = True
        Me.rdEntireFile.Location = New System.Drawing.Point(10, 75)
        Me.rdEntireFile.Name = "rdEntireFile"
        Me.rdEntireFile.Size = New System.Drawing.Size(71, 17)
        Me.rdEntireFile.TabIndex = 3
        Me.rdEntireFile.Text = "Entire File"
        Me.rdEntireFile.UseVisualStyleBackColor = True
        '
        'rdCursor
        '
        Me.rdCursor.AutoSize = True
        Me.rdCursor.Checked = True
        Me.rdCursor.Location = New System.Drawing.Point(10, 22)
        Me.rdCursor.Name = "rdCursor"
        Me.rdCursor.Size = New System.Drawing.Size(14, 13)
        Me.rdCursor.TabIndex = 2
        Me.rdCursor.TabStop = True
        Me.rdCursor.UseVisualStyleBackColor = True
        '
        'rdTMCursor
        '
        Me.rdTMCursor.AutoSize = True
        Me.rdTMCursor.Location = New System.Drawing.Point(10, 48)
        Me.rdTMCursor.Name = "rdTMCursor"
        Me.rdTMCursor.Size = New System.Drawing.Size(183, 17)
        Me.rdTMCursor.TabIndex = 1
        Me.rdTMCursor.Text = "Between Time Marker and Cursor"
        Me.rdTMCursor.UseVisualStyleBackColor = True
        '
        'tabExport
        '
        Me.tabExport.Controls.Add(Me.tabOptions)
        Me.tabExport.Controls.Add(Me.tabTimeStamp)
        Me.tabExport.Controls.Add(Me.tabEventMarkers)
        Me.tabExport.Controls.Add(Me.tabWorksheet)
        Me.tabExport.Controls.Add(Me.tabComments)
        Me.tabExport.Controls.Add(Me.tabBack)
        Me.tabExport.Controls.Add(Me.tabAbout)
        Me.tabExport.Location = New System.Drawing.Point(1, 1)
        Me.tabExport.Name = "tabExport"
        Me.tabExport.SelectedIndex = 0
        Me.tabExport.Size = New System.Drawing.Size(388, 134)
        Me.tabExport.TabIndex = 0
        '
        'tabTimeStamp
        '
        Me.tabTimeStamp.Controls.Add(Me.groupTimeStamp)
        Me.tabTimeStamp.Location = New System.Drawing.Point(4, 22)
        Me.tabTimeStamp.Name = "tabTimeStamp"
        Me.tabTimeStamp.Padding = New System.Windows.Forms.Padding(3)
        Me.tabTimeStamp.Size = New System.Drawing.Size(380, 108)
        Me.tabTimeStamp.TabIndex = 3
        Me.tabTimeStamp.Text = "Time Stamp"
        Me.tabTimeStamp.UseVisualStyleBackColor = True
        '
        'groupTimeStamp
        '
        Me.groupTimeStamp.Controls.Add(Me.lblTimeFormat)
        Me.groupTimeStamp.Controls.Add(Me.lblDateFormat)
        Me.groupTimeStamp.Controls.Add(Me.cmbTimeOnly)
        Me.groupTimeStamp.Controls.Add(Me.cmbDateTimeFormat)
        Me.groupTimeStamp.Controls.Add(Me.HelpTimeStamp)
        Me.groupTimeStamp.Controls.Add(Me.grpTimeZone)
        Me.groupTimeStamp.Controls.Add(Me.chkTimeOnly)
        Me.groupTimeStamp.Controls.Add(Me.chkDateTime)
        Me.groupTimeStamp.Controls.Add(Me.chkRelativeTimeStamp)
        Me.groupTimeStamp.Location = New System.Drawing.Point(7, 3)
        Me.groupTimeStamp.Name = "groupTimeStamp"
        Me.groupTimeStamp.Size = New System.Drawing.Size(365, 99)
        Me.groupTimeStamp.TabIndex = 2
        Me.groupTimeStamp.TabStop = False
        Me.groupTimeStamp.Text = "Time Stamp"
        '
        'lblTimeFormat
        '
        Me.lblTimeFormat.AutoSize = True
        Me.lblTimeFormat.Location = New System.Drawing.Point(101, 69)
        Me.lblTimeFormat.Name = "lblTimeFormat"
        Me.lblTimeFormat.Size = New System.Drawing.Size(0, 13)
        Me.lblTimeFormat.TabIndex = 13
        '
        'lblDateFormat
        '
        Me.lblDateFormat.AutoSize = True
        Me.lblDateFormat.Location = New System.Drawing.Point(101, 45)
        Me.lblDateFormat.Name = "lblDateFormat"
        Me.lblDateFormat.Size = New System.Drawing.Size(0, 13)
        Me.lblDateFormat.TabIndex = 12
        '
        'cmbTimeOnly
        '
        Me.cmbTimeOnly.FormattingEnabled = True
        Me.cmbTimeOnly.Items.AddRange(New Object() {"t", "T", "g"})
        Me.cmbTimeOnly.Location = New System.Drawing.Point(63, 67)
        Me.cmbTimeOnly.Name = "cmbTimeOnly"
        Me.cmbTimeOnly.Size = New System.Drawing.Size(35, 21)
        Me.cmbTimeOnly.TabIndex = 11
        Me.cmbTimeOnly.Text = "t"
        '
        'cmbDateTimeFormat
        '
        Me.cmbDateTimeFormat.FormattingEnabled = True
        Me.cmbDateTimeFormat.Items.AddRange(New Object() {"d", "g"})
        Me.cmbDateTimeFormat.Location = New System.Drawing.Point(63, 43)
        Me.cmbDateTimeFormat.Name = "cmbDateTimeFormat"
        Me.cmbDateTimeFormat.Size = New System.Drawing.Size(35, 21)
        Me.cmbDateTimeFormat.TabIndex = 10
        Me.cmbDateTimeFormat.Text = "d"
        '
        'HelpTimeStamp
        '
        Me.HelpTimeStamp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpTimeStamp.Image = My.Resources.Resources.help2
        Me.HelpTimeStamp.Location = New System.Drawing.Point(337, 8)
        Me.HelpTimeStamp.Name = "HelpTimeStamp"
        Me.HelpTimeStamp.Size = New System.Drawing.Size(26, 28)
        Me.HelpTimeStamp.TabIndex = 9
        Me.HelpTimeStamp.TabStop = False
        '
        'grpTimeZone
        '
        Me.grpTimeZone.Controls.Add(Me.optLocalTime)
        Me.grpTimeZone.Controls.Add(Me.optUTC)
        Me.grpTimeZone.Location = New System.Drawing.Point(221, 31)
        Me.grpTimeZone.Name = "grpTimeZone"
        Me.grpTimeZone.Size = New System.Drawing.Size(140, 60)
        Me.grpTimeZone.TabIndex = 5
        Me.grpTimeZone.TabStop = False
        Me.grpTimeZone.Text = "Time Zone"
        Me.grpTimeZone.Visible = False
        '
        'optLocalTime
        '
        Me.optLocalTime.AutoSize = True
        Me.optLocalTime.Location = New System.Drawing.Point(8, 37)
        Me.optLocalTime.Name = "optLocalTime"
        Me.optLocalTime.Size = New System.Drawing.Size(125, 17)
        Me.optLocalTime.TabIndex = 1
        Me.optLocalTime.TabStop = True
        Me.optLocalTime.Text = "Local Computer Time"
        Me.optLocalTime.UseVisualStyleBackColor = True
        '
        'optUTC
        '
        Me.optUTC.AutoSize = True
        Me.optUTC.Checked = True
        Me.optUTC.Location = New System.Drawing.Point(8, 19)
        Me.optUTC.Name = "optUTC"
        Me.optUTC.Size = New System.Drawing.Size(47, 17)
        Me.optUTC.TabIndex = 0
        Me.optUTC.TabStop = True
        Me.optUTC.Text = "UTC"
        Me.optUTC.UseVisualStyleBackColor = True
        '
        'chkTimeOnly
        '
        Me.chkTimeOnly.AutoSize = True
        Me.chkTimeOnly.Checked = True
        Me.chkTimeOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTimeOnly.Location = New System.Drawing.Point(13, 69)
        Me.chkTimeOnly.Name = "chkTimeOnly"
        Me.chkTimeOnly.Size = New System.Drawing.Size(49, 17)
        Me.chkTimeOnly.TabIndex = 3
        Me.chkTimeOnly.Text = "Time"
        Me.chkTimeOnly.UseVisualStyleBackColor = True
        '
        'chkDateTime
        '
        Me.chkDateTime.AutoSize = True
        Me.chkDateTime.Checked = True
        Me.chkDateTime.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDateTime.Location = New System.Drawing.Point(12, 45)
        Me.chkDateTime.Name = "chkDateTime"
        Me.chkDateTime.Size = New System.Drawing.Size(49, 17)
        Me.chkDateTime.TabIndex = 1
        Me.chkDateTime.Text = "Date"
        Me.chkDateTime.UseVisualStyleBackColor = True
        '
        'chkRelativeTimeStamp
        '
        Me.chkRelativeTimeStamp.AutoSize = True
        Me.chkRelativeTimeStamp.Checked = True
        Me.chkRelativeTimeStamp.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRelativeTimeStamp.Location = New System.Drawing.Point(12, 22)
        Me.chkRelativeTimeStamp.Name = "chkRelativeTimeStamp"
        Me.chkRelativeTimeStamp.Size = New System.Drawing.Size(124, 17)
        Me.chkRelativeTimeStamp.TabIndex = 0
        Me.chkRelativeTimeStamp.Text = "Relative Time Stamp"
        Me.chkRelativeTimeStamp.UseVisualStyleBackColor = True
        '
        'tabEventMarkers
        '
        Me.tabEventMarkers.Controls.Add(Me.GroupBox2)
        Me.tabEventMarkers.Controls.Add(Me.GroupBox3)
        Me.tabEventMarkers.Location = New System.Drawing.Point(4, 22)
        Me.tabEventMarkers.Name = "tabEventMarkers"
        Me.tabEventMarkers.Padding = New System.Windows.Forms.Padding(3)
        Me.tabEventMarkers.Size = New System.Drawing.Size(380, 108)
        Me.tabEventMarkers.TabIndex = 4
        Me.tabEventMarkers.Text = "Events"
        Me.tabEventMarkers.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.HelpEM)
        Me.GroupBox2.Controls.Add(Me.optEMNone)
        Me.GroupBox2.Controls.Add(Me.optEMChannel)
        Me.GroupBox2.Controls.Add(Me.optEMAll)
        Me.GroupBox2.Controls.Add(Me.cmbEventMarkers)
        Me.GroupBox2.Location = New System.Drawing.Point(168, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(204, 99)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Event Markers"
        '
        'HelpEM
        '
        Me.HelpEM.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpEM.Image = My.Resources.Resources.help2
        Me.HelpEM.Location = New System.Drawing.Point(176, 8)
        Me.HelpEM.Name = "HelpEM"
        Me.HelpEM.Size = New System.Drawing.Size(26, 28)
        Me.HelpEM.TabIndex = 10
        Me.HelpEM.TabStop = False
        '
        'optEMNone
        '
        Me.optEMNone.AutoSize = True
        Me.optEMNone.Location = New System.Drawing.Point(6, 42)
        Me.optEMNone.Name = "optEMNone"
        Me.optEMNone.Size = New System.Drawing.Size(51, 17)
        Me.optEMNone.TabIndex = 5
        Me.optEMNone.Text = "None"
        Me.optEMNone.UseVisualStyleBackColor = True
        '
        'optEMChannel
        '
        Me.optEMChannel.AutoSize = True
        Me.optEMChannel.Checked = True
        Me.optEMChannel.Location = New System.Drawing.Point(6, 19)
        Me.optEMChannel.Name = "optEMChannel"
        Me.optEMChannel.Size = New System.Drawing.Size(67, 17)
        Me.optEMChannel.TabIndex = 4
        Me.optEMChannel.TabStop = True
        Me.optEMChannel.Text = "Channel:"
        Me.optEMChannel.UseVisualStyleBackColor = True
        '
        'optEMAll
        '
        Me.optEMAll.AutoSize = True
        Me.optEMAll.Location = New System.Drawing.Point(6, 68)
        Me.optEMAll.Name = "optEMAll"
        Me.optEMAll.Size = New System.Drawing.Size(36, 17)
        Me.optEMAll.TabIndex = 3
        Me.optEMAll.Text = "All"
        Me.optEMAll.UseVisualStyleBackColor = True
        '
        'cmbEventMarkers
        '
        Me.cmbEventMarkers.FormattingEnabled = True
        Me.cmbEventMarkers.Location = New System.Drawing.Point(74, 18)
        Me.cmbEventMarkers.Name = "cmbEventMarkers"
        Me.cmbEventMarkers.Size = New System.Drawing.Size(50, 21)
        Me.cmbEventMarkers.TabIndex = 1
        Me.cmbEventMarkers.Text = "1"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmdSelectColor)
        Me.GroupBox3.Controls.Add(Me.chkHighlightEM)
        Me.GroupBox3.Controls.Add(Me.chkEventMarker)
        Me.GroupBox3.Location = New System.Drawing.Point(5, 3)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(155, 99)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Comments"
        '
        'cmdSelectColor
        '
        Me.cmdSelectColor.BackColor = System.Drawing.Color.Yellow
        Me.cmdSelectColor.Location = New System.Drawing.Point(28, 61)
        Me.cmdSelectColor.Name = "cmdSelectColor"
        Me.cmdSelectColor.Size = New System.Drawing.Size(48, 23)
        Me.cmdSelectColor.TabIndex = 2
        Me.cmdSelectColor.UseVisualStyleBackColor = False
        Me.cmdSelectColor.Visible = False
        '
        'chkHighlightEM
        '
        Me.chkHighlightEM.AutoSize = True
        Me.chkHighlightEM.Location = New System.Drawing.Point(7, 41)
        Me.chkHighlightEM.Name = "chkHighlightEM"
        Me.chkHighlightEM.Size = New System.Drawing.Size(139, 17)
        Me.chkHighlightEM.TabIndex = 1
        Me.chkHighlightEM.Text = "Highlight Event Markers"
        Me.chkHighlightEM.UseVisualStyleBackColor = True
        '
        'chkEventMarker
        '
        Me.chkEventMarker.AutoSize = True
        Me.chkEventMarker.Location = New System.Drawing.Point(7, 18)
        Me.chkEventMarker.Name = "chkEventMarker"
        Me.chkEventMarker.Size = New System.Drawing.Size(142, 17)
        Me.chkEventMarker.TabIndex = 0
        Me.chkEventMarker.Text = "Event Marker Comments"
        Me.chkEventMarker.UseVisualStyleBackColor = True
        '
        'tabWorksheet
        '
        Me.tabWorksheet.Controls.Add(Me.GroupBox1)
        Me.tabWorksheet.Location = New System.Drawing.Point(4, 22)
        Me.tabWorksheet.Name = "tabWorksheet"
        Me.tabWorksheet.Padding = New System.Windows.Forms.Padding(3)
        Me.tabWorksheet.Size = New System.Drawing.Size(380, 108)
        Me.tabWorksheet.TabIndex = 5
        Me.tabWorksheet.Text = "Worksheet"
        Me.tabWorksheet.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdBrowse)
        Me.GroupBox1.Controls.Add(Me.chkExistingSheet)
        Me.GroupBox1.Controls.Add(Me.txtExistingSheet)
        Me.GroupBox1.Controls.Add(Me.HelpWorksheet)
        Me.GroupBox1.Controls.Add(Me.chkWorksheetName)
        Me.GroupBox1.Controls.Add(Me.txtWorksheetName)
        Me.GroupBox1.Controls.Add(Me.txtStartCell)
        Me.GroupBox1.Controls.Add(Me.lblStartCell)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(365, 99)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Excel Worksheet"
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(304, 71)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(58, 22)
        Me.cmdBrowse.TabIndex = 13
        Me.cmdBrowse.Text = "Browse"
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'chkExistingSheet
        '
        Me.chkExistingSheet.AutoSize = True
        Me.chkExistingSheet.Location = New System.Drawing.Point(9, 55)
        Me.chkExistingSheet.Name = "chkExistingSheet"
        Me.chkExistingSheet.Size = New System.Drawing.Size(171, 17)
        Me.chkExistingSheet.TabIndex = 12
        Me.chkExistingSheet.Text = "Export into Existing Workbook:"
        Me.chkExistingSheet.UseVisualStyleBackColor = True
        '
        'txtExistingSheet
        '
        Me.txtExistingSheet.Location = New System.Drawing.Point(9, 72)
        Me.txtExistingSheet.Name = "txtExistingSheet"
        Me.txtExistingSheet.Size = New System.Drawing.Size(292, 20)
        Me.txtExistingSheet.TabIndex = 11
        '
        'HelpWorksheet
        '
        Me.HelpWorksheet.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpWorksheet.Image = My.Resources.Resources.help2
        Me.HelpWorksheet.Location = New System.Drawing.Point(337, 8)
        Me.HelpWorksheet.Name = "HelpWorksheet"
        Me.HelpWorksheet.Size = New System.Drawing.Size(26, 28)
        Me.HelpWorksheet.TabIndex = 10
        Me.HelpWorksheet.TabStop = False
        '
        'chkWorksheetName
        '
        Me.chkWorksheetName.AutoSize = True
        Me.chkWorksheetName.Location = New System.Drawing.Point(9, 15)
        Me.chkWorksheetName.Name = "chkWorksheetName"
        Me.chkWorksheetName.Size = New System.Drawing.Size(112, 17)
        Me.chkWorksheetName.TabIndex = 6
        Me.chkWorksheetName.Text = "Worksheet Name:"
        Me.chkWorksheetName.UseVisualStyleBackColor = True
        '
        'txtWorksheetName
        '
        Me.txtWorksheetName.Location = New System.Drawing.Point(9, 32)
        Me.txtWorksheetName.Name = "txtWorksheetName"
        Me.txtWorksheetName.Size = New System.Drawing.Size(229, 20)
        Me.txtWorksheetName.TabIndex = 5
        '
        'txtStartCell
        '
        Me.txtStartCell.Location = New System.Drawing.Point(252, 32)
        Me.txtStartCell.Name = "txtStartCell"
        Me.txtStartCell.Size = New System.Drawing.Size(49, 20)
        Me.txtStartCell.TabIndex = 3
        Me.txtStartCell.Text = "A1"
        Me.txtStartCell.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblStartCell
        '
        Me.lblStartCell.AutoSize = True
        Me.lblStartCell.Location = New System.Drawing.Point(249, 15)
        Me.lblStartCell.Name = "lblStartCell"
        Me.lblStartCell.Size = New System.Drawing.Size(52, 13)
        Me.lblStartCell.TabIndex = 2
        Me.lblStartCell.Text = "Start Cell:"
        '
        'tabComments
        '
        Me.tabComments.Controls.Add(Me.grpHeader)
        Me.tabComments.Controls.Add(Me.grpComments)
        Me.tabComments.Location = New System.Drawing.Point(4, 22)
        Me.tabComments.Name = "tabComments"
        Me.tabComments.Padding = New System.Windows.Forms.Padding(3)
        Me.tabComments.Size = New System.Drawing.Size(380, 108)
        Me.tabComments.TabIndex = 2
        Me.tabComments.Text = "Comments"
        Me.tabComments.UseVisualStyleBackColor = True
        '
        'grpHeader
        '
        Me.grpHeader.Controls.Add(Me.chkFileName)
        Me.grpHeader.Controls.Add(Me.chkSampleRate)
        Me.grpHeader.Controls.Add(Me.chkEU)
        Me.grpHeader.Controls.Add(Me.chkAnnotation)
        Me.grpHeader.Location = New System.Drawing.Point(7, 3)
        Me.grpHeader.Name = "grpHeader"
        Me.grpHeader.Size = New System.Drawing.Size(122, 102)
        Me.grpHeader.TabIndex = 1
        Me.grpHeader.TabStop = False
        Me.grpHeader.Text = "File Header Data"
        '
        'chkFileName
        '
        Me.chkFileName.AutoSize = True
        Me.chkFileName.Location = New System.Drawing.Point(6, 20)
        Me.chkFileName.Name = "chkFileName"
        Me.chkFileName.Size = New System.Drawing.Size(70, 17)
        Me.chkFileName.TabIndex = 7
        Me.chkFileName.Text = "FileName"
        Me.chkFileName.UseVisualStyleBackColor = True
        '
        'chkSampleRate
        '
        Me.chkSampleRate.AutoSize = True
        Me.chkSampleRate.Location = New System.Drawing.Point(6, 78)
        Me.chkSampleRate.Name = "chkSampleRate"
        Me.chkSampleRate.Size = New System.Drawing.Size(87, 17)
        Me.chkSampleRate.TabIndex = 6
        Me.chkSampleRate.Text = "Sample Rate"
        Me.chkSampleRate.UseVisualStyleBackColor = True
        '
        'chkEU
        '
        Me.chkEU.AutoSize = True
        Me.chkEU.Checked = True
        Me.chkEU.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEU.Location = New System.Drawing.Point(6, 58)
        Me.chkEU.Name = "chkEU"
        Me.chkEU.Size = New System.Drawing.Size(109, 17)
        Me.chkEU.TabIndex = 5
        Me.chkEU.Text = "Engineering Units"
        Me.chkEU.UseVisualStyleBackColor = True
        '
        'chkAnnotation
        '
        Me.chkAnnotation.AutoSize = True
        Me.chkAnnotation.Location = New System.Drawing.Point(6, 39)
        Me.chkAnnotation.Name = "chkAnnotation"
        Me.chkAnnotation.Size = New System.Drawing.Size(102, 17)
        Me.chkAnnotation.TabIndex = 4
        Me.chkAnnotation.Text = "User Annotation"
        Me.chkAnnotation.UseVisualStyleBackColor = True
        '
        'grpComments
        '
        Me.grpComments.Controls.Add(Me.HelpComments)
        Me.grpComments.Controls.Add(Me.txtComment2)
        Me.grpComments.Controls.Add(Me.txtComment1)
        Me.grpComments.Controls.Add(Me.chkComment2)
        Me.grpComments.Controls.Add(Me.chkComment1)
        Me.grpComments.Location = New System.Drawing.Point(135, 3)
        Me.grpComments.Name = "grpComments"
        Me.grpComments.Size = New System.Drawing.Size(237, 102)
        Me.grpComments.TabIndex = 0
        Me.grpComments.TabStop = False
        Me.grpComments.Text = "Spreadsheet Comments"
        '
        'HelpComments
        '
        Me.HelpComments.Cursor = System.Windows.Forms.Cursors.Hand
        Me.HelpComments.Image = My.Resources.Resources.help2
        Me.HelpComments.Location = New System.Drawing.Point(209, 8)
        Me.HelpComments.Name = "HelpComments"
        Me.HelpComments.Size = New System.Drawing.Size(26, 28)
        Me.HelpComments.TabIndex = 10
        Me.HelpComments.TabStop = False
        '
        'txtComment2
        '
        Me.txtComment2.Location = New System.Drawing.Point(6, 75)
        Me.txtComment2.Name = "txtComment2"
        Me.txtComment2.Size = New System.Drawing.Size(228, 20)
        Me.txtComment2.TabIndex = 3
        '
        'txtComment1
        '
        Me.txtComment1.Location = New System.Drawing.Point(6, 37)
        Me.txtComment1.Name = "txtComment1"
        Me.txtComment1.Size = New System.Drawing.Size(228, 20)
        Me.txtComment1.TabIndex = 2
        '
        'chkComment2
        '
        Me.chkComment2.AutoSize = True
        Me.chkComment2.Location = New System.Drawing.Point(6, 60)
        Me.chkComment2.Name = "chkComment2"
        Me.chkComment2.Size = New System.Drawing.Size(82, 17)
        Me.chkComment2.TabIndex = 1
        Me.chkComment2.Text = "Comment 2:"
        Me.chkComment2.UseVisualStyleBackColor = True
        '
        'chkComment1
        '
        Me.chkComment1.AutoSize = True
        Me.chkComment1.Location = New System.Drawing.Point(6, 21)
        Me.chkComment1.Name = "chkComment1"
        Me.chkComment1.Size = New System.Drawing.Size(82, 17)
        Me.chkComment1.TabIndex = 0
        Me.chkComment1.Text = "Comment 1:"
        Me.chkComment1.UseVisualStyleBackColor = True
        '
        'tabBack
        '
        Me.tabBack.Controls.Add(Me.grpBackButton)
        Me.tabBack.Location = New System.Drawing.Point(4, 22)
        Me.tabBack.Name = "tabBack"
        Me.tabBack.Size = New System.Drawing.Size(380, 108)
        Me.tabBack.TabIndex = 7
        Me.tabBack.Text = "Back"
        Me.tabBack.UseVisualStyleBackColor = True
        '
        'grpBackButton
        '
        Me.grpBackButton.Controls.Add(Me.panOverwriteWarning)
        Me.grpBackButton.Controls.Add(Me.PictureBox1)
        Me.grpBackButton.Controls.Add(Me.optNewWSinCurrentExcel)
        Me.grpBackButton.Controls.Add(Me.optBackOverwriteWS)
        Me.grpBackButton.Controls.Add(Me.optBackNewWS)
        Me.grpBackButton.Controls.Add(Me.picBack2)
        Me.grpBackButton.Controls.Add(Me.lblBack2)
        Me.grpBackButton.Location = New System.Drawing.Point(7, 4)
        Me.grpBackButton.Name = "grpBackButton"
        Me.grpBackButton.Size = New System.Drawing.Size(365, 99)
        Me.grpBackButton.TabIndex = 0
        Me.grpBackButton.TabStop = False
        Me.grpBackButton.Text = "Back Button Options"
        '
        'panOverwriteWarning
        '
        Me.panOverwriteWarning.Controls.Add(Me.lblOverwriteWarning)
        Me.panOverwriteWarning.Controls.Add(Me.PictureBox2)
        Me.panOverwriteWarning.Location = New System.Drawing.Point(173, 58)
        Me.panOverwriteWarning.Name = "panOverwriteWarning"
        Me.panOverwriteWarning.Size = New System.Drawing.Size(186, 35)
        Me.panOverwriteWarning.TabIndex = 11
        Me.panOverwriteWarning.Visible = False
        '
        'lblOverwriteWarning
        '
        Me.lblOverwriteWarning.Location = New System.Drawing.Point(30, 4)
        Me.lblOverwriteWarning.Name = "lblOverwriteWarning"
        Me.lblOverwriteWarning.Size = New System.Drawing.Size(126, 33)
        Me.lblOverwriteWarning.TabIndex = 0
        Me.lblOverwriteWarning.Text = "All cells and cell formulas will be overwritten"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.warning1
        Me.PictureBox2.Location = New System.Drawing.Point(3, 5)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(32, 25)
        Me.PictureBox2.TabIndex = 1
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox1.Image = My.Resources.Resources.help2
        Me.PictureBox1.Location = New System.Drawing.Point(337, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(26, 28)
        Me.PictureBox1.TabIndex = 9
        Me.PictureBox1.TabStop = False
        '
        'optNewWSinCurrentExcel
        '
        Me.optNewWSinCurrentExcel.AutoSize = True
        Me.optNewWSinCurrentExcel.Checked = True
        Me.optNewWSinCurrentExcel.Location = New System.Drawing.Point(9, 19)
        Me.optNewWSinCurrentExcel.Name = "optNewWSinCurrentExcel"
        Me.optNewWSinCurrentExcel.Size = New System.Drawing.Size(203, 17)
        Me.optNewWSinCurrentExcel.TabIndex = 2
        Me.optNewWSinCurrentExcel.TabStop = True
        Me.optNewWSinCurrentExcel.Text = "New Worksheet in Current Workbook"
        Me.optNewWSinCurrentExcel.UseVisualStyleBackColor = True
        '
        'optBackOverwriteWS
        '
        Me.optBackOverwriteWS.AutoSize = True
        Me.optBackOverwriteWS.Location = New System.Drawing.Point(9, 67)
        Me.optBackOverwriteWS.Name = "optBackOverwriteWS"
        Me.optBackOverwriteWS.Size = New System.Drawing.Size(162, 17)
        Me.optBackOverwriteWS.TabIndex = 1
        Me.optBackOverwriteWS.Text = "Overwrite Current Worksheet"
        Me.optBackOverwriteWS.UseVisualStyleBackColor = True
        '
        'optBackNewWS
        '
        Me.optBackNewWS.AutoSize = True
        Me.optBackNewWS.Location = New System.Drawing.Point(9, 43)
        Me.optBackNewWS.Name = "optBackNewWS"
        Me.optBackNewWS.Size = New System.Drawing.Size(158, 17)
        Me.optBackNewWS.TabIndex = 0
        Me.optBackNewWS.Text = "Open New Excel Workbook"
        Me.optBackNewWS.UseVisualStyleBackColor = True
        '
        'picBack2
        '
        Me.picBack2.Image = My.Resources.Resources.arrow_left_blue1
        Me.picBack2.Location = New System.Drawing.Point(199, 42)
        Me.picBack2.Name = "picBack2"
        Me.picBack2.Size = New System.Drawing.Size(31, 34)
        Me.picBack2.TabIndex = 12
        Me.picBack2.TabStop = False
        '
        'lblBack2
        '
        Me.lblBack2.Location = New System.Drawing.Point(231, 43)
        Me.lblBack2.Name = "lblBack2"
        Me.lblBack2.Size = New System.Drawing.Size(125, 28)
        Me.lblBack2.TabIndex = 13
        Me.lblBack2.Text = "Use Back Button after export to change options"
        '
        'tabAbout
        '
        Me.tabAbout.Controls.Add(Me.lblQuestions)
        Me.tabAbout.Controls.Add(Me.lnkTicket)
        Me.tabAbout.Controls.Add(Me.lblRevision)
        Me.tabAbout.Controls.Add(Me.Label2)
        Me.tabAbout.Controls.Add(Me.lblURL)
        Me.tabAbout.Controls.Add(Me.lblAbout)
        Me.tabAbout.Location = New System.Drawing.Point(4, 22)
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.Size = New System.Drawing.Size(380, 108)
        Me.tabAbout.TabIndex = 6
        Me.tabAbout.Text = "About"
        Me.tabAbout.UseVisualStyleBackColor = True
        '
        'lblQuestions
        '
        Me.lblQuestions.AutoSize = True
        Me.lblQuestions.Location = New System.Drawing.Point(7, 82)
        Me.lblQuestions.Name = "lblQuestions"
        Me.lblQuestions.Size = New System.Drawing.Size(140, 13)
        Me.lblQuestions.TabIndex = 5
        Me.lblQuestions.Text = "PRIBERO Technical Support: "
        '
        'lnkTicket
        '
        Me.lnkTicket.AutoSize = True
        Me.lnkTicket.Location = New System.Drawing.Point(145, 82)
        Me.lnkTicket.Name = "lnkTicket"
        Me.lnkTicket.Size = New System.Drawing.Size(146, 13)
        Me.lnkTicket.TabIndex = 4
        Me.lnkTicket.TabStop = True
        Me.lnkTicket.Text = "http://www.pribero.com/ticket"
        '
        'lblRevision
        '
        Me.lblRevision.AutoSize = True
        Me.lblRevision.Location = New System.Drawing.Point(230, 9)
        Me.lblRevision.Name = "lblRevision"
        Me.lblRevision.Size = New System.Drawing.Size(48, 13)
        Me.lblRevision.TabIndex = 3
        Me.lblRevision.Text = "Revision"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 58)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(240, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Excel is a registered trademark of Microsoft Corp. "
        '
        'lblURL
        '
        Me.lblURL.AutoSize = True
        Me.lblURL.Location = New System.Drawing.Point(7, 37)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(115, 13)
        Me.lblURL.TabIndex = 1
        Me.lblURL.TabStop = True
        Me.lblURL.Text = "http://www.pribero.com"
        '
        'lblAbout
        '
        Me.lblAbout.Location = New System.Drawing.Point(7, 9)
        Me.lblAbout.Name = "lblAbout"
        Me.lblAbout.Size = New System.Drawing.Size(229, 32)
        Me.lblAbout.TabIndex = 0
        Me.lblAbout.Text = "WWB Export to Excel (c) Copyright 2015 PRIBERO Instruments, Inc."
        '
        'WWB1
        '
        Me.WWB1.Enabled = True
        Me.WWB1.Location = New System.Drawing.Point(211, 153)
        Me.WWB1.Name = "WWB1"
        Me.WWB1.OcxState = CType(resources.GetObject("WWB1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.WWB1.Size = New System.Drawing.Size(70, 25)
        Me.WWB1.TabIndex = 4
        '
        'cmdStart
        '
        Me.cmdStart.Image = My.Resources.Resources.media_play_green
        Me.cmdStart.Location = New System.Drawing.Point(349, 138)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(40, 41)
        Me.cmdStart.TabIndex = 5
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'cmdStop
        '
        Me.cmdStop.Image = My.Resources.Resources.media_stop_red
        Me.cmdStop.Location = New System.Drawing.Point(303, 138)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(40, 41)
        Me.cmdStop.TabIndex = 7
        Me.cmdStop.UseVisualStyleBackColor = True
        Me.cmdStop.Visible = False
        '
        'WWB_BackgroundWorker
        '
        Me.WWB_BackgroundWorker.WorkerReportsProgress = True
        Me.WWB_BackgroundWorker.WorkerSupportsCancellation = True
        '
        'lblWarning
        '
        Me.lblWarning.AutoSize = True
        Me.lblWarning.Location = New System.Drawing.Point(51, 138)
        Me.lblWarning.MaximumSize = New System.Drawing.Size(100, 0)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Size = New System.Drawing.Size(89, 39)
        Me.lblWarning.TabIndex = 9
        Me.lblWarning.Text = "Click STOP to finish or BACK to change options."
        Me.lblWarning.Visible = False
        '
        'xlProgressBar
        '
        Me.xlProgressBar.Location = New System.Drawing.Point(121, 138)
        Me.xlProgressBar.Name = "xlProgressBar"
        Me.xlProgressBar.Size = New System.Drawing.Size(170, 21)
        Me.xlProgressBar.TabIndex = 10
        Me.xlProgressBar.Visible = False
        '
        'cmdBack
        '
        Me.cmdBack.Image = My.Resources.Resources.arrow_left_blue1
        Me.cmdBack.Location = New System.Drawing.Point(5, 137)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(40, 41)
        Me.cmdBack.TabIndex = 11
        Me.cmdBack.UseVisualStyleBackColor = True
        Me.cmdBack.Visible = False
        '
        'ProcessWWB
        '
        Me.ProcessWWB.StartInfo.Domain = ""
        Me.ProcessWWB.StartInfo.LoadUserProfile = False
        Me.ProcessWWB.StartInfo.Password = Nothing
        Me.ProcessWWB.StartInfo.StandardErrorEncoding = Nothing
        Me.ProcessWWB.StartInfo.StandardOutputEncoding = Nothing
        Me.ProcessWWB.StartInfo.UserName = ""
        Me.ProcessWWB.SynchronizingObject = Me
        '
        'frmMainXL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(396, 181)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.xlProgressBar)
        Me.Controls.Add(Me.lblWarning)
        Me.Controls.Add(Me.cmdStop)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.WWB1)
        Me.Controls.Add(Me.tabExport)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMainXL"
        Me.Text = "WWB to Excel"
        Me.tabOptions.ResumeLayout(False)
        Me.groupImport.ResumeLayout(False)
        Me.groupImport.PerformLayout()
        CType(Me.picShowMeTMCursor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picShowMeAfterCursor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HelpExport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabExport.ResumeLayout(False)
        Me.tabTimeStamp.ResumeLayout(False)
        Me.groupTimeStamp.ResumeLayout(False)
        Me.groupTimeStamp.PerformLayout()
        CType(Me.HelpTimeStamp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpTimeZone.ResumeLayout(False)
        Me.grpTimeZone.PerformLayout()
        Me.tabEventMarkers.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.HelpEM, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.tabWorksheet.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.HelpWorksheet, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabComments.ResumeLayout(False)
        Me.grpHeader.ResumeLayout(False)
        Me.grpHeader.PerformLayout()
        Me.grpComments.ResumeLayout(False)
        Me.grpComments.PerformLayout()
        CType(Me.HelpComments, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabBack.ResumeLayout(False)
        Me.grpBackButton.ResumeLayout(False)
        Me.grpBackButton.PerformLayout()
        Me.panOverwriteWarning.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBack2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabAbout.ResumeLayout(False)
        Me.tabAbout.PerformLayout()
        CType(Me.WWB1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
