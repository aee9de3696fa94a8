Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports GEOmapper_Start.Klassen

''' <summary>
''' Die Hilfsfunktionen des Launchers: Befehlszeile, Online-Prüfung, Updates, Dateisystem und
''' Meldungen (Funktionen.UI).
''' </summary>
Public Module Funktionen

    ''' <summary>
    ''' Wird von Main gesetzt; die Funktionen dieses Moduls protokollieren darüber.
    ''' </summary>
    Public logger As ILogger

#Region "Befehlszeile"
    ''' <summary>
    ''' Die Argumente dieses Prozesses als eine Zeichenkette, ohne den Programmpfad. Argumente mit
    ''' Leerzeichen stehen in Anführungszeichen.
    ''' </summary>
    Public Function GetCommandLine() As String
        Return String.Join(" ", Environment.GetCommandLineArgs().Skip(1).Select(Function(a) If(a.Contains(" "), """" & a & """", a)))
    End Function

    ''' <summary>
    ''' Die Befehlszeile ohne die eigenen Schalter des Launchers (-KeinDialog, -DeleteUpdate).
    ''' </summary>
    Public Function GetCommandLineBereinigt(cmd As String) As String
        Return cmd.Replace(Konstanten.cmdSilent, "").Replace(Konstanten.cmdDeleteUpdate, "").Trim
    End Function

    ''' <summary>
    ''' Teilt die Befehlszeile in das erste Argument (ohne Anführungszeichen) und den Rest.
    ''' </summary>
    Public Sub ParseCommandLine(cmd As String, ByRef geodb3 As String, ByRef cmdAdditions As String)
        cmd = cmd.Trim
        Dim ende As Integer
        If cmd.StartsWith("""") Then
            ende = cmd.IndexOf(""""c, 1)
            If ende < 0 Then ende = cmd.Length
            geodb3 = cmd.Substring(1, ende - 1)
            ende += 1
        Else
            ende = cmd.IndexOf(" "c)
            If ende < 0 Then ende = cmd.Length
            geodb3 = cmd.Substring(0, ende)
        End If
        cmdAdditions = If(ende < cmd.Length, cmd.Substring(ende).Trim, "")
    End Sub
#End Region

#Region "Netzwerk"
    ''' <summary>
    ''' True, wenn ein Netzwerk verfügbar ist und der Update-Server antwortet.
    ''' </summary>
    Public Function IsOnline(webServiceProvider As IWebServiceProvider) As Boolean
        Try
            If Not webServiceProvider.NetworkInterface.GetIsNetworkAvailable() Then Return False
            Dim anfrage = WebRequest.Create(webServiceProvider.RootURL & webServiceProvider.DatumPHP)
            anfrage.Timeout = 3000
            Using anfrage.GetResponse()
                Return True
            End Using
        Catch ex As Exception
            logger.Debug("Update-Server nicht erreichbar: {0}", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True, wenn eine VPN- oder PPP-Verbindung aktiv ist.
    ''' </summary>
    Public Function IstVpnAktiv(webServiceProvider As IWebServiceProvider) As Boolean
        Return webServiceProvider.NetworkInterface.GetAllNetworkInterfaces().Any(
            Function(n) n.OperationalStatus = OperationalStatus.Up AndAlso
                        (n.NetworkInterfaceType = NetworkInterfaceType.Ppp OrElse
                         n.Name.ToUpper.Contains("VPN") OrElse n.Description.ToUpper.Contains("VPN")))
    End Function

    ''' <summary>
    ''' Lädt die hb.txt unter url und gibt ihre nicht leeren Zeilen zurück.
    ''' </summary>
    Public Function GetOnlineVerDateiLines(url As String) As IEnumerable(Of String)
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString(url).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(zeile) Not String.IsNullOrWhiteSpace(zeile)).ToList()
        End Using
    End Function

    Public Function IstHbVersionAktueller(hb As HB, version As Version) As Boolean
        Return hb.Version > version
    End Function

    Public Sub DownloadFileTo(uri As Uri, ziel As String)
        Using client As New WebClient
            client.DownloadFile(uri, ziel)
        End Using
    End Sub
#End Region

#Region "Prozess"
    ''' <summary>
    ''' Beendet den Launcher sofort, mit der Nummer des Modus als Exitcode. Kehrt nicht zurück.
    ''' </summary>
    Public Sub KillApplication(mode As ExeUpdateManager.eRestartMode)
        logger.Information("GEOmapper Start wird beendet: {0}", mode)
        logger.WaitForLoggerFinishAsync().Wait()
        Environment.Exit(CInt(mode))
    End Sub

    Public Function IsGEOmapperRunning() As Boolean
        Dim exe = FileSystem.GetGeomapperExe()
        Return exe IsNot Nothing AndAlso Process.GetProcessesByName(Path.GetFileNameWithoutExtension(exe)).Any()
    End Function

    ''' <summary>
    ''' Startet den Launcher mit Adminrechten neu und beendet diese Instanz. Wird der Neustart
    ''' abgelehnt, wird AdminStartNichtMöglich gesetzt und weitergemacht.
    ''' </summary>
    Public Sub AdminNeustartRoutine(properties As IPropertyProvider, logger As ILogger, args As String)
        If properties.IsAdmin OrElse properties.DenyAdminStart Then Return
        logger.Information("Neustart als Admin")
        Try
            Process.Start(New ProcessStartInfo With {
                          .FileName = properties.self,
                          .Verb = "runas",
                          .Arguments = (GetCommandLineBereinigt(GetCommandLine()) & " " & args).Trim})
        Catch ex As ComponentModel.Win32Exception
            logger.Error(ex, "Neustart als Admin nicht möglich")
            properties.AdminStartNichtMöglich = True
            Return
        End Try
        KillApplication(ExeUpdateManager.eRestartMode.AdminNeustart)
    End Sub

    Public Function GetUser() As String
        Try
            Return If(String.IsNullOrWhiteSpace(Environment.UserName), Nothing, Environment.UserName)
        Catch ex As Exception
            logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nur als Admin: Windows Defender soll den GEOmapper-Programmordner und das lokale
    ''' Projekt-Arbeitsverzeichnis nicht prüfen.
    ''' </summary>
    Public Sub WindowsDefenderAußnahmenSetzen(properties As IPropertyProvider)
        If Not properties.IsAdmin Then Return
        Try
            Dim ordner = {FileSystem.GeomapperOrdner(), Path.Combine(properties.ApplicationData, "Ixritra", "GEOmapper", "tmp")}
            Dim befehl = "-NoProfile -Command Add-MpPreference -ExclusionPath " & String.Join(",", ordner.Select(Function(o) $"'{o}'"))
            Using powershell = Process.Start(New ProcessStartInfo("powershell", befehl) With {.UseShellExecute = False, .CreateNoWindow = True})
                powershell.WaitForExit()
            End Using
        Catch ex As Exception
            logger.Error(ex, "Windows Defender Ausnahmen konnten nicht gesetzt werden")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Updates werden einmal am Tag geprüft: True, wenn die Notiz-Datei fehlt oder von gestern ist.
    ''' </summary>
    Public Function UpdateCheckNecessary(notizDatei As String) As Boolean
        Return Not File.Exists(notizDatei) OrElse File.GetLastWriteTime(notizDatei) < Today
    End Function

    ''' <summary>
    ''' Ein stabiler, für Dateinamen tauglicher Hashwert des Pfades, unabhängig von Groß- und Kleinschreibung.
    ''' </summary>
    Public Function EindeutigMachen(pfad As String) As String
        Using md5 As MD5 = MD5.Create()
            Return String.Concat(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(pfad.ToUpperInvariant)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Public Class FileSystem

        ''' <summary>
        ''' Legt den Ordner "GEOmapper Konfig" an. True, wenn das nicht möglich ist.
        ''' </summary>
        Public Shared Function TryCreateCoreDirectories(rootDir As String) As Boolean
            Try
                Directory.CreateDirectory(Path.Combine(rootDir, "GEOmapper Konfig"))
                Return False
            Catch ex As Exception
                logger.Error(ex)
                Return True
            End Try
        End Function

        Friend Shared Function GeomapperOrdner() As String
            Return Path.Combine(If(Environment.GetEnvironmentVariable("ProgramFiles"), ""), "renriRix", "GeoMapperSE")
        End Function

        ''' <summary>
        ''' Der Pfad der installierten GeoMapper.exe, oder Nothing.
        ''' </summary>
        Public Shared Function GetGeomapperExe() As String
            Dim exe = Path.Combine(GeomapperOrdner(), "GeoMapper.exe")
            Return If(File.Exists(exe), exe, Nothing)
        End Function

        Public Shared Sub setzeNeueSplashGrafik(exeDir As String, properties As IPropertyProvider)
            Try
                File.WriteAllBytes(Path.Combine(exeDir, "GEOLAW-Splash.jpg"), My.Resources.GEOLAW_Splash)
            Catch ex As Exception
                logger.Error(ex, "Splash-Grafik konnte nicht geschrieben werden")
            End Try
        End Sub

        Public Shared Function IstDateiInBenutzung(datei As String) As Boolean
            If Not File.Exists(datei) Then Return False
            Try
                Using New FileStream(datei, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Return False
            Catch ex As IOException
                Return True
            Catch ex As UnauthorizedAccessException
                Return True
            End Try
        End Function

        Public Shared Sub createUpdateNote(notizDatei As String)
            File.WriteAllText(notizDatei, CStr(Now))
            setFileTimeToMidnight(notizDatei)
        End Sub

        Public Shared Sub setFileTimeToMidnight(datei As String)
            File.SetLastWriteTime(datei, Today)
        End Sub

        Public Shared Sub erstelleVerknüpfung(lnkPath As String, target As String)
            Dim shell = CreateObject("WScript.Shell")
            Dim verknüpfung = shell.CreateShortcut(lnkPath)
            verknüpfung.TargetPath = target
            verknüpfung.Save()
        End Sub

        Public Shared Sub Copy(source As String, target As String, overwrite As Boolean)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(source, target, overwrite)
        End Sub

        Public Shared Sub OrdnerLöschenNachPapierkorb(dir As String)
            My.Computer.FileSystem.DeleteDirectory(dir, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
        End Sub

        ''' <summary>
        ''' Ein neuer Benutzer beginnt mit der renririx_konfiguration.xml des Verteilers.
        ''' </summary>
        Public Shared Sub RmdataKonfigurationVorinstallieren(properties As IPropertyProvider)
            Dim vorlage = Path.Combine(properties.RootDir, "rmKonfig", "renririx_konfiguration.xml")
            If Not File.Exists(properties.RMdataKonfiguration) AndAlso File.Exists(vorlage) Then
                Copy(vorlage, properties.RMdataKonfiguration, False)
            End If
        End Sub
    End Class

    Public Class UpdateCheck

        ''' <summary>
        ''' Die Konfigurations-Exen in "GEOmapper Konfig", die lokal fehlen oder neuer sind.
        ''' </summary>
        Public Shared Function KonfigsThatNeedUpdates(properties As IPropertyProvider) As IEnumerable(Of gsGEOmapperKonfig)
            Directory.CreateDirectory(properties.LocalConfig)
            Return Directory.GetFiles(properties.KonfigOrdner, "*.exe", SearchOption.TopDirectoryOnly).
                Select(Function(exe) gsGEOmapperKonfig.ParseFromKonfig(exe, properties)).
                Where(Function(k) k.konfigurationLokal.localPath Is Nothing OrElse k.konfigurationRemote.version > k.konfigurationLokal.version).
                ToList()
        End Function

        ''' <summary>
        ''' Auf einem Verteiler: müsste etwas aus dem Netz installiert werden?
        ''' </summary>
        Public Shared Function NetLoadNecessary(properties As IPropertyProvider) As Boolean
            If Not properties.IstVerteiler Then Return False
            Return MsiVersion(properties) > properties.InstallierteGEOmapperVersion OrElse KonfigsThatNeedUpdates(properties).Any()
        End Function

        ''' <summary>
        ''' Die Version des MSI-Pakets aus dem Namen seiner Versionsdatei (Ver_name_typ_version).
        ''' </summary>
        Friend Shared Function MsiVersion(properties As IPropertyProvider) As Version
            If properties.msiVerPath Is Nothing Then Return New Version()
            Return Version.Parse(Path.GetFileName(properties.msiVerPath).Split("_"c)(3))
        End Function
    End Class

    Public Class Routinen

        ''' <summary>
        ''' Entpackt eine GeoMapperSetup*.exe im RootDir nach SupportFiles, wenn das MSI-Paket fehlt
        ''' oder älter ist.
        ''' </summary>
        Public Shared Sub GEOMapperSetupExeEntpackenFallsVorhanden(properties As IPropertyProvider, logger As ILogger)
            Dim setup = properties.GEOmapperSetupPath
            If setup Is Nothing Then Return
            Dim setupVersion = Version.Parse(FileVersionInfo.GetVersionInfo(setup).FileVersion)
            If File.Exists(properties.MSIPaket) AndAlso UpdateCheck.MsiVersion(properties) >= setupVersion Then Return

            logger.Information("Entpacke {0}", setup)
            Using entpacken = Process.Start(setup, $"/extract ""{Path.Combine(properties.RootDir, "SupportFiles")}""")
                entpacken.WaitForExit()
            End Using
            properties.msiVerPath = Nothing
            properties.GEOmapperSetupPath = Nothing
        End Sub

        ''' <summary>
        ''' Installiert GEOmapper aus dem MSI-Paket des Verteilers, wenn dieses neuer ist.
        ''' </summary>
        Public Shared Sub GEOmapperInstallerRoutine(properties As IPropertyProvider, logger As ILogger)
            If Not properties.IstVerteiler OrElse UpdateCheck.MsiVersion(properties) <= properties.InstallierteGEOmapperVersion Then Return

            AdminNeustartRoutine(properties, logger, "")
            properties.StatusAnzeige.PushStatus("GEOmapper wird installiert")
            Using msiexec = Process.Start("msiexec", $"/i ""{properties.MSIPaket}"" /qb")
                msiexec.WaitForExit()
            End Using
            properties.InstallierteGEOmapperVersion = Nothing
        End Sub

        Public Shared Sub RemoveOldProject(geodb3 As String, properties As IPropertyProvider, logger As ILogger)
            Dim alt = geodb3 & ".old"
            If File.Exists(alt) Then
                logger.Debug("Lösche {0}", alt)
                File.Delete(alt)
            End If
        End Sub
    End Class

    Public Class CheckDefaults

        ''' <summary>
        ''' Die zurückgezogenen österreichischen Druckvorlagen aus dem Gruppenordner entfernen,
        ''' damit der Download sie nicht zurückbringt.
        ''' </summary>
        Public Shared Sub UpdatePrintingSync_2023_09_14(onlineTarget As String)
            Try
                If Directory.Exists(onlineTarget) Then
                    For Each vorlage In Directory.GetFiles(onlineTarget, "AT -*.PrintLayout", SearchOption.TopDirectoryOnly)
                        File.Delete(vorlage)
                    Next
                End If
            Catch ex As Exception
                logger.Error(ex, "Östereich Vorlagen im Gruppenordner nicht entfernt")
            End Try
        End Sub
    End Class

End Module
