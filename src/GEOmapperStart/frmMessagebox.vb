''' <summary>
''' Meldet, dass GEOmapper Start seine Ordner im Programmordner nicht anlegen kann.
''' </summary>
Public Class frmMessagebox

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Close()
    End Sub
End Class
