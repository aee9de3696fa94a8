' Launches the GEOmapper program as a child process and, when IstVerteiler is set, synchronises
' favourites, printing and WMS service settings around its lifetime. Start first downloads the
' three setting sets in parallel, then starts the process and closes the status display about a
' second later. When the process exits, the Exited handler queues an upload for each sync object
' that was created into SyncTasks and then completes the close signal. WaitForDone awaits that
' signal and then the queued uploads.
Imports System.Diagnostics
Imports Serilog

Public Class GEOmapperObserver
    Inherits Process

    Public Shared Instanz As GEOmapperObserver = Nothing

    ''' <summary>
    ''' Holds the downloads during Start and the uploads after exit; it is cleared after the
    ''' downloads so that WaitForDone awaits only the uploads.
    ''' </summary>
    Private SyncTasks As New List(Of Task)
    Private FavouritesSync_Instanz As Sync.FavouritesSync
    Private PrintingSync_Instanz As Sync.PrintingSync
    Private WMSDiensteV2Sync_Instanz As Sync.WMSDiensteV2Sync
    Private properties As IPropertyProvider
    Private logger As ILogger
    ''' <summary>
    ''' Completed by the exit handler, or by Start when launching the process throws, since such a
    ''' process never raises Exited.
    ''' </summary>
    Private WaitForGEOmapperClose As New TaskCompletionSource(Of Boolean)
    Public Sub New(properties As IPropertyProvider, logger As ILogger)
        Me.logger = logger
        logger.TraceStart(".ctor")
        Me.properties = properties
        ' Exited is raised only when EnableRaisingEvents is true; without it the close signal
        ' would never complete and WaitForDone would wait forever.
        EnableRaisingEvents = True
        AddHandler Exited, AddressOf GEOMapper_Geschlossen
        logger.TraceStop(".ctor")
    End Sub

    ''' <summary>
    ''' Shadows hides Process.Start, so a call through a Process-typed reference runs the base Start
    ''' and skips the settings download.
    ''' </summary>
    Public Shadows Async Function Start() As Task(Of Boolean)
        Try
            logger.TraceStart("Start")
            Dim tcs As New TaskCompletionSource(Of Boolean)

            If properties.IstVerteiler Then
                properties.StatusAnzeige.PushStatus("Synchronisiere Einstellungen")
                SyncTasks.Add(FavoritenLokalKopieren())
                SyncTasks.Add(PrintingLokalKopieren())
                SyncTasks.Add(WMSDiensteV2LokalKopieren())
                ' If any download throws, the exception leaves Start here and the process is never
                ' launched.
                Await Task.WhenAll(SyncTasks)
                SyncTasks.Clear
            End If

            logger.StoppUhrStoppen(Konstanten.Stoppuhr_KompletterStart)
            logger.Debug(Environment.NewLine & ">>> GEOmapper gestartet")

            ' Process.Start runs on a pool thread, and its result or its exception comes back
            ' through tcs. A process that never started never exits, so WaitForDone is released.
            Task.Run(
                Sub()
                    Try
                        Dim erfolgreich As Boolean = MyBase.Start()
                        logger.Debug("Start erfolgreich: {0}", erfolgreich)
                        properties.GEOmapperWurdeGestartet = erfolgreich
                        tcs.SetResult(erfolgreich)
                    Catch ex As Exception
                        WaitForGEOmapperClose.SetResult(True)
                        tcs.SetException(ex)
                    End Try
                End Sub
            )

            ' Awaiting tcs hands the caller either the Boolean from Process.Start or the exception
            ' caught on the pool thread.
            Dim started = Await tcs.Task
            ' Not awaited, so Start returns without waiting for the one-second delay before the
            ' status display closes.
            Task.Run(
                Async Function()
                    Await Task.Delay(1000)
                    properties.StatusAnzeige.Close
                End Function
            )
            Await logger.WaitForLoggerFinishAsync()
            Return started
        Finally
            logger.TraceStop("Start")
        End Try
    End Function

#Region "Exit"
    Private Async Sub GEOMapper_Geschlossen(sender As Object, e As EventArgs)
        Try
            logger.TraceStart("GEOMapper_Geschlossen")
            If properties.IstVerteiler Then
                ' Any task still in the list finishes before the uploads are queued.
                Await Task.WhenAll(SyncTasks)
                properties.StatusAnzeige.PushStatus("Synchronisiere Einstellungen")
                ' Only sync objects created during Start are uploaded, so when User was Nothing
                ' there is nothing to upload.
                If FavouritesSync_Instanz IsNot Nothing Then SyncTasks.Add(FavouritesSync_Instanz.UploadFavouritesAsync())
                If PrintingSync_Instanz IsNot Nothing Then SyncTasks.Add(PrintingSync_Instanz.UploadPrintingAsync())
                If WMSDiensteV2Sync_Instanz IsNot Nothing Then SyncTasks.Add(WMSDiensteV2Sync_Instanz.UploadWMSDiensteV2Async())
            End If
        Finally
            ' Runs after the uploads are queued but before they finish; WaitForDone then awaits
            ' them through SyncTasks.
            WaitForGEOmapperClose.SetResult(True)
            logger.TraceStop("GEOMapper_Geschlossen")
        End Try
    End Sub

    Private Async Function FavoritenLokalKopieren() As Task
        Try
            logger.TraceStart("FavoritenLokalKopieren")
            If properties.User IsNot Nothing Then
                If FavouritesSync_Instanz Is Nothing Then
                    FavouritesSync_Instanz = Await Sync.FavouritesSync.InitAsync(properties, logger)
                End If
                ' When HadNoGroupOnInit is set, the download is skipped, but the instance is kept,
                ' so its upload still runs at exit.
                If Not FavouritesSync_Instanz.FavouritesSyncManager.HadNoGroupOnInit Then
                    Await FavouritesSync_Instanz.DownloadFavouritesAsync()
                End If
            End If
        Finally
            logger.TraceStop("FavoritenLokalKopieren")
        End Try
    End Function

    Private Async Function PrintingLokalKopieren() As Task
        Try
            logger.TraceStart("PrintingLokalKopieren")
            If properties.User IsNot Nothing Then
                If PrintingSync_Instanz Is Nothing Then
                    PrintingSync_Instanz = Await Sync.PrintingSync.InitAsync(properties, logger)
                End If
                If Not PrintingSync_Instanz.PrintingSyncManager.HadNoGroupOnInit Then
                    Await PrintingSync_Instanz.DownloadPrintingAsync()
                End If
            End If
        Finally
            logger.TraceStop("PrintingLokalKopieren")
        End Try
    End Function

    Private Async Function WMSDiensteV2LokalKopieren() As Task
        ' This method has no Try/Finally, so TraceStop is logged only when no exception is thrown.
        logger.TraceStart("WMSDiensteV2LokalKopieren")
        If properties.User IsNot Nothing Then
            If WMSDiensteV2Sync_Instanz Is Nothing Then
                WMSDiensteV2Sync_Instanz = Await Sync.WMSDiensteV2Sync.InitAsync(properties, logger)
            End If
            If Not WMSDiensteV2Sync_Instanz.WMSDiensteV2SyncManager.HadNoGroupOnInit Then
                Await WMSDiensteV2Sync_Instanz.DownloadWMSDiensteV2Async()
            End If
        End If
        logger.TraceStop("WMSDiensteV2LokalKopieren")
    End Function

#End Region
    Public Async Function WaitForDone() As Task
        Await WaitForGEOmapperClose.Task
        Await Task.WhenAll(SyncTasks)
    End Function


End Class
