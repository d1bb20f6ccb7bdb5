<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.txtSrcDatabase = New System.Windows.Forms.TextBox()
        Me.btnSrcFile = New System.Windows.Forms.Button()
        Me.txtDestDatabase = New System.Windows.Forms.TextBox()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.btnImageBrowse = New System.Windows.Forms.Button()
        Me.chkSearch = New System.Windows.Forms.CheckBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.lstConversions = New System.Windows.Forms.ListBox()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.dlgFile = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'txtSrcDatabase
        '
        Me.txtSrcDatabase.Location = New System.Drawing.Point(12, 12)
        Me.txtSrcDatabase.Name = "txtSrcDatabase"
        Me.txtSrcDatabase.Size = New System.Drawing.Size(400, 20)
        Me.txtSrcDatabase.TabIndex = 0
        '
        'btnSrcFile
        '
        Me.btnSrcFile.Location = New System.Drawing.Point(418, 10)
        Me.btnSrcFile.Name = "btnSrcFile"
        Me.btnSrcFile.Size = New System.Drawing.Size(110, 23)
        Me.btnSrcFile.TabIndex = 1
        Me.btnSrcFile.Text = "Source file..."
        '
        'txtDestDatabase
        '
        Me.txtDestDatabase.Location = New System.Drawing.Point(12, 40)
        Me.txtDestDatabase.Name = "txtDestDatabase"
        Me.txtDestDatabase.Size = New System.Drawing.Size(400, 20)
        Me.txtDestDatabase.TabIndex = 2
        '
        'cboDepartments
        '
        Me.cboDepartments.Location = New System.Drawing.Point(12, 68)
        Me.cboDepartments.Name = "cboDepartments"
        Me.cboDepartments.Size = New System.Drawing.Size(200, 21)
        Me.cboDepartments.TabIndex = 3
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(12, 97)
        Me.txtSrcImages.Name = "txtSrcImages"
        Me.txtSrcImages.Size = New System.Drawing.Size(400, 20)
        Me.txtSrcImages.TabIndex = 4
        '
        'btnImageBrowse
        '
        Me.btnImageBrowse.Location = New System.Drawing.Point(418, 95)
        Me.btnImageBrowse.Name = "btnImageBrowse"
        Me.btnImageBrowse.Size = New System.Drawing.Size(110, 23)
        Me.btnImageBrowse.TabIndex = 5
        Me.btnImageBrowse.Text = "Image folder..."
        '
        'chkSearch
        '
        Me.chkSearch.Location = New System.Drawing.Point(12, 124)
        Me.chkSearch.Name = "chkSearch"
        Me.chkSearch.Size = New System.Drawing.Size(140, 20)
        Me.chkSearch.TabIndex = 6
        Me.chkSearch.Text = "Search subfolders"
        '
        'radCopy
        '
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(12, 150)
        Me.radCopy.Name = "radCopy"
        Me.radCopy.Size = New System.Drawing.Size(80, 20)
        Me.radCopy.TabIndex = 7
        Me.radCopy.TabStop = True
        Me.radCopy.Text = "Copy"
        '
        'radCopySkip
        '
        Me.radCopySkip.Location = New System.Drawing.Point(98, 150)
        Me.radCopySkip.Name = "radCopySkip"
        Me.radCopySkip.Size = New System.Drawing.Size(140, 20)
        Me.radCopySkip.TabIndex = 8
        Me.radCopySkip.Text = "Copy, skip existing"
        '
        'radMove
        '
        Me.radMove.Location = New System.Drawing.Point(244, 150)
        Me.radMove.Name = "radMove"
        Me.radMove.Size = New System.Drawing.Size(80, 20)
        Me.radMove.TabIndex = 9
        Me.radMove.Text = "Move"
        '
        'lstConversions
        '
        Me.lstConversions.Items.AddRange(New Object() {"ConvertCitiesAndSubs", "ConvertDocs", "ConvertOracleDocs", "ConvertLegals", _
            "ConvertParties", "ReconvertLegals", "ConvertNames", "ConvertInstrumentNames", "ConvertMarriageLicenses", "ConvertCustomers", _
            "ConvertPartyAddresses", "ConvertRelatedDocs", "ConvertAssessorNumbers", "ConvertImagesQuateVex", "ConvertImagesRalvonix", _
            "ConvertImagesDay", "ConvertImagesGarsatra", "ConvertImages"})
        Me.lstConversions.Location = New System.Drawing.Point(12, 178)
        Me.lstConversions.Name = "lstConversions"
        Me.lstConversions.SelectedIndex = 0
        Me.lstConversions.Size = New System.Drawing.Size(400, 160)
        Me.lstConversions.TabIndex = 10
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(418, 178)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(110, 23)
        Me.btnConvert.TabIndex = 11
        Me.btnConvert.Text = "Convert"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 346)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(516, 40)
        Me.lblStatus.TabIndex = 12
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(540, 395)
        Me.Controls.Add(Me.txtSrcDatabase)
        Me.Controls.Add(Me.btnSrcFile)
        Me.Controls.Add(Me.txtDestDatabase)
        Me.Controls.Add(Me.cboDepartments)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.btnImageBrowse)
        Me.Controls.Add(Me.chkSearch)
        Me.Controls.Add(Me.radCopy)
        Me.Controls.Add(Me.radCopySkip)
        Me.Controls.Add(Me.radMove)
        Me.Controls.Add(Me.lstConversions)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.lblStatus)
        Me.Name = "frmMain"
        Me.Text = "MidaTra"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents btnSrcFile As System.Windows.Forms.Button
    Friend WithEvents btnImageBrowse As System.Windows.Forms.Button
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents lstConversions As System.Windows.Forms.ListBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label

End Class
