Imports UCClient

''' <summary>
''' The contact window that DoAction opens: it shows the contact's fields, from Packet or, where
''' only Id is given, from the device's address book, and Save stores them through the device.
''' </summary>
Public Class frmContact
    Inherits System.Windows.Forms.Form

    Public m_Translate As Translation = Nothing
    Public m_device As Device = Nothing
    ''' <summary>
    ''' Id and Packet are set by the caller before the form is shown, and Load reads them; an empty
    ''' Id with an empty Packet gives a blank contact.
    ''' </summary>
    Public Id As String = ""
    Public Packet As dbPacket = Nothing

    ' The packet path of each field; the text box is named "txt" and the path's last part.
    Private ReadOnly m_Fields As New Dictionary(Of String, TextBox)
    Private WithEvents btnSave As New Button
    Private WithEvents btnCancel As New Button

    Public Sub New()
        ' sPaths and sLabels are paired by index, so an entry added to one needs one at the same
        ' place in the other; the layout below is sized from sPaths.Length.
        Dim sPaths As String() = {"Contact", "Company", "Telephone\Phone1", "Telephone\Phone2", "Telephone\Phone3", "Address\Main\Street", "Address\Main\Town", "Address\Main\PostalCode", "Email", "Web", "Notes"}
        Dim sLabels As String() = {"Name:", "Company:", "Telephone 1:", "Telephone 2:", "Telephone 3:", "Street:", "Town:", "Postal code:", "E-mail:", "Web:", "Notes:"}
        Me.Font = New Font("Segoe UI", 9.0!)
        Me.Text = "Contact"
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Each field takes a 28-pixel row and 52 pixels are left for the buttons, so 11 fields
        ' give a client height of 28*11+52 = 360.
        Me.ClientSize = New Size(384, 28 * sPaths.Length + 52)
        For i As Integer = 0 To sPaths.Length - 1
            Me.Controls.Add(New Label With {.Text = sLabels(i), .Location = New Point(12, 15 + 28 * i), .AutoSize = True})
            ' InStrRev finds the last "\": for "Address\Main\Town" it is 13, so Mid starts at 14
            ' and the box is named "txtTown"; a path with no "\" gives 0, so the whole path is
            ' kept, as in "txtContact".
            Dim txtField As New TextBox With {.Name = "txt" & Mid(sPaths(i), InStrRev(sPaths(i), "\") + 1), .Location = New Point(110, 12 + 28 * i), .Size = New Size(262, 23)}
            m_Fields(sPaths(i)) = txtField
            Me.Controls.Add(txtField)
        Next
        btnSave.Text = "&Save"
        btnSave.Location = New Point(216, 28 * sPaths.Length + 18)
        btnCancel.Text = "Cancel"
        btnCancel.Location = New Point(297, 28 * sPaths.Length + 18)
        Me.Controls.Add(btnSave)
        Me.Controls.Add(btnCancel)
        Me.AcceptButton = btnSave
        Me.CancelButton = btnCancel
    End Sub

    Private Sub frmContact_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo EH
        If Not (m_Translate Is Nothing) Then m_Translate.TranslateComponent(Me)
        ' The device is asked for the contact only when no filled Packet was given and an Id was;
        ' if that call fails, Resume Next goes on to the next line, which then makes an empty
        ' packet.
        If (Packet Is Nothing OrElse Packet.Count = 0) AndAlso Len(Id) > 0 Then Packet = m_device.GetContactData("Contact", Id).Packet
        If Packet Is Nothing Then Packet = New dbPacket("Contact")
        For Each sPath As String In m_Fields.Keys
            m_Fields(sPath).Text = Packet.Value(sPath)
        Next
        Exit Sub
EH:
        DealError(Err.Description & " @ frmContact_Load")
        Resume Next
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        On Error GoTo EH
        ' The edited values are written into the clone, so Packet itself gets no assignment here,
        ' even when Save fails.
        Dim xValues As dbPacket = Packet.Clone("Contact")
        For Each sPath As String In m_Fields.Keys
            xValues.Value(sPath) = m_Fields(sPath).Text
        Next
        Dim xResult As dbResult = m_device.Save("Contact", Id, xValues)
        If xResult.Success Then
            Me.Close()
        Else
            ' On failure the form stays open, so the user can correct the fields and press Save
            ' again.
            MsgBox(xResult.Value("Errors\Error"), vbExclamation, Me.Text)
        End If
        Exit Sub
EH:
        DealError(Err.Description & " @ frmContact_Save")
        Resume Next
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
