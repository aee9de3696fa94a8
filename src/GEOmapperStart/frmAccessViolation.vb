Public Class frmAccessViolation
    Public Sub New(content As String, Optional useCheckbox As Boolean = True)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        RichTextBox1.Text = content
        Icon = My.Resources.GEOmapper_App_Icon
        cbNicht.Visible = useCheckbox
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Visible is checked so a dialog created without the checkbox can never turn the message
        ' off.
        If cbNicht.Visible AndAlso cbNicht.Checked Then
            My.Settings.ShowAccessViolationError = False
            My.Settings.Save()

        End If
        Close()
    End Sub
End Class
