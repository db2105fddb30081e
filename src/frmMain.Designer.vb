<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblSource = New System.Windows.Forms.Label()
        Me.txtSource = New System.Windows.Forms.TextBox()
        Me.lblDestination = New System.Windows.Forms.Label()
        Me.txtDestination = New System.Windows.Forms.TextBox()
        Me.lblHistoricalIndex = New System.Windows.Forms.Label()
        Me.txtHistoricalIndex = New System.Windows.Forms.TextBox()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.grpImages = New System.Windows.Forms.GroupBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.grpDocs = New System.Windows.Forms.GroupBox()
        Me.radAddDocs = New System.Windows.Forms.RadioButton()
        Me.radUpdateDocs = New System.Windows.Forms.RadioButton()
        Me.lblDepartments = New System.Windows.Forms.Label()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.chkDataTable = New System.Windows.Forms.CheckBox()
        Me.pnlSections = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.CheckBoxCancel = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.pbStatus = New System.Windows.Forms.ProgressBar()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.grpImages.SuspendLayout()
        Me.grpDocs.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSource
        '
        Me.lblSource.Location = New System.Drawing.Point(12, 15)
        Me.lblSource.Size = New System.Drawing.Size(170, 20)
        Me.lblSource.Text = "Source (ODBC)"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(190, 12)
        Me.txtSource.Size = New System.Drawing.Size(560, 20)
        '
        'lblDestination
        '
        Me.lblDestination.Location = New System.Drawing.Point(12, 41)
        Me.lblDestination.Size = New System.Drawing.Size(170, 20)
        Me.lblDestination.Text = "Destination (SQL Server)"
        '
        'txtDestination
        '
        Me.txtDestination.Location = New System.Drawing.Point(190, 38)
        Me.txtDestination.Size = New System.Drawing.Size(560, 20)
        '
        'lblHistoricalIndex
        '
        Me.lblHistoricalIndex.Location = New System.Drawing.Point(12, 67)
        Me.lblHistoricalIndex.Size = New System.Drawing.Size(170, 20)
        Me.lblHistoricalIndex.Text = "Historical Index (OleDb)"
        '
        'txtHistoricalIndex
        '
        Me.txtHistoricalIndex.Location = New System.Drawing.Point(190, 64)
        Me.txtHistoricalIndex.Size = New System.Drawing.Size(560, 20)
        '
        'lblSrcImages
        '
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 93)
        Me.lblSrcImages.Size = New System.Drawing.Size(170, 20)
        Me.lblSrcImages.Text = "Source images folder"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(190, 90)
        Me.txtSrcImages.Size = New System.Drawing.Size(560, 20)
        '
        'grpImages
        '
        Me.grpImages.Controls.Add(Me.radCopy)
        Me.grpImages.Controls.Add(Me.radCopySkip)
        Me.grpImages.Controls.Add(Me.radMove)
        Me.grpImages.Location = New System.Drawing.Point(12, 118)
        Me.grpImages.Size = New System.Drawing.Size(360, 45)
        Me.grpImages.Text = "Images"
        '
        'radCopy
        '
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(10, 17)
        Me.radCopy.Size = New System.Drawing.Size(70, 22)
        Me.radCopy.Text = "Copy"
        '
        'radCopySkip
        '
        Me.radCopySkip.Location = New System.Drawing.Point(90, 17)
        Me.radCopySkip.Size = New System.Drawing.Size(170, 22)
        Me.radCopySkip.Text = "Copy, skip existing"
        '
        'radMove
        '
        Me.radMove.Location = New System.Drawing.Point(270, 17)
        Me.radMove.Size = New System.Drawing.Size(80, 22)
        Me.radMove.Text = "Move"
        '
        'grpDocs
        '
        Me.grpDocs.Controls.Add(Me.radAddDocs)
        Me.grpDocs.Controls.Add(Me.radUpdateDocs)
        Me.grpDocs.Location = New System.Drawing.Point(390, 118)
        Me.grpDocs.Size = New System.Drawing.Size(360, 45)
        Me.grpDocs.Text = "Real Property documents"
        '
        'radAddDocs
        '
        Me.radAddDocs.Checked = True
        Me.radAddDocs.Location = New System.Drawing.Point(10, 17)
        Me.radAddDocs.Size = New System.Drawing.Size(130, 22)
        Me.radAddDocs.Text = "Add records"
        '
        'radUpdateDocs
        '
        Me.radUpdateDocs.Location = New System.Drawing.Point(150, 17)
        Me.radUpdateDocs.Size = New System.Drawing.Size(150, 22)
        Me.radUpdateDocs.Text = "Update records"
        '
        'lblDepartments
        '
        Me.lblDepartments.Location = New System.Drawing.Point(12, 175)
        Me.lblDepartments.Size = New System.Drawing.Size(170, 20)
        Me.lblDepartments.Text = "Department"
        '
        'cboDepartments
        '
        Me.cboDepartments.Location = New System.Drawing.Point(190, 172)
        Me.cboDepartments.Size = New System.Drawing.Size(240, 21)
        '
        'chkDataTable
        '
        Me.chkDataTable.Location = New System.Drawing.Point(450, 172)
        Me.chkDataTable.Size = New System.Drawing.Size(300, 22)
        Me.chkDataTable.Text = "Load source tables to count rows"
        '
        'pnlSections
        '
        Me.pnlSections.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlSections.Location = New System.Drawing.Point(12, 204)
        Me.pnlSections.Size = New System.Drawing.Size(738, 165)
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(12, 378)
        Me.btnConvert.Size = New System.Drawing.Size(100, 26)
        Me.btnConvert.Text = "Convert"
        '
        'CheckBoxCancel
        '
        Me.CheckBoxCancel.Location = New System.Drawing.Point(125, 380)
        Me.CheckBoxCancel.Size = New System.Drawing.Size(80, 22)
        Me.CheckBoxCancel.Text = "Cancel"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(215, 383)
        Me.lblStatus.Size = New System.Drawing.Size(300, 20)
        '
        'pbStatus
        '
        Me.pbStatus.Location = New System.Drawing.Point(520, 380)
        Me.pbStatus.Size = New System.Drawing.Size(230, 22)
        '
        'lstLog
        '
        Me.lstLog.HorizontalScrollbar = True
        Me.lstLog.Location = New System.Drawing.Point(12, 412)
        Me.lstLog.Size = New System.Drawing.Size(738, 160)
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(762, 584)
        Me.Controls.Add(Me.lblSource)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.lblDestination)
        Me.Controls.Add(Me.txtDestination)
        Me.Controls.Add(Me.lblHistoricalIndex)
        Me.Controls.Add(Me.txtHistoricalIndex)
        Me.Controls.Add(Me.lblSrcImages)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.grpImages)
        Me.Controls.Add(Me.grpDocs)
        Me.Controls.Add(Me.lblDepartments)
        Me.Controls.Add(Me.cboDepartments)
        Me.Controls.Add(Me.chkDataTable)
        Me.Controls.Add(Me.pnlSections)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.CheckBoxCancel)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pbStatus)
        Me.Controls.Add(Me.lstLog)
        Me.Text = "Records conversion"
        Me.grpImages.ResumeLayout(False)
        Me.grpDocs.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents lblDestination As System.Windows.Forms.Label
    Friend WithEvents txtDestination As System.Windows.Forms.TextBox
    Friend WithEvents lblHistoricalIndex As System.Windows.Forms.Label
    Friend WithEvents txtHistoricalIndex As System.Windows.Forms.TextBox
    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents grpImages As System.Windows.Forms.GroupBox
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents grpDocs As System.Windows.Forms.GroupBox
    Friend WithEvents radAddDocs As System.Windows.Forms.RadioButton
    Friend WithEvents radUpdateDocs As System.Windows.Forms.RadioButton
    Friend WithEvents lblDepartments As System.Windows.Forms.Label
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents chkDataTable As System.Windows.Forms.CheckBox
    Friend WithEvents pnlSections As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents CheckBoxCancel As System.Windows.Forms.CheckBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pbStatus As System.Windows.Forms.ProgressBar
    Friend WithEvents lstLog As System.Windows.Forms.ListBox

End Class
