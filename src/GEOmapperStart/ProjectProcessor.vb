Imports System.IO
Imports GEOmapper_Start.IXRITRA.Dateisystem
Imports GEOmapper_Start.Klassen
Imports Serilog

''' <summary>
''' Opens a network GEODB3 project on a local working copy. It checks for locks, copies the project
''' to a per-project temp folder with a backup, and writes a USE lock. It then runs GEOmapper on the
''' local copy and mirrors XML files both ways. Afterwards it syncs changed files back, clears the
''' RM cache, unlocks and removes the local folders. RunProjectProcessorAsync is the only public
''' entry and fixes this order.
''' </summary>
Public Class ProjectProcessor

    Private properties As IPropertyProvider
    Private logger As ILogger

    Public ReadOnly Property OriginalDB3 As String
    Public ReadOnly Property OriginalDB3Verzeichniss As String
    Public ReadOnly Property ProjektHash As String
    Public ReadOnly Property LokalesVerzeichnis As String
    Public ReadOnly Property LokalesProjekt As String
    Public ReadOnly Property LokalesSicherungsverzeichnis As String
    Public ReadOnly Property Use As UseDatei
    Public ReadOnly Property rmLOCK As RMlock
    ''' <summary>
    ''' Completed with the result of GEOmapperObserver.Start. If ProjektBearbeitenAsync fails before
    ''' that point, it stays incomplete.
    ''' </summary>
    Public ReadOnly Property GEOmapperIstGestartet As System.Threading.Tasks.TaskCompletionSource(Of Boolean) = New TaskCompletionSource(Of Boolean)

    ''' <summary>
    ''' Set by Speichern. ClearWorkFolder reads it to choose the recycle bin over a permanent delete
    ''' for the backup.
    ''' </summary>
    Private _SpeichernErfolgreich As Boolean = False

    Public Sub New(geodb3Path As String, properties As IPropertyProvider, logger As ILogger)

        _OriginalDB3 = geodb3Path
        Me.properties = properties
        Me.logger = logger

        _rmLOCK = New RMlock(OriginalDB3,
                             logger)
        _Use = New UseDatei(OriginalDB3,
                            logger)

        Me.logger.Information("Ermittle Verzeichnisse")

        _OriginalDB3Verzeichniss = System.IO.Path.GetDirectoryName(geodb3Path)

        ' The hash keys the folder names. For example, the local copy goes to
        ' ApplicationData\Ixritra\GEOmapper\tmp\GEOMapper_<hash>, and its backup goes to the
        ' sibling GEOMapper_<hash>_Netz_Backup.
        _ProjektHash = Funktionen.EindeutigMachen(geodb3Path)

        Dim tmpRoot = System.IO.Path.Combine(properties.ApplicationData, "Ixritra", "GEOmapper", "tmp")
        _LokalesVerzeichnis = System.IO.Path.Combine(tmpRoot, "GEOMapper_" & ProjektHash)

        _LokalesSicherungsverzeichnis = System.IO.Path.Combine(tmpRoot, "GEOMapper_" & ProjektHash & "_Netz_Backup")
        _LokalesProjekt = System.IO.Path.Combine(LokalesVerzeichnis, System.IO.Path.GetFileName(OriginalDB3))

        Me.logger.Debug("Quellverzeichnis {0}", OriginalDB3Verzeichniss)
        Me.logger.Debug("LokalesVerzeichnis {0}", LokalesVerzeichnis)
        Me.logger.Debug("LokalesSicherungsverzeichnis {0}", LokalesSicherungsverzeichnis)

    End Sub

    Private Sub RemoveOldProject()
        Logger.Information("Prüfe auf alte Projektdatei (.old)")
        Funktionen.Routinen.RemoveOldProject(OriginalDB3, properties, Logger)
    End Sub

    Private Function LokalesProjektExistiert() As Boolean

        Dim b As Boolean = False
        Try
            Logger.TraceStart("LokalesProjektExistiert")
            ' If Exists throws, b is still False when the Finally block logs it.
            b = System.IO.File.Exists(LokalesProjekt)
            Return b

        Finally
            Logger.Debug("Lokale Kopie der GEODB3-Datei vorhanden: {0}", b)
            Logger.TraceStop("LokalesProjektExistiert")
        End Try

    End Function

    ''' <summary>
    ''' Copies every file of the network folder except .geodb3 files, and then the opened project
    ''' itself, so other projects in the same folder stay behind. Each copied file is also copied
    ''' from the local copy into the backup folder, so the backup matches the state at opening.
    ''' </summary>
    Private Sub ProjektNachLokalKopieren()

        properties.StatusAnzeige.PushStatus("Projekt in lokales Arbeitsverzeichnis kopieren")

        Dim ListFiles As List(Of String) = New List(Of String)

        Dim AllFiles() As String = System.IO.Directory.GetFiles(OriginalDB3Verzeichniss)

        For Each f In AllFiles
            ' The extension is compared in lower case, so both "A.GEODB3" and "a.geodb3" are left
            ' out here.
            If Not (System.IO.Path.GetExtension(f).ToLower() = ".geodb3") Then ListFiles.Add(f)
        Next f

        ListFiles.Add(OriginalDB3)

        Try
            Funktionen.FileSystem.erstelleVerknüpfung(System.IO.Path.Combine(LokalesVerzeichnis, Konstanten.GEODB3VERKNÜPFUNG_NAME), OriginalDB3Verzeichniss)

            ' The DokEx shortcut is made only in the two GEORG launch modes and only when a DokEx
            ' path is set. A failure in either shortcut is logged, and copying still goes on.
            If (properties.LaunchApplication = Global.IXRITRA.GEOmapperStart.eStartProgramme.GEO8_MitGEORG) OrElse
                (properties.LaunchApplication = Global.IXRITRA.GEOmapperStart.eStartProgramme.GEORG) Then

                If Not String.IsNullOrWhiteSpace(properties.CurrentGEORGDokExPath) Then
                    Funktionen.FileSystem.erstelleVerknüpfung(System.IO.Path.Combine(LokalesVerzeichnis, Konstanten.GEORGDOKEXVERKNÜPFUNG_NAME), properties.CurrentGEORGDokExPath)
                End If

            End If

        Catch ex As Exception
            logger.Error(ex, "Abgelehnt beim erstellen der Projekt- und DokExverknüpfungen.")
        End Try

        For Each q In ListFiles

            ' The existence check is repeated here because a listed file may have vanished before
            ' its copy. The network .use lock file is never copied.
            If System.IO.File.Exists(q) Then

                If (System.IO.Path.GetExtension(q.ToLower()) = ".use") = True Then
                    logger.Debug("USE-Datei aus dem Netzwerk wird übersprungen: {0}", q)
                Else
                    Dim LocalTarget As String = System.IO.Path.Combine(LokalesVerzeichnis, System.IO.Path.GetFileName(q))
                    Call Funktionen.FileSystem.Copy(q, LocalTarget, True)

                    properties.StatusAnzeige.PushStatus("Erstelle Backup des Projekts")
                    Dim SicherungsZiel = System.IO.Path.Combine(LokalesSicherungsverzeichnis, System.IO.Path.GetFileName(LocalTarget))
                    Call Funktionen.FileSystem.Copy(LocalTarget, SicherungsZiel, True)
                End If

            End If

        Next q

    End Sub

    Private Sub SpawnFileStructure()

        If Not (Directory.Exists(LokalesVerzeichnis)) Then System.IO.Directory.CreateDirectory(LokalesVerzeichnis)

        If Not (Directory.Exists(LokalesSicherungsverzeichnis)) Then System.IO.Directory.CreateDirectory(LokalesSicherungsverzeichnis)

    End Sub

    ''' <summary>
    ''' The RM lock is checked before the USE file. The first lock found shows its own warning and
    ''' returns True, so at most one warning appears.
    ''' </summary>
    Private Function IstGesperrt() As Boolean

        Dim IstGesperrtFlag = rmLOCK.IsLocked()

        If IstGesperrtFlag Then

            Funktionen.UI.ShowRmLockWarning(properties, rmLOCK)

            Return IstGesperrtFlag
        End If

        IstGesperrtFlag = Use.IstGesperrt()

        If IstGesperrtFlag Then

            Funktionen.UI.ShowGsUseWarnung(properties, Use)

            Return IstGesperrtFlag
        End If

        Return False

    End Function

    Private Sub ImNetzSperren()
        properties.StatusAnzeige.PushStatus("Erstelle USE-Datei")
        Use.Sperre(LokalesVerzeichnis, OriginalDB3)
    End Sub

    ''' <summary>
    ''' Local files, except .use and the two shortcuts, are copied back. An existing network file is
    ''' overwritten only when the local UTC write time is later: for example, local 10:05 against
    ''' network 10:00 copies, and equal times skip. A missing network file is copied without
    ''' overwrite. Returns True if at least one file was copied.
    ''' </summary>
    Private Function Speichern() As Boolean

        properties.StatusAnzeige.PushStatus("Synchronisiere Projektdateien")

        _SpeichernErfolgreich = False

        Dim AllLokalenProjektDateien() = System.IO.Directory.GetFiles(LokalesVerzeichnis)
        For Each fpLokalesProjektFile In AllLokalenProjektDateien

            If (System.IO.Path.GetExtension(fpLokalesProjektFile.ToLower()) = ".use") = True Then
                logger.Debug("Überspringe USE-Datei: {0}", fpLokalesProjektFile)
            ElseIf fpLokalesProjektFile.EndsWith(Konstanten.GEODB3VERKNÜPFUNG_NAME) Then
                logger.Debug("Überspringe geodb3verzeichnis-Verknüpfung: {0}", fpLokalesProjektFile)

            ElseIf fpLokalesProjektFile.EndsWith(Konstanten.GEORGDOKEXVERKNÜPFUNG_NAME) Then
                logger.Debug("Überspringe DokEx-Verknüpfung: {0}", fpLokalesProjektFile)
            Else

                Dim fpNetzwerkZiel As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(OriginalDB3), System.IO.Path.GetFileName(fpLokalesProjektFile))

                If System.IO.File.Exists(fpNetzwerkZiel) Then
                    If System.IO.File.GetLastWriteTimeUtc(fpLokalesProjektFile) > System.IO.File.GetLastWriteTimeUtc(fpNetzwerkZiel) Then
                        Call Funktionen.FileSystem.Copy(fpLokalesProjektFile, fpNetzwerkZiel, True)
                        _SpeichernErfolgreich = True
                    End If
                Else
                    Call Funktionen.FileSystem.Copy(fpLokalesProjektFile, fpNetzwerkZiel, False)
                    _SpeichernErfolgreich = True
                End If
            End If
        Next fpLokalesProjektFile

        Return _SpeichernErfolgreich

    End Function

    Private Sub ClearRMCache()

        Try
            logger.TraceStart("ClearRMCache")
            ' The cache file name is the project name with .geobk3. The network copy is deleted
            ' only when no local one exists.
            Dim fpNetzwerkGBK3 = System.IO.Path.ChangeExtension(OriginalDB3, ".geobk3")
            Dim filenameLokalesRMcache As String = System.IO.Path.GetFileName(fpNetzwerkGBK3)
            Dim fpLokalesGeoBKP3 As String = System.IO.Path.Combine(LokalesVerzeichnis, filenameLokalesRMcache)

            If Not System.IO.File.Exists(fpLokalesGeoBKP3) Then
                Dim fpGeoBKP3 As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(OriginalDB3), System.IO.Path.GetFileName(fpLokalesGeoBKP3))

                If System.IO.File.Exists(fpGeoBKP3) Then
                    logger.Debug("Lösche GEOBK3-Datei: {0}", fpGeoBKP3)
                    System.IO.File.Delete(fpGeoBKP3)
                End If

            End If

        Finally
            Logger.TraceStop("ClearRMCache")
        End Try

        properties.StatusAnzeige.PushStatus("Bereinige Daten")
        ' FileMode.OpenOrCreate in ProjektBearbeitenAsync creates an empty network file when none
        ' existed. Such a zero-length file is removed when there is no local project either.
        If (Not System.IO.File.Exists(LokalesProjekt)) AndAlso ((New FileInfo(OriginalDB3)).Length = 0) Then System.IO.File.Delete(OriginalDB3)

    End Sub

    Private Sub ClearWorkFolder()
        properties.StatusAnzeige.PushStatus("Lösche lokale Projektsicherung")
        ' The backup goes to the recycle bin only if something was saved back and the backup
        ' folder holds files. Otherwise it is deleted permanently. The working folder always goes
        ' to the recycle bin.
        If _SpeichernErfolgreich AndAlso System.IO.Directory.EnumerateFiles(LokalesSicherungsverzeichnis).Any Then
            Call Funktionen.FileSystem.OrdnerLöschenNachPapierkorb(LokalesSicherungsverzeichnis)
        Else
            logger.Debug("Lösche Ordner absolut: {0}", LokalesSicherungsverzeichnis)
            System.IO.Directory.Delete(LokalesSicherungsverzeichnis, True)
        End If

        properties.StatusAnzeige.PushStatus("Lokale Arbeitskopie löschen")
        Call Funktionen.FileSystem.OrdnerLöschenNachPapierkorb(LokalesVerzeichnis)

    End Sub

    Private Sub Entsperren()
        properties.StatusAnzeige.PushStatus("Projekt entsperren")
        Use.Entsperre()
    End Sub

    Public Async Function RunProjectProcessorAsync(args As String) As Task

        ' A locked project returns before any folder, copy or lock is created.
        If IstGesperrt() Then Exit Function

        ' Hauptroutine des Programms
        ' Details siehe unten in der Subroutine selber
        Call properties.StatusAnzeige.PushStatus("GEOmapper Start vorbereiten")

        Call RemoveOldProject()
        Call SpawnFileStructure()

        ' A local copy left from an earlier run is reused as it is and is not refreshed from the
        ' network.
        If Not LokalesProjektExistiert() Then ProjektNachLokalKopieren()

        Call ImNetzSperren()

        ' Also when GEOmapper could not be started: the project is saved back and unlocked.
        Try
            Await ProjektBearbeitenAsync(args)
        Finally
            ' Speichern and ClearRMCache read the local folder, so they must run before
            ' ClearWorkFolder removes it.
            Call Speichern()
            Call ClearRMCache()
            Call Entsperren()
            Call ClearWorkFolder()
        End Try

    End Function

    Private Async Function ProjektBearbeitenAsync(args As String) As Task

        logger.Debug("Öffne Projekt geschreibgeschützt: {0}", OriginalDB3)
        ' FileStream(path, FileMode) opens with read/write access and FileShare.Read. Other
        ' processes can read the network project but cannot write it until the Using block ends.
        Using netzwerkSperre As New FileStream(OriginalDB3, FileMode.OpenOrCreate)

            Dim pxXML_Geo_zu_Lokal = New DateisystemProxy(OriginalDB3Verzeichniss, LokalesVerzeichnis, "*.xml")
            Dim pxXML_Lokal_zu_Geo = New DateisystemProxy(LokalesVerzeichnis, OriginalDB3Verzeichniss, "*.xml")

            logger.Debug("Starte Dateisystem Proxy (Bi-Direktionaler Austausch von XML-Dateien)")
            ' Each proxy is started with its opposite proxy, and the pair mirrors *.xml files in
            ' both directions while GEOmapper runs.
            pxXML_Geo_zu_Lokal.Start(pxXML_Lokal_zu_Geo)
            pxXML_Lokal_zu_Geo.Start(pxXML_Geo_zu_Lokal)

            ' Hier wird der GEOmapper gestartet
            Dim geomapperStartinfo = New ProcessStartInfo(Funktionen.FileSystem.GetGeomapperExe(), """" & LokalesProjekt & """ " & args)
            ' Replaces any earlier observer in the shared Instanz.
            GEOmapperObserver.Instanz = New GEOmapperObserver(properties, logger)
            GEOmapperObserver.Instanz.StartInfo = geomapperStartinfo

            logger.Debug("Starte {0}", Funktionen.FileSystem.GetGeomapperExe)
            _GEOmapperIstGestartet.SetResult(Await GEOmapperObserver.Instanz.Start())

            ' Polls once a second until GEOmapper has exited. Any XML changes up to that point are
            ' still mirrored before the proxies stop.
            While Not GEOmapperObserver.Instanz.HasExited
                Await System.Threading.Tasks.Task.Delay(1000)
            End While
            logger.Debug("GEOMapper geschlossen")
            logger.StoppUhrStarten(Konstanten.Stoppuhr_PostGEOmapperStart)

            logger.Debug("Stoppe Dateisystem Proxy")
            pxXML_Geo_zu_Lokal.Stop()
            pxXML_Lokal_zu_Geo.Stop()

            ' Waits, with no time limit, until the local project is no longer in use and the RM
            ' lock is gone. Only then is the network handle released and the caller's save and
            ' cleanup begin.
            While Funktionen.FileSystem.IstDateiInBenutzung(LokalesProjekt)
                Await System.Threading.Tasks.Task.Delay(1000)
            End While

            While rmLOCK.IsLocked()
                Await System.Threading.Tasks.Task.Delay(1000)
            End While

        End Using

    End Function

End Class
