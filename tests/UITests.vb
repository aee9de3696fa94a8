Imports System.Windows.Forms

Public Class UITests

    <Fact>
    Public Sub ZugriffsfehlerLässtSichAbschalten()
        Dim einstellungen = GEOmapper_Start.My.MySettings.Default
        ' Enabled first so that the dialog is shown on the first call.
        einstellungen.ShowAccessViolationError = True
        Dim angezeigt As String = Nothing
        ' ShowAccessErrorRead blocks in a modal dialog; this timer ticks in that dialog's message
        ' loop, records its text, checks the opt-out box and closes it.
        Using klicker As New Timer With {.Interval = 100}
            AddHandler klicker.Tick, Sub()
                                         For Each dialog In Application.OpenForms.OfType(Of frmAccessViolation).ToList()
                                             angezeigt = dialog.RichTextBox1.Text
                                             dialog.cbNicht.Checked = True
                                             dialog.btnOK.PerformClick()
                                             dialog.Close()
                                         Next
                                     End Sub
            klicker.Start()

            Funktionen.UI.ShowAccessErrorRead("/netz/Favoriten/Favoriten Gruppen.ini")
            ' The dialog must name the path, and the checked box must have switched the setting
            ' off.
            Assert.Contains("/netz/Favoriten/Favoriten Gruppen.ini", angezeigt)
            Assert.False(einstellungen.ShowAccessViolationError)

            angezeigt = Nothing
            Funktionen.UI.ShowAccessErrorRead("/netz/Favoriten/Favoriten Gruppen.ini")
            ' DoEvents lets a pending timer tick run, so a dialog shown despite the setting would
            ' have set angezeigt.
            Application.DoEvents()
            Assert.Null(angezeigt)
        End Using
    End Sub

End Class
