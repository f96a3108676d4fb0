Imports UCClient

''' <summary>
''' The configuration dialog that Configure shows: OK takes the control's values into
''' ConfigTemp, Cancel leaves ConfigTemp as it was.
''' </summary>
Public Class frmConfig

    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo EH
        ConfigControl1.SetValues(ConfigTemp)
        Exit Sub
EH:
        DealError(Err.Description & " @ frmConfig_Load")
        Resume Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        On Error GoTo EH
        ConfigTemp = ConfigControl1.GetValues()
        Me.Close()
        Exit Sub
EH:
        DealError(Err.Description & " @ frmConfig_OK")
        Resume Next
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
