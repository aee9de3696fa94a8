Imports System.IO
Imports GEOmapper_Start.IXRITRA.Dateisystem
Imports GEOmapper_Start.Klassen
Imports Serilog

''' <summary>
''' Decides which network configuration executables are out of date and downloads them after the
''' user agrees. It also runs updated configuration installers on a distributor machine. A marker
''' file in the temp folder carries the list of pending downloads from one run to the next.
''' </summary>
Public Class KonfigUpdateManager
    Public Shared Instanz As KonfigUpdateManager

    ''' <summary>
    ''' When this file exists, each of its lines is a configuration exe name still waiting to be
    ''' downloaded, and the user has already agreed to it.
    ''' </summary>
    Public Const makeUpdateFilename = "GEOmapperConfigUpdaten.txt"

    Private _WebServiceProvider As IWebServiceProvider
    Private properties As IPropertyProvider
    Private logger As ILogger
    Private makeUpdateFile As String

    Public Sub New(webServiceProvider As IWebServiceProvider, properties As IPropertyProvider, logger As ILogger)
        _WebServiceProvider = webServiceProvider
        Me.properties = properties
        Me.logger = logger

        makeUpdateFile = Path.Combine(properties.TempPath, makeUpdateFilename)
    End Sub

    ''' <summary>
    ''' When the marker file exists, its lines are downloaded straight away, without the date check,
    ''' the version comparison or the prompt. Otherwise the online version list is compared with the
    ''' local exes, and the user is asked before anything is downloaded.
    ''' </summary>
    Public Sub UpdateNetworkConfigs()
        'Super Mega Update

        Try
            logger.TraceStart("UpdateNetworkConfigs")

            Dim getUpdateConfigsFromFile As Boolean = File.Exists(makeUpdateFile)
            Dim configsForUpdate As New List(Of String)

            If getUpdateConfigsFromFile Then

                logger.Debug("getUpdateConfigsFromFile")

                configsForUpdate = File.ReadAllLines(makeUpdateFile).ToList()
            Else
                If Not UpdateCheckNecessary(properties.LetztesKonfigUpdatePath) Then
                    logger.Debug("Wurde bereits aktualisiert")
                    Exit Sub
                End If

                Dim KonfigExeVersions = Directory.GetFiles(properties.KonfigOrdner, "*.exe", SearchOption.TopDirectoryOnly)

                If Not KonfigExeVersions.Any Then
                    'es gibts noch keine konfigs
                    logger.Debug("Keine Konfigs vorhanden. Ende.")
                    Exit Sub
                End If

                ' The URL is Protokoll, Host and KonfigExenVersionsdatei joined with no separator.
                ' Each returned line becomes one HB entry.
                Dim hblist = GetOnlineVerDateiLines($"{_WebServiceProvider.Protokoll}{_WebServiceProvider.Host}{_WebServiceProvider.KonfigExenVersionsdatei}").
                                        Select(Function(x) HB.Parse(x, logger))

                For Each hb In hblist
                    For Each cPath In KonfigExeVersions
                        Dim cName = Path.GetFileName(cPath)
                        If hb.FileName = cName Then
                            ' Version.Parse throws on a ProductVersion that is not a dotted
                            ' version, and Try has no Catch, so the whole update run ends. A name
                            ' listed twice online is added twice.
                            If IstHbVersionAktueller(hb, Version.Parse(FileVersionInfo.GetVersionInfo(cPath).ProductVersion)) Then
                                configsForUpdate.Add(cName)
                            End If
                        End If
                    Next
                Next

                ' Nothing newer: the check stamp is written, so no download and no prompt happen
                ' in this run.
                If Not configsForUpdate.Any Then
                    SetCheckedForUpdate()
                    Exit Sub
                End If
            End If

            If Not getUpdateConfigsFromFile Then
                If UI.ShowConfigUpdateAvailable(properties) = DialogResult.Yes Then

                    ' The list is saved before AdminNeustartRoutine runs. If this run never
                    ' reaches DownloadAll, a later call finds the marker and downloads the same
                    ' names without asking again.
                    File.WriteAllLines(makeUpdateFile, configsForUpdate)

                    AdminNeustartRoutine(properties, logger, "")

                    DownloadAll(configsForUpdate)
                Else
                    ' Declining also writes the stamp and removes any marker, so the offer is not
                    ' repeated in this run's cycle.
                    SetCheckedForUpdate()
                    Exit Sub
                End If
            Else
                DownloadAll(configsForUpdate)
            End If

            Call SetCheckedForUpdate()

        Finally
            logger.TraceStop("UpdateNetworkConfigs")
        End Try

    End Sub

    ''' <summary>
    ''' Each name is fetched from Protokoll+Host+KonfigExenPfad + "/" + name into KonfigOrdner, and
    ''' the old local file is deleted first. An exception stops the loop and skips
    ''' SetCheckedForUpdate in the caller, so the marker stays and the full list is retried next
    ''' time.
    ''' </summary>
    Private Sub DownloadAll(configsForUpdate As List(Of String))

        Try
            logger.TraceStart("DownloadAll")

            For Each filename In configsForUpdate
                Dim localKonfigWritePath = Path.Combine(properties.KonfigOrdner, filename)

                Dim downloadFrom As New Uri($"{_WebServiceProvider.Protokoll}{_WebServiceProvider.Host}{_WebServiceProvider.KonfigExenPfad}/" & filename)

                If File.Exists(localKonfigWritePath) Then File.Delete(localKonfigWritePath)
                DownloadFileTo(downloadFrom, localKonfigWritePath)
            Next

        Finally
            logger.TraceStop("DownloadAll")
        End Try

    End Sub

    Private Sub SetCheckedForUpdate()

        Try
            logger.TraceStart("SetCheckedForUpdate")

            ' The stamp file holds the current time as text, and its file time is then set to
            ' midnight by the helper.
            File.WriteAllText(properties.LetztesKonfigUpdatePath, CStr(Now))
            Call Funktionen.FileSystem.setFileTimeToMidnight(properties.LetztesKonfigUpdatePath)
            If File.Exists(makeUpdateFile) Then File.Delete(makeUpdateFile)

        Finally
            logger.TraceStop("SetCheckedForUpdate")
        End Try

    End Sub

    ''' <summary>
    ''' Runs only when IstVerteiler is set. For each configuration that needs an update, it runs the
    ''' exe with /silent and waits for it. It then deletes the old local file, if a path is known,
    ''' and writes a version text to the remote entry's localPath.
    ''' </summary>
    Public Sub InstallKonfigWennNeuer()

        Try

            logger.TraceStart("InstallKonfigWennNeuer")

            If Not (properties.IstVerteiler) Then Exit Sub

            For Each toUpdate In UpdateCheck.KonfigsThatNeedUpdates(properties)

                AdminNeustartRoutine(properties, logger, "")
                properties.StatusAnzeige.PushStatus("Aktualisierung der lokalen Konfigurationen")
                logger.StoppUhrStarten("InstallKonfigWennNeuer")

                logger.Debug("Starte Konfig Update: {0}", toUpdate.konfigName)
                'Starte die aktuelle Konfig-Exe Datei zum Update
                Using configUpdate As Process = New System.Diagnostics.Process()

                    configUpdate.StartInfo.FileName = toUpdate.path
                    configUpdate.StartInfo.Arguments = "/silent"
                    configUpdate.Start()
                    configUpdate.WaitForExit()
                End Using

                logger.StoppUhrStoppen("InstallKonfigWennNeuer")

                'Lösche die alte Konfigdatei (Version wird ignoriert, falls local mehrere konfigs)
                If Not (toUpdate.konfigurationLokal.localPath Is Nothing) Then File.Delete(toUpdate.konfigurationLokal.localPath)

                'Schreibe die neue VersionsDatei
                Dim updatedVersionData As String = $"{toUpdate.konfigName} {toUpdate.GetType()} , Version: {toUpdate.konfigurationRemote.version}"
                ' The text is the name, the runtime type name of the entry and the remote version,
                ' separated by spaces and ", Version: ".
                File.WriteAllText(toUpdate.konfigurationRemote.localPath, updatedVersionData)
            Next
        Catch ex As UnauthorizedAccessException
            ' An access denial anywhere in the loop ends the remaining updates and shows a
            ' message. Other exceptions propagate after TraceStop.
            UI.ShowAccessErrorKonfigurationenInstallieren(properties)
        Finally
            logger.TraceStop("InstallKonfigWennNeuer")
        End Try

    End Sub

End Class
