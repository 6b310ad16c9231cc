<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Options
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
        Me.chkSaveWhileOnGround = New System.Windows.Forms.CheckBox
        Me.lblSaveInterval = New System.Windows.Forms.Label
        Me.nudSaveInterval = New System.Windows.Forms.NumericUpDown
        Me.lblMaxNumberOfSaves = New System.Windows.Forms.Label
        Me.nudMaxNumberOfSaves = New System.Windows.Forms.NumericUpDown
        Me.chkLoggingEnabled = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        CType(Me.nudSaveInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxNumberOfSaves, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkSaveWhileOnGround
        '
        Me.chkSaveWhileOnGround.Location = New System.Drawing.Point(12, 12)
        Me.chkSaveWhileOnGround.Name = "chkSaveWhileOnGround"
        Me.chkSaveWhileOnGround.Size = New System.Drawing.Size(260, 20)
        Me.chkSaveWhileOnGround.Text = "Save while on the ground"
        '
        'lblSaveInterval
        '
        Me.lblSaveInterval.Location = New System.Drawing.Point(12, 44)
        Me.lblSaveInterval.Name = "lblSaveInterval"
        Me.lblSaveInterval.Size = New System.Drawing.Size(180, 20)
        Me.lblSaveInterval.Text = "Save interval (minutes)"
        '
        'nudSaveInterval
        '
        Me.nudSaveInterval.Location = New System.Drawing.Point(200, 42)
        Me.nudSaveInterval.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        Me.nudSaveInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudSaveInterval.Name = "nudSaveInterval"
        Me.nudSaveInterval.Size = New System.Drawing.Size(72, 20)
        Me.nudSaveInterval.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'lblMaxNumberOfSaves
        '
        Me.lblMaxNumberOfSaves.Location = New System.Drawing.Point(12, 74)
        Me.lblMaxNumberOfSaves.Name = "lblMaxNumberOfSaves"
        Me.lblMaxNumberOfSaves.Size = New System.Drawing.Size(180, 20)
        Me.lblMaxNumberOfSaves.Text = "Maximum number of saves"
        '
        'nudMaxNumberOfSaves
        '
        Me.nudMaxNumberOfSaves.Location = New System.Drawing.Point(200, 72)
        Me.nudMaxNumberOfSaves.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudMaxNumberOfSaves.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxNumberOfSaves.Name = "nudMaxNumberOfSaves"
        Me.nudMaxNumberOfSaves.Size = New System.Drawing.Size(72, 20)
        Me.nudMaxNumberOfSaves.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'chkLoggingEnabled
        '
        Me.chkLoggingEnabled.Location = New System.Drawing.Point(12, 104)
        Me.chkLoggingEnabled.Name = "chkLoggingEnabled"
        Me.chkLoggingEnabled.Size = New System.Drawing.Size(260, 20)
        Me.chkLoggingEnabled.Text = "Logging enabled"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(116, 140)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(197, 140)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        '
        'Options
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 175)
        Me.Controls.Add(Me.chkSaveWhileOnGround)
        Me.Controls.Add(Me.lblSaveInterval)
        Me.Controls.Add(Me.nudSaveInterval)
        Me.Controls.Add(Me.lblMaxNumberOfSaves)
        Me.Controls.Add(Me.nudMaxNumberOfSaves)
        Me.Controls.Add(Me.chkLoggingEnabled)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Options"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FSXSave Options"
        CType(Me.nudSaveInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxNumberOfSaves, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkSaveWhileOnGround As System.Windows.Forms.CheckBox
    Friend WithEvents lblSaveInterval As System.Windows.Forms.Label
    Friend WithEvents nudSaveInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMaxNumberOfSaves As System.Windows.Forms.Label
    Friend WithEvents nudMaxNumberOfSaves As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkLoggingEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
