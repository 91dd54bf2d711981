<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.mnsMenu = New System.Windows.Forms.MenuStrip
        Me.mniFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFileNew = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFileOpen = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFileSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mniFileSave = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFileSaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFileSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mniFileExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrame = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameSaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameSaveAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mniFrameAdd = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameRemove = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mniFrameMoveUp = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameMoveDown = New System.Windows.Forms.ToolStripMenuItem
        Me.mniPalette = New System.Windows.Forms.ToolStripMenuItem
        Me.splitMain = New System.Windows.Forms.SplitContainer
        Me.pnlFrames = New System.Windows.Forms.Panel
        Me.lstCheckedFrames = New System.Windows.Forms.ListBox
        Me.lstFrameNames = New System.Windows.Forms.ListBox
        Me.lstFrames = New System.Windows.Forms.CheckedListBox
        Me.splitRight = New System.Windows.Forms.SplitContainer
        Me.pnlImage = New System.Windows.Forms.Panel
        Me.picImage = New System.Windows.Forms.PictureBox
        Me.pnlImageOptions = New System.Windows.Forms.Panel
        Me.optShowAllCheckedImages = New System.Windows.Forms.RadioButton
        Me.optShowSelectedOnly = New System.Windows.Forms.RadioButton
        Me.grpFrame = New System.Windows.Forms.GroupBox
        Me.txtFrameHeight = New System.Windows.Forms.TextBox
        Me.lblFrameHeight = New System.Windows.Forms.Label
        Me.txtFrameWidth = New System.Windows.Forms.TextBox
        Me.lblFrameWidth = New System.Windows.Forms.Label
        Me.updFrameTop = New System.Windows.Forms.NumericUpDown
        Me.lblFrameTop = New System.Windows.Forms.Label
        Me.updFrameLeft = New System.Windows.Forms.NumericUpDown
        Me.lblFrameLeft = New System.Windows.Forms.Label
        Me.grpAnm = New System.Windows.Forms.GroupBox
        Me.cboCompressed = New System.Windows.Forms.ComboBox
        Me.lblCompressed = New System.Windows.Forms.Label
        Me.txtHeight = New System.Windows.Forms.TextBox
        Me.lblHeight = New System.Windows.Forms.Label
        Me.txtWidth = New System.Windows.Forms.TextBox
        Me.lblWidth = New System.Windows.Forms.Label
        Me.ofdOpenAnm = New System.Windows.Forms.OpenFileDialog
        Me.sfdSaveAnm = New System.Windows.Forms.SaveFileDialog
        Me.ofdOpenFrame = New System.Windows.Forms.OpenFileDialog
        Me.sfdSaveFrame = New System.Windows.Forms.SaveFileDialog
        Me.sfdSaveAllFrames = New System.Windows.Forms.SaveFileDialog
        Me.mniFrameInsert = New System.Windows.Forms.ToolStripMenuItem
        Me.mniFrameReplace = New System.Windows.Forms.ToolStripMenuItem
        Me.mnsMenu.SuspendLayout()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        Me.pnlFrames.SuspendLayout()
        Me.splitRight.Panel1.SuspendLayout()
        Me.splitRight.Panel2.SuspendLayout()
        Me.splitRight.SuspendLayout()
        Me.pnlImage.SuspendLayout()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlImageOptions.SuspendLayout()
        Me.grpFrame.SuspendLayout()
        CType(Me.updFrameTop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updFrameLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpAnm.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnsMenu
        '
        Me.mnsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniFile, Me.mniFrame, Me.mniPalette})
        Me.mnsMenu.Location = New System.Drawing.Point(0, 0)
        Me.mnsMenu.Name = "mnsMenu"
        Me.mnsMenu.Size = New System.Drawing.Size(872, 24)
        Me.mnsMenu.TabIndex = 0
        Me.mnsMenu.Text = "MenuStrip1"
        '
        'mniFile
        '
        Me.mniFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniFileNew, Me.mniFileOpen, Me.mniFileSeparator1, Me.mniFileSave, Me.mniFileSaveAs, Me.mniFileSeparator2, Me.mniFileExit})
        Me.mniFile.Name = "mniFile"
        Me.mniFile.Size = New System.Drawing.Size(37, 20)
        Me.mniFile.Text = "&File"
        '
        'mniFileNew
        '
        Me.mniFileNew.Name = "mniFileNew"
        Me.mniFileNew.Size = New System.Drawing.Size(152, 22)
        Me.mniFileNew.Text = "&New..."
        '
        'mniFileOpen
        '
        Me.mniFileOpen.Name = "mniFileOpen"
        Me.mniFileOpen.Size = New System.Drawing.Size(152, 22)
        Me.mniFileOpen.Text = "&Open..."
        '
        'mniFileSeparator1
        '
        Me.mniFileSeparator1.Name = "mniFileSeparator1"
        Me.mniFileSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'mniFileSave
        '
        Me.mniFileSave.Name = "mniFileSave"
        Me.mniFileSave.Size = New System.Drawing.Size(152, 22)
        Me.mniFileSave.Text = "&Save"
        '
        'mniFileSaveAs
        '
        Me.mniFileSaveAs.Name = "mniFileSaveAs"
        Me.mniFileSaveAs.Size = New System.Drawing.Size(152, 22)
        Me.mniFileSaveAs.Text = "Save &As..."
        '
        'mniFileSeparator2
        '
        Me.mniFileSeparator2.Name = "mniFileSeparator2"
        Me.mniFileSeparator2.Size = New System.Drawing.Size(149, 6)
        '
        'mniFileExit
        '
        Me.mniFileExit.Name = "mniFileExit"
        Me.mniFileExit.Size = New System.Drawing.Size(152, 22)
        Me.mniFileExit.Text = "E&xit"
        '
        'mniFrame
        '
        Me.mniFrame.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniFrameSaveAs, Me.mniFrameSaveAll, Me.mniFrameSeparator1, Me.mniFrameAdd, Me.mniFrameInsert, Me.mniFrameReplace, Me.mniFrameRemove, Me.mniFrameSeparator2, Me.mniFrameMoveUp, Me.mniFrameMoveDown})
        Me.mniFrame.Name = "mniFrame"
        Me.mniFrame.Size = New System.Drawing.Size(52, 20)
        Me.mniFrame.Text = "F&rame"
        '
        'mniFrameSaveAs
        '
        Me.mniFrameSaveAs.Name = "mniFrameSaveAs"
        Me.mniFrameSaveAs.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameSaveAs.Text = "&Save As..."
        '
        'mniFrameSaveAll
        '
        Me.mniFrameSaveAll.Name = "mniFrameSaveAll"
        Me.mniFrameSaveAll.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameSaveAll.Text = "Save A&ll..."
        '
        'mniFrameSeparator1
        '
        Me.mniFrameSeparator1.Name = "mniFrameSeparator1"
        Me.mniFrameSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'mniFrameAdd
        '
        Me.mniFrameAdd.Name = "mniFrameAdd"
        Me.mniFrameAdd.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameAdd.Text = "&Add..."
        '
        'mniFrameRemove
        '
        Me.mniFrameRemove.Name = "mniFrameRemove"
        Me.mniFrameRemove.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameRemove.Text = "&Remove"
        '
        'mniFrameSeparator2
        '
        Me.mniFrameSeparator2.Name = "mniFrameSeparator2"
        Me.mniFrameSeparator2.Size = New System.Drawing.Size(149, 6)
        '
        'mniFrameMoveUp
        '
        Me.mniFrameMoveUp.Name = "mniFrameMoveUp"
        Me.mniFrameMoveUp.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameMoveUp.Text = "Move &Up"
        '
        'mniFrameMoveDown
        '
        Me.mniFrameMoveDown.Name = "mniFrameMoveDown"
        Me.mniFrameMoveDown.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameMoveDown.Text = "Move &Down"
        '
        'mniPalette
        '
        Me.mniPalette.Enabled = False
        Me.mniPalette.Name = "mniPalette"
        Me.mniPalette.Size = New System.Drawing.Size(55, 20)
        Me.mniPalette.Text = "&Palette"
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitMain.Location = New System.Drawing.Point(0, 24)
        Me.splitMain.Name = "splitMain"
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.pnlFrames)
        Me.splitMain.Panel1MinSize = 120
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.splitRight)
        Me.splitMain.Panel2MinSize = 120
        Me.splitMain.Size = New System.Drawing.Size(872, 572)
        Me.splitMain.SplitterDistance = 202
        Me.splitMain.TabIndex = 1
        '
        'pnlFrames
        '
        Me.pnlFrames.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlFrames.Controls.Add(Me.lstCheckedFrames)
        Me.pnlFrames.Controls.Add(Me.lstFrameNames)
        Me.pnlFrames.Controls.Add(Me.lstFrames)
        Me.pnlFrames.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlFrames.Location = New System.Drawing.Point(0, 0)
        Me.pnlFrames.Name = "pnlFrames"
        Me.pnlFrames.Size = New System.Drawing.Size(202, 572)
        Me.pnlFrames.TabIndex = 0
        '
        'lstCheckedFrames
        '
        Me.lstCheckedFrames.Enabled = False
        Me.lstCheckedFrames.IntegralHeight = False
        Me.lstCheckedFrames.Location = New System.Drawing.Point(10, 508)
        Me.lstCheckedFrames.Name = "lstCheckedFrames"
        Me.lstCheckedFrames.Size = New System.Drawing.Size(185, 27)
        Me.lstCheckedFrames.TabIndex = 2
        Me.lstCheckedFrames.TabStop = False
        Me.lstCheckedFrames.Visible = False
        '
        'lstFrameNames
        '
        Me.lstFrameNames.Enabled = False
        Me.lstFrameNames.IntegralHeight = False
        Me.lstFrameNames.Location = New System.Drawing.Point(10, 473)
        Me.lstFrameNames.Name = "lstFrameNames"
        Me.lstFrameNames.Size = New System.Drawing.Size(185, 28)
        Me.lstFrameNames.TabIndex = 1
        Me.lstFrameNames.TabStop = False
        Me.lstFrameNames.Visible = False
        '
        'lstFrames
        '
        Me.lstFrames.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lstFrames.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstFrames.IntegralHeight = False
        Me.lstFrames.Location = New System.Drawing.Point(0, 0)
        Me.lstFrames.Name = "lstFrames"
        Me.lstFrames.Size = New System.Drawing.Size(198, 568)
        Me.lstFrames.TabIndex = 1
        '
        'splitRight
        '
        Me.splitRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitRight.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitRight.IsSplitterFixed = True
        Me.splitRight.Location = New System.Drawing.Point(0, 0)
        Me.splitRight.Name = "splitRight"
        Me.splitRight.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitRight.Panel1
        '
        Me.splitRight.Panel1.Controls.Add(Me.pnlImage)
        Me.splitRight.Panel1.Controls.Add(Me.pnlImageOptions)
        Me.splitRight.Panel1MinSize = 0
        '
        'splitRight.Panel2
        '
        Me.splitRight.Panel2.Controls.Add(Me.grpFrame)
        Me.splitRight.Panel2.Controls.Add(Me.grpAnm)
        Me.splitRight.Panel2MinSize = 0
        Me.splitRight.Size = New System.Drawing.Size(666, 572)
        Me.splitRight.SplitterDistance = 458
        Me.splitRight.TabIndex = 0
        '
        'pnlImage
        '
        Me.pnlImage.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pnlImage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlImage.Controls.Add(Me.picImage)
        Me.pnlImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlImage.Location = New System.Drawing.Point(0, 22)
        Me.pnlImage.Name = "pnlImage"
        Me.pnlImage.Size = New System.Drawing.Size(666, 436)
        Me.pnlImage.TabIndex = 4
        Me.pnlImage.TabStop = True
        '
        'picImage
        '
        Me.picImage.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picImage.Location = New System.Drawing.Point(0, 0)
        Me.picImage.Name = "picImage"
        Me.picImage.Size = New System.Drawing.Size(362, 186)
        Me.picImage.TabIndex = 0
        Me.picImage.TabStop = False
        '
        'pnlImageOptions
        '
        Me.pnlImageOptions.Controls.Add(Me.optShowAllCheckedImages)
        Me.pnlImageOptions.Controls.Add(Me.optShowSelectedOnly)
        Me.pnlImageOptions.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlImageOptions.Location = New System.Drawing.Point(0, 0)
        Me.pnlImageOptions.Name = "pnlImageOptions"
        Me.pnlImageOptions.Size = New System.Drawing.Size(666, 22)
        Me.pnlImageOptions.TabIndex = 0
        '
        'optShowAllCheckedImages
        '
        Me.optShowAllCheckedImages.AutoSize = True
        Me.optShowAllCheckedImages.Location = New System.Drawing.Point(195, 3)
        Me.optShowAllCheckedImages.Name = "optShowAllCheckedImages"
        Me.optShowAllCheckedImages.Size = New System.Drawing.Size(149, 17)
        Me.optShowAllCheckedImages.TabIndex = 3
        Me.optShowAllCheckedImages.Text = "Show All Checked Images"
        Me.optShowAllCheckedImages.UseMnemonic = False
        Me.optShowAllCheckedImages.UseVisualStyleBackColor = True
        '
        'optShowSelectedOnly
        '
        Me.optShowSelectedOnly.AutoSize = True
        Me.optShowSelectedOnly.Checked = True
        Me.optShowSelectedOnly.Location = New System.Drawing.Point(4, 2)
        Me.optShowSelectedOnly.Name = "optShowSelectedOnly"
        Me.optShowSelectedOnly.Size = New System.Drawing.Size(153, 17)
        Me.optShowSelectedOnly.TabIndex = 2
        Me.optShowSelectedOnly.TabStop = True
        Me.optShowSelectedOnly.Text = "Show Selected Image Only"
        Me.optShowSelectedOnly.UseMnemonic = False
        Me.optShowSelectedOnly.UseVisualStyleBackColor = True
        '
        'grpFrame
        '
        Me.grpFrame.Controls.Add(Me.txtFrameHeight)
        Me.grpFrame.Controls.Add(Me.lblFrameHeight)
        Me.grpFrame.Controls.Add(Me.txtFrameWidth)
        Me.grpFrame.Controls.Add(Me.lblFrameWidth)
        Me.grpFrame.Controls.Add(Me.updFrameTop)
        Me.grpFrame.Controls.Add(Me.lblFrameTop)
        Me.grpFrame.Controls.Add(Me.updFrameLeft)
        Me.grpFrame.Controls.Add(Me.lblFrameLeft)
        Me.grpFrame.Location = New System.Drawing.Point(165, 0)
        Me.grpFrame.Name = "grpFrame"
        Me.grpFrame.Size = New System.Drawing.Size(312, 103)
        Me.grpFrame.TabIndex = 13
        Me.grpFrame.TabStop = False
        Me.grpFrame.Text = "Selected Frame"
        Me.grpFrame.Visible = False
        '
        'txtFrameHeight
        '
        Me.txtFrameHeight.Location = New System.Drawing.Point(245, 46)
        Me.txtFrameHeight.Name = "txtFrameHeight"
        Me.txtFrameHeight.ReadOnly = True
        Me.txtFrameHeight.Size = New System.Drawing.Size(51, 20)
        Me.txtFrameHeight.TabIndex = 17
        Me.txtFrameHeight.TabStop = False
        Me.txtFrameHeight.Text = "0"
        Me.txtFrameHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFrameHeight
        '
        Me.lblFrameHeight.AutoSize = True
        Me.lblFrameHeight.Location = New System.Drawing.Point(200, 49)
        Me.lblFrameHeight.Name = "lblFrameHeight"
        Me.lblFrameHeight.Size = New System.Drawing.Size(41, 13)
        Me.lblFrameHeight.TabIndex = 16
        Me.lblFrameHeight.Text = "Height:"
        Me.lblFrameHeight.UseMnemonic = False
        '
        'txtFrameWidth
        '
        Me.txtFrameWidth.Location = New System.Drawing.Point(245, 19)
        Me.txtFrameWidth.Name = "txtFrameWidth"
        Me.txtFrameWidth.ReadOnly = True
        Me.txtFrameWidth.Size = New System.Drawing.Size(51, 20)
        Me.txtFrameWidth.TabIndex = 15
        Me.txtFrameWidth.TabStop = False
        Me.txtFrameWidth.Text = "0"
        Me.txtFrameWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFrameWidth
        '
        Me.lblFrameWidth.AutoSize = True
        Me.lblFrameWidth.Location = New System.Drawing.Point(200, 22)
        Me.lblFrameWidth.Name = "lblFrameWidth"
        Me.lblFrameWidth.Size = New System.Drawing.Size(38, 13)
        Me.lblFrameWidth.TabIndex = 14
        Me.lblFrameWidth.Text = "Width:"
        Me.lblFrameWidth.UseMnemonic = False
        '
        'updFrameTop
        '
        Me.updFrameTop.Location = New System.Drawing.Point(106, 47)
        Me.updFrameTop.Name = "updFrameTop"
        Me.updFrameTop.Size = New System.Drawing.Size(66, 20)
        Me.updFrameTop.TabIndex = 14
        Me.updFrameTop.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFrameTop
        '
        Me.lblFrameTop.AutoSize = True
        Me.lblFrameTop.Location = New System.Drawing.Point(16, 49)
        Me.lblFrameTop.Name = "lblFrameTop"
        Me.lblFrameTop.Size = New System.Drawing.Size(76, 13)
        Me.lblFrameTop.TabIndex = 11
        Me.lblFrameTop.Text = "Vertical Offset:"
        Me.lblFrameTop.UseMnemonic = False
        '
        'updFrameLeft
        '
        Me.updFrameLeft.Location = New System.Drawing.Point(106, 20)
        Me.updFrameLeft.Name = "updFrameLeft"
        Me.updFrameLeft.Size = New System.Drawing.Size(66, 20)
        Me.updFrameLeft.TabIndex = 13
        Me.updFrameLeft.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFrameLeft
        '
        Me.lblFrameLeft.AutoSize = True
        Me.lblFrameLeft.Location = New System.Drawing.Point(16, 22)
        Me.lblFrameLeft.Name = "lblFrameLeft"
        Me.lblFrameLeft.Size = New System.Drawing.Size(88, 13)
        Me.lblFrameLeft.TabIndex = 10
        Me.lblFrameLeft.Text = "Horizontal Offset:"
        Me.lblFrameLeft.UseMnemonic = False
        '
        'grpAnm
        '
        Me.grpAnm.Controls.Add(Me.cboCompressed)
        Me.grpAnm.Controls.Add(Me.lblCompressed)
        Me.grpAnm.Controls.Add(Me.txtHeight)
        Me.grpAnm.Controls.Add(Me.lblHeight)
        Me.grpAnm.Controls.Add(Me.txtWidth)
        Me.grpAnm.Controls.Add(Me.lblWidth)
        Me.grpAnm.Location = New System.Drawing.Point(4, 0)
        Me.grpAnm.Name = "grpAnm"
        Me.grpAnm.Size = New System.Drawing.Size(153, 103)
        Me.grpAnm.TabIndex = 12
        Me.grpAnm.TabStop = False
        Me.grpAnm.Text = "ANM File"
        Me.grpAnm.Visible = False
        '
        'cboCompressed
        '
        Me.cboCompressed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCompressed.Items.AddRange(New Object() {"Yes", "No"})
        Me.cboCompressed.Location = New System.Drawing.Point(86, 73)
        Me.cboCompressed.Name = "cboCompressed"
        Me.cboCompressed.Size = New System.Drawing.Size(51, 21)
        Me.cboCompressed.TabIndex = 12
        '
        'lblCompressed
        '
        Me.lblCompressed.AutoSize = True
        Me.lblCompressed.Location = New System.Drawing.Point(16, 77)
        Me.lblCompressed.Name = "lblCompressed"
        Me.lblCompressed.Size = New System.Drawing.Size(68, 13)
        Me.lblCompressed.TabIndex = 22
        Me.lblCompressed.Text = "Compressed:"
        Me.lblCompressed.UseMnemonic = False
        '
        'txtHeight
        '
        Me.txtHeight.Location = New System.Drawing.Point(86, 46)
        Me.txtHeight.Name = "txtHeight"
        Me.txtHeight.ReadOnly = True
        Me.txtHeight.Size = New System.Drawing.Size(51, 20)
        Me.txtHeight.TabIndex = 21
        Me.txtHeight.TabStop = False
        Me.txtHeight.Text = "0"
        Me.txtHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblHeight
        '
        Me.lblHeight.AutoSize = True
        Me.lblHeight.Location = New System.Drawing.Point(16, 49)
        Me.lblHeight.Name = "lblHeight"
        Me.lblHeight.Size = New System.Drawing.Size(41, 13)
        Me.lblHeight.TabIndex = 20
        Me.lblHeight.Text = "Height:"
        Me.lblHeight.UseMnemonic = False
        '
        'txtWidth
        '
        Me.txtWidth.Location = New System.Drawing.Point(86, 19)
        Me.txtWidth.Name = "txtWidth"
        Me.txtWidth.ReadOnly = True
        Me.txtWidth.Size = New System.Drawing.Size(51, 20)
        Me.txtWidth.TabIndex = 19
        Me.txtWidth.TabStop = False
        Me.txtWidth.Text = "0"
        Me.txtWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblWidth
        '
        Me.lblWidth.AutoSize = True
        Me.lblWidth.Location = New System.Drawing.Point(16, 22)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(38, 13)
        Me.lblWidth.TabIndex = 18
        Me.lblWidth.Text = "Width:"
        Me.lblWidth.UseMnemonic = False
        '
        'ofdOpenAnm
        '
        Me.ofdOpenAnm.DefaultExt = "anm"
        Me.ofdOpenAnm.Filter = resources.GetString("ofdOpenAnm.Filter")
        Me.ofdOpenAnm.FilterIndex = 6
        Me.ofdOpenAnm.Title = "Open ANM File"
        '
        'sfdSaveAnm
        '
        Me.sfdSaveAnm.DefaultExt = "anm"
        Me.sfdSaveAnm.Filter = "Sogna ANM Files (*.anm)|*.anm|All Files (*.*)|*.*"
        Me.sfdSaveAnm.Title = "Save ANM File"
        '
        'ofdOpenFrame
        '
        Me.ofdOpenFrame.Filter = resources.GetString("ofdOpenFrame.Filter")
        Me.ofdOpenFrame.Title = "Add Frame"
        '
        'sfdSaveFrame
        '
        Me.sfdSaveFrame.Filter = resources.GetString("sfdSaveFrame.Filter")
        Me.sfdSaveFrame.FilterIndex = 5
        Me.sfdSaveFrame.Title = "Save Frame"
        '
        'sfdSaveAllFrames
        '
        Me.sfdSaveAllFrames.Filter = resources.GetString("sfdSaveAllFrames.Filter")
        Me.sfdSaveAllFrames.FilterIndex = 5
        Me.sfdSaveAllFrames.OverwritePrompt = False
        Me.sfdSaveAllFrames.Title = "Save All Frames"
        '
        'mniFrameInsert
        '
        Me.mniFrameInsert.Name = "mniFrameInsert"
        Me.mniFrameInsert.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameInsert.Text = "&Insert..."
        '
        'mniFrameReplace
        '
        Me.mniFrameReplace.Name = "mniFrameReplace"
        Me.mniFrameReplace.Size = New System.Drawing.Size(152, 22)
        Me.mniFrameReplace.Text = "Re&place..."
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(872, 596)
        Me.Controls.Add(Me.splitMain)
        Me.Controls.Add(Me.mnsMenu)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnsMenu
        Me.MinimumSize = New System.Drawing.Size(698, 524)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sogna ANM Editor"
        Me.mnsMenu.ResumeLayout(False)
        Me.mnsMenu.PerformLayout()
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        Me.splitMain.ResumeLayout(False)
        Me.pnlFrames.ResumeLayout(False)
        Me.splitRight.Panel1.ResumeLayout(False)
        Me.splitRight.Panel2.ResumeLayout(False)
        Me.splitRight.ResumeLayout(False)
        Me.pnlImage.ResumeLayout(False)
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlImageOptions.ResumeLayout(False)
        Me.pnlImageOptions.PerformLayout()
        Me.grpFrame.ResumeLayout(False)
        Me.grpFrame.PerformLayout()
        CType(Me.updFrameTop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updFrameLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpAnm.ResumeLayout(False)
        Me.grpAnm.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnsMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents mniFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents splitRight As System.Windows.Forms.SplitContainer
    Friend WithEvents pnlFrames As System.Windows.Forms.Panel
    Friend WithEvents pnlImage As System.Windows.Forms.Panel
    Friend WithEvents lstFrames As System.Windows.Forms.CheckedListBox
    Friend WithEvents mniFileNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFileOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFileSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mniFileSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mniFileSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFileSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrame As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameAdd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mniFrameMoveUp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameMoveDown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ofdOpenAnm As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdSaveAnm As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdOpenFrame As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdSaveFrame As System.Windows.Forms.SaveFileDialog
    Friend WithEvents picImage As System.Windows.Forms.PictureBox
    Friend WithEvents pnlImageOptions As System.Windows.Forms.Panel
    Friend WithEvents optShowAllCheckedImages As System.Windows.Forms.RadioButton
    Friend WithEvents optShowSelectedOnly As System.Windows.Forms.RadioButton
    Friend WithEvents lstCheckedFrames As System.Windows.Forms.ListBox
    Friend WithEvents lstFrameNames As System.Windows.Forms.ListBox
    Friend WithEvents sfdSaveAllFrames As System.Windows.Forms.SaveFileDialog
    Friend WithEvents mniFrameSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameSaveAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents grpFrame As System.Windows.Forms.GroupBox
    Friend WithEvents txtFrameHeight As System.Windows.Forms.TextBox
    Friend WithEvents lblFrameHeight As System.Windows.Forms.Label
    Friend WithEvents txtFrameWidth As System.Windows.Forms.TextBox
    Friend WithEvents lblFrameWidth As System.Windows.Forms.Label
    Friend WithEvents updFrameTop As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblFrameTop As System.Windows.Forms.Label
    Friend WithEvents updFrameLeft As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblFrameLeft As System.Windows.Forms.Label
    Friend WithEvents grpAnm As System.Windows.Forms.GroupBox
    Friend WithEvents txtHeight As System.Windows.Forms.TextBox
    Friend WithEvents lblHeight As System.Windows.Forms.Label
    Friend WithEvents txtWidth As System.Windows.Forms.TextBox
    Friend WithEvents lblWidth As System.Windows.Forms.Label
    Friend WithEvents lblCompressed As System.Windows.Forms.Label
    Friend WithEvents cboCompressed As System.Windows.Forms.ComboBox
    Friend WithEvents mniPalette As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameInsert As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mniFrameReplace As System.Windows.Forms.ToolStripMenuItem
End Class
