Imports GEOmapper_Start.IXRITRA.Dateisystem
Imports GEOmapper_Start.Klassen

Partial Module Funktionen

    ''' <summary>
    ''' Die Meldungen des Launchers. Die mit properties erscheinen über das Statusfenster.
    ''' </summary>
    Public Class UI

        ''' <summary>
        ''' Zeigt die Meldung im Statusfenster. Die Werte von Windows Forms, die hier übergeben
        ''' werden, haben dieselben Nummern wie die von WPF.
        ''' </summary>
        Private Shared Function Zeige(properties As IPropertyProvider, text As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional image As MessageBoxIcon = MessageBoxIcon.Information) As DialogResult
            Return CType(properties.StatusAnzeige.ShowMessagebox(New MessageBoxContent With {
                                                                 .Message = text,
                                                                 .Title = "GEOmapper Start",
                                                                 .Buttons = CType(buttons, System.Windows.MessageBoxButton),
                                                                 .Image = CType(image, System.Windows.MessageBoxImage)}), DialogResult)
        End Function

        Public Shared Function IsGEOmapperLokalInstalliertMitMeldung(properties As IPropertyProvider) As Boolean
            If FileSystem.GetGeomapperExe() IsNot Nothing Then Return True
            Zeige(properties, "GEOmapper ist auf diesem Rechner nicht installiert.", image:=MessageBoxIcon.Warning)
            Return False
        End Function

        Public Shared Sub ShowException(properties As IPropertyProvider, ex As Exception)
            Zeige(properties, "Beim Start von GEOmapper ist ein Fehler aufgetreten:" & vbNewLine & vbNewLine & ex.Message, image:=MessageBoxIcon.Error)
        End Sub

        Public Shared Sub ShowRegExError(properties As IPropertyProvider, ex As Exception)
            Zeige(properties, "Der Registrierungsschlüssel für GEOmapper konnte nicht gesetzt werden:" & vbNewLine & vbNewLine & ex.Message, image:=MessageBoxIcon.Error)
        End Sub

        Public Shared Function AllowPotentiallySlowUpdates(properties As IPropertyProvider) As Boolean
            Return Zeige(properties, "Es gibt neue GEOmapper-Dateien. Sie sind über VPN verbunden, die Aktualisierung kann daher lange dauern." & vbNewLine &
                                     "Jetzt aktualisieren?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End Function

        Public Shared Function ShowGEOmapperStartUpdateVorhanden(properties As IPropertyProvider) As DialogResult
            Return Zeige(properties, "Eine neue Version von GEOmapper Start ist verfügbar. Jetzt aktualisieren?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        End Function

        Public Shared Function ShowConfigUpdateAvailable(properties As IPropertyProvider) As DialogResult
            Return Zeige(properties, "Neue GEOmapper-Konfigurationen sind verfügbar. Jetzt herunterladen?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        End Function

        Public Shared Sub ShowGEOmapperStartKonnteNichtAktualisiertWerden(properties As IPropertyProvider)
            Zeige(properties, "GEOmapper Start konnte nicht aktualisiert werden, weil die Datei in Benutzung ist.", image:=MessageBoxIcon.Warning)
        End Sub

        Public Shared Sub ShowAccessErrorKonfigurationenInstallieren(properties As IPropertyProvider)
            Zeige(properties, "Die GEOmapper-Konfigurationen konnten nicht installiert werden: kein Schreibzugriff.", image:=MessageBoxIcon.Error)
        End Sub

        Public Shared Sub ShowRmLockWarning(properties As IPropertyProvider, rmLOCK As RMlock)
            Dim info = rmLOCK.GetLockInfo()
            Zeige(properties, $"Das Projekt {info.dateiName} ist bereits geöffnet von {info.benutzerName} seit {info.geöffnetSeit}.", image:=MessageBoxIcon.Warning)
        End Sub

        Public Shared Sub ShowGsUseWarnung(properties As IPropertyProvider, use As UseDatei)
            Dim info = use.GetUseInfo()
            Zeige(properties, $"Das Projekt ist bereits über GEOmapper Start geöffnet von {info.ElementAtOrDefault(0)} seit {info.ElementAtOrDefault(1)}.", image:=MessageBoxIcon.Warning)
        End Sub

        Public Shared Sub ShowAccessErrorParseGroupsIni(ex As Exception, iniPath As String)
            ZeigeZugriffsfehler(ex.Message & vbNewLine & vbNewLine & "Die Gruppen-Datei konnte nicht gelesen werden:" & vbNewLine & iniPath)
        End Sub

        Public Shared Sub ShowAccessErrorRead(iniPath As String)
            ZeigeZugriffsfehler("Kein Zugriff auf die Datei:" & vbNewLine & iniPath)
        End Sub

        Private Shared Sub ZeigeZugriffsfehler(text As String)
            If Not My.Settings.ShowAccessViolationError Then Return
            Using frm As New frmAccessViolation(text)
                frm.ShowDialog()
            End Using
        End Sub
    End Class

End Module
