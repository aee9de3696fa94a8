''' <summary>
''' Decides at startup whether the start executable should be replaced, and carries out the
''' replacement through relaunched processes. StartUpdateRoutine branches on whether a file exists
''' at properties.UpdateFilePath. If there is none, it checks the online version list, may download
''' a newer executable to that path, then launches it elevated and ends the application. If the file
''' exists, an elevated process in update mode copies it over GEOmapperStartExePfad and relaunches,
''' while a normal run deletes the leftover file. restartMode is the state handed to
''' Funktionen.KillApplication, and BestandsDateiIstBlockiertRoutine is the only code here that
''' changes it.
''' </summary>
Public Class ExeUpdateManager
    Public Enum eRestartMode
        [Default] = 0
        AdminNeustart = 1
        GEOmapperStartEXEUpdateDurchführen_Update = 2
        GEOmapperStartEXEUpdateDurchführen_Exe = 3
    End Enum

    Public Shared Instanz As ExeUpdateManager
    ''' <summary>
    ''' Passed to Funktionen.KillApplication when this process ends after starting another;
    ''' BestandsDateiIstBlockiertRoutine resets it to Default before that happens.
    ''' </summary>
    Public restartMode As eRestartMode = eRestartMode.Default

    Private Property WebServiceProvider As IWebServiceProvider
    Private Property properties As IPropertyProvider
    Private Property logger As ILogger

    ''' <summary>
    ''' Every routine reads paths, versions and flags from properties and calls logger unguarded, so
    ''' neither may be Nothing.
    ''' </summary>
    Sub New(webServiceProvider As IWebServiceProvider, properties As IPropertyProvider, logger As ILogger)
        Me.WebServiceProvider = webServiceProvider
        Me.properties = properties
        Me.logger = logger
    End Sub

    ''' <summary>
    ''' Entry point: whether the update file exists is the only thing that selects between the
    ''' download branch and the install-or-cleanup branch.
    ''' </summary>
    Public Sub StartUpdateRoutine()


        ' Try/Finally pairs TraceStart with TraceStop even on the early Return or an exception;
        ' each routine below follows the same pattern.
        Try
            logger.TraceStart()

            logger.Debug("Update Schritt: #01, #09, #17, #21")
            If IO.File.Exists(properties.UpdateFilePath) = False Then
                logger.Debug("Update Schritt: #02, #10")
                UpdateFileDoesNotExistMode()
                Return
            Else
                '##################################################################################################
                '######### Update-Modus
                '##################################################################################################
                logger.Debug("Update Schritt: #18, #22")
                UpdateFileExistsMode()
            End If

        Finally
            logger.TraceStop()

        End Try

    End Sub

    Private Sub UpdateFileExistsMode()

        logger.Debug("Update Schritt: #18, #22")

        Try
            logger.TraceStart()
            ' Only an elevated process acts on an existing update file; a non-admin run returns
            ' and leaves the file untouched.
            If Not properties.IsAdmin Then Return

            Dim StartExeVersion = properties.StartExeVersion
            ' True only when the update is strictly newer; equal versions give False, so update
            ' mode relaunches without copying.
            Dim UpdateIstAktueller = properties.UpdateVersion > StartExeVersion

            ' In update mode this process is the elevated helper: it replaces or relaunches the
            ' start executable, then ends itself through KillApplication.
            If properties.IsUpdateMode Then
                '##################################################################################################
                '######### Update-Modus
                '##################################################################################################
                logger.Debug("Update Schritt: #19, #20")
                UpdateModusRoutine(properties.GEOmapperStartExePfad, UpdateIstAktueller)
                Funktionen.KillApplication(restartMode)
                Return
            End If

            '##################################################################################################
            '######### Ende
            '##################################################################################################
            logger.Debug("Update Schritt: #23")
            ' Without the delete switch, a still-newer update file means the replacement did not
            ' take place, so the update file is launched elevated again instead of being deleted.
            Dim deleteUpdate = Funktionen.GetCommandLine.Contains(Konstanten.cmdDeleteUpdate)
            If Not deleteUpdate AndAlso UpdateIstAktueller Then
                logger.Debug("Update Schritt: Hier sollten wir nicht sein. Irgendwo gab es probleme. | deleteUpdate: {0}; UpdateIstAktueller: {1}", deleteUpdate, UpdateIstAktueller)
                GEOmapperStartEXEUpdateDurchführen(properties.UpdateFilePath)
                Return
            End If

            logger.Debug("Update Schritt: #24 ENDE")

            '########################################################################################################################
            '########################################################################################################################
            '########################################################################################################################
            Threading.Thread.Sleep(2500)
            '########################################################################################################################
            '########################################################################################################################
            '########################################################################################################################
            Task.Run(Sub()
                         ' Retries until the file is gone, swallowing errors such as access
                         ' denials while it is still in use; Wait(5000) stops blocking after five
                         ' seconds, but the loop keeps running in the background if deletion keeps
                         ' failing.
                         Do While System.IO.File.Exists(properties.UpdateFilePath)
                             Try
                                 System.IO.File.Delete(properties.UpdateFilePath)

                             Catch ex As Exception

                             End Try
                         Loop
                     End Sub).Wait(5000)

        Finally
            logger.TraceStop()

        End Try

    End Sub

    Private Sub UpdateFileDoesNotExistMode()
        logger.Debug("Update Schritt: #03, #11")
        Try
            logger.TraceStart()
            logger.Debug("Update Schritt: #04, #12")

            ' The check may download a newer executable to UpdateFilePath, which the test below
            ' picks up.
            PrüfenObEXEUpdateVerfügbar(properties.LetztesEXEUpdatePath)

            ' Only a freshly downloaded file triggers the elevated launch and the end of this
            ' process; otherwise startup simply continues.
            If IO.File.Exists(properties.UpdateFilePath) Then
                logger.Debug("Update Schritt: #15, #16")
                GEOmapperStartEXEUpdateDurchführen(properties.UpdateFilePath)
                Funktionen.KillApplication(restartMode)
                Return
            End If

        Finally
            logger.TraceStop()

        End Try

    End Sub

    Private Sub UpdateModusRoutine(bestandsDatei As String, UpdateIstAktueller As Boolean)
        logger.Debug("Update Schritt: #20")
        ' A locked executable cannot be overwritten, so the user is told and the old file is
        ' relaunched. Otherwise it is replaced when the update is newer, and it is relaunched
        ' elevated either way.
        If Funktionen.FileSystem.IstDateiInBenutzung(bestandsDatei) Then
            logger.Debug("Update Schritt: #21.a")
            BestandsDateiIstBlockiertRoutine(bestandsDatei)
            Return
        ElseIf UpdateIstAktueller Then
            logger.Debug("Update Schritt: #21.b")
            ' Delete comes first because File.Copy without the overwrite flag throws when the
            ' target exists.
            IO.File.Delete(bestandsDatei)
            IO.File.Copy(properties.UpdateFilePath, bestandsDatei)
        Else
            logger.Debug("Update Schritt: Warum auch immer, ist das Update nicht neuer.")
        End If

        GEOmapperStartEXEUpdateDurchführen(bestandsDatei)
    End Sub

    Private Sub BestandsDateiIstBlockiertRoutine(bestandsDatei As String)
        '#### Aktuell wird keine Updatedatei vorhanden sein.  
        '#### Wenn Update-Datei doch vorhanden, dann sind wir im Modus "Update-Datei Vorhanden"
        '#### Wir starten immer mit Admin-Rechten, deshalb kein Check, ob Admin-Rechte vorhanden sind
        Funktionen.UI.ShowGEOmapperStartKonnteNichtAktualisiertWerden(properties)
        Funktionen.FileSystem.createUpdateNote(properties.LetztesEXEUpdatePath)
        Dim gs As Process = New Process
        gs.StartInfo.FileName = bestandsDatei
        ' The appended cmdDeleteUpdate makes the relaunched instance take the cleanup path in
        ' UpdateFileExistsMode, rather than launching the update file again.
        gs.StartInfo.Arguments = Funktionen.GetCommandLineBereinigt(Funktionen.GetCommandLine) & " " & Konstanten.cmdDeleteUpdate
        gs.Start()
        ' Read by KillApplication after control returns through UpdateModusRoutine to
        ' UpdateFileExistsMode.
        Me.restartMode = eRestartMode.Default
    End Sub

    Private Sub GEOmapperStartEXEUpdateDurchführen(NeueStartEXE As String)

        Try
            logger.TraceStart()

            ' The runas verb asks the shell for elevation; the current command line is forwarded
            ' only when this process received arguments.
            If My.Application.CommandLineArgs.ToArray.Length <> 0 Then
                '### Update
                Process.Start(New ProcessStartInfo With {
                                                        .FileName = NeueStartEXE,
                                                        .Verb = "runas",
                                                        .Arguments = Funktionen.GetCommandLine()
                                                        })
            Else
                Process.Start(New ProcessStartInfo With {
                                                        .FileName = NeueStartEXE,
                                                        .Verb = "runas"
                                                        })
            End If

        Finally
            logger.TraceStop()

        End Try

    End Sub

    Private Sub PrüfenObEXEUpdateVerfügbar(ByVal Path_LetztesEXEUpdate As String)
        logger.Debug("Update Schritt: #04, #12")
        Try
            logger.TraceStart()

            If Not Funktionen.UpdateCheckNecessary(Path_LetztesEXEUpdate) Then
                logger.Debug("StartExe wurde bereits aktualisiert.")
                Return
            End If

            ' No separators are inserted, so Protokoll, Host and StartExeVersionsdatei must
            ' already join into a valid URL.
            Dim OnlineVERDatei As String = String.Format("{0}{1}{2}", WebServiceProvider.Protokoll, WebServiceProvider.Host, WebServiceProvider.StartExeVersionsdatei)
            ' Lines whose version is not newer than StartExeVersion are skipped; every newer line
            ' downloads the same StartExeDatei to UpdateFilePath, overwriting any earlier
            ' download.
            For Each line In Funktionen.GetOnlineVerDateiLines(OnlineVERDatei)
                Dim hb = Klassen.HB.Parse(line, logger)
                If Not Funktionen.IstHbVersionAktueller(hb, properties.StartExeVersion) Then
                    logger.Debug("StartExe ist Aktuell")
                    Continue For
                End If

                Dim uri As Uri = New Uri(String.Format("{0}{1}{2}", WebServiceProvider.Protokoll, WebServiceProvider.Host, WebServiceProvider.StartExeDatei))
                If properties.IsUpdateMode = False Then

                    logger.Debug("Update Schritt: #05")

                    Dim Update As Boolean
                    ' Silent mode counts as consent; otherwise only a Yes from the dialog does.
                    If properties.IsSilentMode() = True Then
                        Update = True
                    Else
                        logger.Debug("Update Schritt: #06")
                        Update = (Funktionen.UI.ShowGEOmapperStartUpdateVorhanden(properties) = DialogResult.Yes)
                    End If

                    If Update Then
                        logger.Debug("Update Schritt: #07, #08, #13")
                        ' AdminNeustartRoutine runs with the silent switch before the download,
                        ' and processing then moves on to the next line.
                        Funktionen.AdminNeustartRoutine(properties, logger, Konstanten.cmdSilent)

                        Funktionen.DownloadFileTo(uri, properties.UpdateFilePath)
                        Continue For
                    End If

                    '### Aktueller Workflow: #14
                    '### Wir gehen davon aus, dass der User nicht updaten will.
                    Funktionen.FileSystem.createUpdateNote(Path_LetztesEXEUpdate)
                    ' On refusal the note is written and no further lines are examined, so nothing
                    ' is downloaded.
                    Return
                End If

                ' In update mode no prompt is shown and the newer file is downloaded directly.
                Funktionen.DownloadFileTo(uri, properties.UpdateFilePath)
            Next
        Finally
            ' The note is written on every exit, including the early return, a refusal, a
            ' completed loop and exceptions.
            Funktionen.FileSystem.createUpdateNote(Path_LetztesEXEUpdate)
            logger.TraceStop()

        End Try

    End Sub

End Class
