Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Variable Declarations "
    Private components As System.ComponentModel.IContainer

#End Region

#Region " Form Methods "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnStartConversion = New System.Windows.Forms.Button
        Me.lblBlockFileLists = New System.Windows.Forms.Label
        Me.imgLabel_202x16 = New System.Windows.Forms.ImageList(Me.components)
        Me.lstBlockFileLists = New System.Windows.Forms.ListBox
        Me.txtOutputDirectory = New System.Windows.Forms.TextBox
        Me.btnBrowseOutputDirectory = New System.Windows.Forms.Button
        Me.lblOutputDirectory = New System.Windows.Forms.Label
        Me.btnBrowseInputDirectory = New System.Windows.Forms.Button
        Me.sbrStatus = New System.Windows.Forms.StatusBar
        Me.StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel
        Me.tmrStatus = New System.Windows.Forms.Timer(Me.components)
        Me.chkRipRawImages = New System.Windows.Forms.CheckBox
        Me.chkDeleteImageBlocks = New System.Windows.Forms.CheckBox
        Me.chkRipImagesToInputDirectory = New System.Windows.Forms.CheckBox
        Me.btnClearFileList = New System.Windows.Forms.Button
        Me.chkIncludeSubfolders = New System.Windows.Forms.CheckBox
        Me.cbDeinterlace = New System.Windows.Forms.CheckBox
        Me.chkPerformMIP = New System.Windows.Forms.CheckBox
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnStartConversion
        '
        Me.btnStartConversion.Enabled = False
        Me.btnStartConversion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnStartConversion.Location = New System.Drawing.Point(112, 486)
        Me.btnStartConversion.Name = "btnStartConversion"
        Me.btnStartConversion.Size = New System.Drawing.Size(120, 24)
        Me.btnStartConversion.TabIndex = 0
        Me.btnStartConversion.Text = "Start Conversion"
        Me.btnStartConversion.UseCompatibleTextRendering = True
        '
        'lblBlockFileLists
        '
        Me.lblBlockFileLists.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(188, Byte), Integer))
        Me.lblBlockFileLists.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblBlockFileLists.ForeColor = System.Drawing.Color.White
        Me.lblBlockFileLists.ImageIndex = 0
        Me.lblBlockFileLists.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblBlockFileLists.Location = New System.Drawing.Point(0, 0)
        Me.lblBlockFileLists.Name = "lblBlockFileLists"
        Me.lblBlockFileLists.Size = New System.Drawing.Size(200, 16)
        Me.lblBlockFileLists.TabIndex = 393
        Me.lblBlockFileLists.Text = "Block File List(s)"
        Me.lblBlockFileLists.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblBlockFileLists.UseCompatibleTextRendering = True
        '
        'imgLabel_202x16
        '
        Me.imgLabel_202x16.ImageStream = CType(resources.GetObject("imgLabel_202x16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgLabel_202x16.TransparentColor = System.Drawing.Color.Transparent
        Me.imgLabel_202x16.Images.SetKeyName(0, "")
        '
        'lstBlockFileLists
        '
        Me.lstBlockFileLists.HorizontalScrollbar = True
        Me.lstBlockFileLists.Location = New System.Drawing.Point(0, 17)
        Me.lstBlockFileLists.Name = "lstBlockFileLists"
        Me.lstBlockFileLists.ScrollAlwaysVisible = True
        Me.lstBlockFileLists.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstBlockFileLists.Size = New System.Drawing.Size(343, 290)
        Me.lstBlockFileLists.TabIndex = 399
        '
        'txtOutputDirectory
        '
        Me.txtOutputDirectory.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!)
        Me.txtOutputDirectory.Location = New System.Drawing.Point(8, 355)
        Me.txtOutputDirectory.Name = "txtOutputDirectory"
        Me.txtOutputDirectory.ReadOnly = True
        Me.txtOutputDirectory.Size = New System.Drawing.Size(264, 18)
        Me.txtOutputDirectory.TabIndex = 402
        '
        'btnBrowseOutputDirectory
        '
        Me.btnBrowseOutputDirectory.Enabled = False
        Me.btnBrowseOutputDirectory.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnBrowseOutputDirectory.Location = New System.Drawing.Point(277, 354)
        Me.btnBrowseOutputDirectory.Name = "btnBrowseOutputDirectory"
        Me.btnBrowseOutputDirectory.Size = New System.Drawing.Size(62, 20)
        Me.btnBrowseOutputDirectory.TabIndex = 400
        Me.btnBrowseOutputDirectory.Text = " Browse..."
        Me.btnBrowseOutputDirectory.UseCompatibleTextRendering = True
        '
        'lblOutputDirectory
        '
        Me.lblOutputDirectory.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(188, Byte), Integer))
        Me.lblOutputDirectory.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblOutputDirectory.ForeColor = System.Drawing.Color.White
        Me.lblOutputDirectory.ImageIndex = 0
        Me.lblOutputDirectory.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblOutputDirectory.Location = New System.Drawing.Point(0, 338)
        Me.lblOutputDirectory.Name = "lblOutputDirectory"
        Me.lblOutputDirectory.Size = New System.Drawing.Size(200, 16)
        Me.lblOutputDirectory.TabIndex = 401
        Me.lblOutputDirectory.Text = "Ripped Image(s) Directory (Output)"
        Me.lblOutputDirectory.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblOutputDirectory.UseCompatibleTextRendering = True
        '
        'btnBrowseInputDirectory
        '
        Me.btnBrowseInputDirectory.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnBrowseInputDirectory.Location = New System.Drawing.Point(130, 312)
        Me.btnBrowseInputDirectory.Name = "btnBrowseInputDirectory"
        Me.btnBrowseInputDirectory.Size = New System.Drawing.Size(82, 20)
        Me.btnBrowseInputDirectory.TabIndex = 403
        Me.btnBrowseInputDirectory.Text = "Add Folder..."
        Me.btnBrowseInputDirectory.UseCompatibleTextRendering = True
        '
        'sbrStatus
        '
        Me.sbrStatus.Location = New System.Drawing.Point(0, 517)
        Me.sbrStatus.Name = "sbrStatus"
        Me.sbrStatus.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1})
        Me.sbrStatus.ShowPanels = True
        Me.sbrStatus.Size = New System.Drawing.Size(343, 22)
        Me.sbrStatus.SizingGrip = False
        Me.sbrStatus.TabIndex = 406
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.Name = "StatusBarPanel1"
        Me.StatusBarPanel1.Width = 343
        '
        'tmrStatus
        '
        Me.tmrStatus.Interval = 750
        '
        'chkRipRawImages
        '
        Me.chkRipRawImages.Location = New System.Drawing.Point(8, 400)
        Me.chkRipRawImages.Name = "chkRipRawImages"
        Me.chkRipRawImages.Size = New System.Drawing.Size(311, 24)
        Me.chkRipRawImages.TabIndex = 408
        Me.chkRipRawImages.Text = "Create .raw files"
        Me.chkRipRawImages.UseCompatibleTextRendering = True
        '
        'chkDeleteImageBlocks
        '
        Me.chkDeleteImageBlocks.Checked = True
        Me.chkDeleteImageBlocks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDeleteImageBlocks.Location = New System.Drawing.Point(8, 419)
        Me.chkDeleteImageBlocks.Name = "chkDeleteImageBlocks"
        Me.chkDeleteImageBlocks.Size = New System.Drawing.Size(311, 24)
        Me.chkDeleteImageBlocks.TabIndex = 409
        Me.chkDeleteImageBlocks.Text = "Delete original data after creating images?"
        Me.chkDeleteImageBlocks.UseCompatibleTextRendering = True
        '
        'chkRipImagesToInputDirectory
        '
        Me.chkRipImagesToInputDirectory.Checked = True
        Me.chkRipImagesToInputDirectory.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRipImagesToInputDirectory.Location = New System.Drawing.Point(8, 381)
        Me.chkRipImagesToInputDirectory.Name = "chkRipImagesToInputDirectory"
        Me.chkRipImagesToInputDirectory.Size = New System.Drawing.Size(311, 24)
        Me.chkRipImagesToInputDirectory.TabIndex = 410
        Me.chkRipImagesToInputDirectory.Text = "Rip image(s) to input directory"
        Me.chkRipImagesToInputDirectory.UseCompatibleTextRendering = True
        '
        'btnClearFileList
        '
        Me.btnClearFileList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnClearFileList.Location = New System.Drawing.Point(5, 312)
        Me.btnClearFileList.Name = "btnClearFileList"
        Me.btnClearFileList.Size = New System.Drawing.Size(82, 20)
        Me.btnClearFileList.TabIndex = 411
        Me.btnClearFileList.Text = "Clear List"
        Me.btnClearFileList.UseCompatibleTextRendering = True
        '
        'chkIncludeSubfolders
        '
        Me.chkIncludeSubfolders.Location = New System.Drawing.Point(217, 312)
        Me.chkIncludeSubfolders.Name = "chkIncludeSubfolders"
        Me.chkIncludeSubfolders.Size = New System.Drawing.Size(121, 22)
        Me.chkIncludeSubfolders.TabIndex = 412
        Me.chkIncludeSubfolders.Text = "Include Sub-folders"
        Me.chkIncludeSubfolders.UseCompatibleTextRendering = True
        Me.chkIncludeSubfolders.UseVisualStyleBackColor = True
        '
        'cbDeinterlace
        '
        Me.cbDeinterlace.AutoSize = True
        Me.cbDeinterlace.Location = New System.Drawing.Point(8, 442)
        Me.cbDeinterlace.Name = "cbDeinterlace"
        Me.cbDeinterlace.Size = New System.Drawing.Size(184, 18)
        Me.cbDeinterlace.TabIndex = 413
        Me.cbDeinterlace.Text = "Perform Resonant Deinterlacing"
        Me.cbDeinterlace.UseCompatibleTextRendering = True
        Me.cbDeinterlace.UseVisualStyleBackColor = True
        '
        'chkPerformMIP
        '
        Me.chkPerformMIP.AutoSize = True
        Me.chkPerformMIP.Checked = False
        Me.chkPerformMIP.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.chkPerformMIP.Location = New System.Drawing.Point(8, 462)
        Me.chkPerformMIP.Name = "chkPerformMIP"
        Me.chkPerformMIP.Size = New System.Drawing.Size(304, 18)
        Me.chkPerformMIP.TabIndex = 414
        Me.chkPerformMIP.Text = "Precompute Maximum Intensity Projections (Slower)"
        Me.chkPerformMIP.UseCompatibleTextRendering = True
        Me.chkPerformMIP.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(343, 539)
        Me.Controls.Add(Me.chkPerformMIP)
        Me.Controls.Add(Me.cbDeinterlace)
        Me.Controls.Add(Me.chkIncludeSubfolders)
        Me.Controls.Add(Me.btnClearFileList)
        Me.Controls.Add(Me.chkRipImagesToInputDirectory)
        Me.Controls.Add(Me.txtOutputDirectory)
        Me.Controls.Add(Me.chkDeleteImageBlocks)
        Me.Controls.Add(Me.sbrStatus)
        Me.Controls.Add(Me.btnBrowseInputDirectory)
        Me.Controls.Add(Me.btnBrowseOutputDirectory)
        Me.Controls.Add(Me.lblOutputDirectory)
        Me.Controls.Add(Me.lstBlockFileLists)
        Me.Controls.Add(Me.lblBlockFileLists)
        Me.Controls.Add(Me.btnStartConversion)
        Me.Controls.Add(Me.chkRipRawImages)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Image-Block Ripping Utility"
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents imgLabel_202x16 As System.Windows.Forms.ImageList
    Friend WithEvents sbrStatus As System.Windows.Forms.StatusBar
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents txtOutputDirectory As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputDirectory As System.Windows.Forms.Label
    Friend WithEvents btnBrowseInputDirectory As System.Windows.Forms.Button
    Friend WithEvents btnBrowseOutputDirectory As System.Windows.Forms.Button
    Friend WithEvents tmrStatus As System.Windows.Forms.Timer
    Friend WithEvents btnStartConversion As System.Windows.Forms.Button
    Friend WithEvents chkRipRawImages As System.Windows.Forms.CheckBox
    Friend WithEvents lblBlockFileLists As System.Windows.Forms.Label
    Friend WithEvents lstBlockFileLists As System.Windows.Forms.ListBox
    Friend WithEvents chkDeleteImageBlocks As System.Windows.Forms.CheckBox
    Friend WithEvents chkRipImagesToInputDirectory As System.Windows.Forms.CheckBox
    Friend WithEvents btnClearFileList As System.Windows.Forms.Button
    Friend WithEvents chkIncludeSubfolders As System.Windows.Forms.CheckBox
    Friend WithEvents cbDeinterlace As System.Windows.Forms.CheckBox
    Friend WithEvents chkPerformMIP As System.Windows.Forms.CheckBox
#End Region

End Class
