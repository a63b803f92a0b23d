<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWordPic
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請勿使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWordPic))
        Me.btnWordFile = New System.Windows.Forms.Button()
        Me.btnPicDir = New System.Windows.Forms.Button()
        Me.txtWordFile = New System.Windows.Forms.TextBox()
        Me.txtPicDir = New System.Windows.Forms.TextBox()
        Me.wdPicBox = New System.Windows.Forms.PictureBox()
        Me.stbHelpBar = New System.Windows.Forms.StatusBar()
        Me.btnConver = New System.Windows.Forms.Button()
        Me.cboFileType = New System.Windows.Forms.ComboBox()
        Me.chkAutoExportEMF = New System.Windows.Forms.CheckBox()
        Me.btnClipboardTest = New System.Windows.Forms.Button()
        CType(Me.wdPicBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnWordFile
        '
        Me.btnWordFile.Location = New System.Drawing.Point(2, 3)
        Me.btnWordFile.Name = "btnWordFile"
        Me.btnWordFile.Size = New System.Drawing.Size(120, 26)
        Me.btnWordFile.TabIndex = 0
        Me.btnWordFile.Text = "選取 Office 檔..."
        Me.btnWordFile.UseVisualStyleBackColor = True
        '
        'btnPicDir
        '
        Me.btnPicDir.Location = New System.Drawing.Point(2, 35)
        Me.btnPicDir.Name = "btnPicDir"
        Me.btnPicDir.Size = New System.Drawing.Size(120, 25)
        Me.btnPicDir.TabIndex = 1
        Me.btnPicDir.Text = "選取圖片目錄..."
        Me.btnPicDir.UseVisualStyleBackColor = True
        '
        'txtWordFile
        '
        Me.txtWordFile.Location = New System.Drawing.Point(128, 4)
        Me.txtWordFile.Name = "txtWordFile"
        Me.txtWordFile.Size = New System.Drawing.Size(686, 25)
        Me.txtWordFile.TabIndex = 2
        '
        'txtPicDir
        '
        Me.txtPicDir.Location = New System.Drawing.Point(128, 35)
        Me.txtPicDir.Name = "txtPicDir"
        Me.txtPicDir.Size = New System.Drawing.Size(686, 25)
        Me.txtPicDir.TabIndex = 3
        '
        'wdPicBox
        '
        Me.wdPicBox.Image = CType(resources.GetObject("wdPicBox.Image"), System.Drawing.Image)
        Me.wdPicBox.InitialImage = Nothing
        Me.wdPicBox.Location = New System.Drawing.Point(2, 97)
        Me.wdPicBox.Name = "wdPicBox"
        Me.wdPicBox.Size = New System.Drawing.Size(812, 356)
        Me.wdPicBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.wdPicBox.TabIndex = 4
        Me.wdPicBox.TabStop = False
        '
        'stbHelpBar
        '
        Me.stbHelpBar.Enabled = False
        Me.stbHelpBar.Location = New System.Drawing.Point(0, 455)
        Me.stbHelpBar.Name = "stbHelpBar"
        Me.stbHelpBar.Size = New System.Drawing.Size(816, 26)
        Me.stbHelpBar.TabIndex = 5
        Me.stbHelpBar.Text = "狀態"
        '
        'btnConver
        '
        Me.btnConver.Location = New System.Drawing.Point(2, 66)
        Me.btnConver.Name = "btnConver"
        Me.btnConver.Size = New System.Drawing.Size(120, 25)
        Me.btnConver.TabIndex = 6
        Me.btnConver.Text = "執行"
        Me.btnConver.UseVisualStyleBackColor = True
        '
        'cboFileType
        '
        Me.cboFileType.FormattingEnabled = True
        Me.cboFileType.Items.AddRange(New Object() {"bmp", "gif", "emf", "emz", "png", "jpg", "wmf", "wmz"})
        Me.cboFileType.Location = New System.Drawing.Point(128, 68)
        Me.cboFileType.Name = "cboFileType"
        Me.cboFileType.Size = New System.Drawing.Size(121, 23)
        Me.cboFileType.TabIndex = 7
        Me.cboFileType.Text = "png"
        '
        'chkAutoExportEMF
        '
        Me.chkAutoExportEMF.AutoSize = True
        Me.chkAutoExportEMF.Checked = True
        Me.chkAutoExportEMF.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoExportEMF.Location = New System.Drawing.Point(255, 70)
        Me.chkAutoExportEMF.Name = "chkAutoExportEMF"
        Me.chkAutoExportEMF.Size = New System.Drawing.Size(178, 19)
        Me.chkAutoExportEMF.TabIndex = 8
        Me.chkAutoExportEMF.Text = "優先輸出向量檔 (EMF)"
        Me.chkAutoExportEMF.UseVisualStyleBackColor = True
        '
        'btnClipboardTest
        '
        Me.btnClipboardTest.Location = New System.Drawing.Point(694, 66)
        Me.btnClipboardTest.Name = "btnClipboardTest"
        Me.btnClipboardTest.Size = New System.Drawing.Size(120, 25)
        Me.btnClipboardTest.TabIndex = 9
        Me.btnClipboardTest.Text = "剪貼簿複製測試"
        Me.btnClipboardTest.UseVisualStyleBackColor = True
        Me.btnClipboardTest.Visible = False
        '
        'frmWordPic
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(816, 481)
        Me.Controls.Add(Me.btnClipboardTest)
        Me.Controls.Add(Me.chkAutoExportEMF)
        Me.Controls.Add(Me.cboFileType)
        Me.Controls.Add(Me.btnConver)
        Me.Controls.Add(Me.stbHelpBar)
        Me.Controls.Add(Me.wdPicBox)
        Me.Controls.Add(Me.txtPicDir)
        Me.Controls.Add(Me.txtWordFile)
        Me.Controls.Add(Me.btnPicDir)
        Me.Controls.Add(Me.btnWordFile)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmWordPic"
        Me.Text = "擷取 Word/Excel 檔內圖片工具"
        CType(Me.wdPicBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnWordFile As System.Windows.Forms.Button
    Friend WithEvents btnPicDir As System.Windows.Forms.Button
    Friend WithEvents txtWordFile As System.Windows.Forms.TextBox
    Friend WithEvents txtPicDir As System.Windows.Forms.TextBox
    Friend WithEvents wdPicBox As System.Windows.Forms.PictureBox
    Friend WithEvents stbHelpBar As System.Windows.Forms.StatusBar
    Friend WithEvents btnConver As System.Windows.Forms.Button
    Friend WithEvents cboFileType As System.Windows.Forms.ComboBox
    Friend WithEvents chkAutoExportEMF As System.Windows.Forms.CheckBox
    Friend WithEvents btnClipboardTest As System.Windows.Forms.Button

End Class
