Public Class Options

    Private Sub Options_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The running FSXSave_Form's values; SaveInterval is read in milliseconds and shown in minutes
        chkSaveWhileOnGround.Checked = FSXSave_Form.SaveWhileOnGround
        nudSaveInterval.Value = FSXSave_Form.SaveInterval \ 60000
        nudMaxNumberOfSaves.Value = FSXSave_Form.MaxNumberOfSaves
        chkLoggingEnabled.Checked = FSXSave_Form.LoggingEnabled
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The properties check the ranges and save My.Settings; SaveInterval is set in minutes
        FSXSave_Form.SaveWhileOnGround = chkSaveWhileOnGround.Checked
        FSXSave_Form.SaveInterval = CInt(nudSaveInterval.Value)
        FSXSave_Form.MaxNumberOfSaves = CInt(nudMaxNumberOfSaves.Value)
        FSXSave_Form.LoggingEnabled = chkLoggingEnabled.Checked

        ' Apply the new interval to the running timer
        FSXSave_Form.tmrFSXSave.Interval = FSXSave_Form.SaveInterval

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
