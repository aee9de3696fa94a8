' Mirrors the WMS service connection XML between a Settings folder under the application data and
' an online configuration folder, built the same way as the favourites sync. Construction only
' derives the backup, local and online paths. The shared InitAsync factory then awaits a SyncFile
' manager built from the online folder, an INI file in it and the file name. Download and upload
' call the public sync method with the current group's online target and the local file in swapped
' order. Nothing is transferred while the manager is disabled.
Imports System.IO
Imports Serilog
Namespace Sync
    Public Class WMSDiensteV2Sync
        Public Const WMSDiensteV2Filename = "ServiceConnections.xml"
        Public Const WMSDiensteV2INIFilename = "WMSDiensteV2 Gruppen.ini"
        Private logger As ILogger

        Public ReadOnly Property BackupParentDir As String

        Public ReadOnly Property LocalWMSDiensteV2File As String
        Public ReadOnly Property OnlineRootWMSDiensteV2Dir As String
        ''' <summary>
        ''' Unlike the path properties, this one has a public setter, so outside code can replace
        ''' the manager after InitAsync has assigned it.
        ''' </summary>
        Public Property WMSDiensteV2SyncManager As SyncFile = Nothing

        Private Sub New(properties As IPropertyProvider, logger As ILogger)
            Me.logger = logger

            _BackupParentDir = Path.Combine(properties.BackupRootDir, "WMSDienstV2 Backups")
            ' The local file lives one level deeper than the favourites file, in a Settings
            ' subfolder of the application's data directory.
            _LocalWMSDiensteV2File = Path.Combine(properties.ApplicationData, "renriRix", "GEOmapperSE", "Settings", WMSDiensteV2Filename)
            _OnlineRootWMSDiensteV2Dir = Path.Combine(properties.RootDir, "rmKonfig", "WMS-Dienst-Service")

            logger.Debug("LocalWMSDiensteV2File: {0}", LocalWMSDiensteV2File)
            logger.Debug("OnlineWMSDiensteV2Directory: {0}", OnlineRootWMSDiensteV2Dir)
        End Sub

        Public Shared Async Function InitAsync(properties As IPropertyProvider,
                                               logger As ILogger) As Task(Of WMSDiensteV2Sync)
            Try
                logger.TraceStart("InitAsync")

                Dim res = New WMSDiensteV2Sync(properties, logger)

                Dim ini = Path.Combine(res.OnlineRootWMSDiensteV2Dir, WMSDiensteV2INIFilename)
                ' Awaited before returning, so a caller only gets the instance after the manager
                ' assignment has run.
                res._WMSDiensteV2SyncManager = Await SyncFile.InitAsync(properties, logger, res.OnlineRootWMSDiensteV2Dir, ini, WMSDiensteV2Filename)

                Return res
            Finally
                logger.TraceStop("InitAsync")
            End Try
        End Function

        ''' <summary>
        ''' Public here, so callers may pass any source and target pair; old backups are kept for
        ''' Konstanten.backupRetentionDays.
        ''' </summary>
        Public Async Function SyncWMSDiensteV2Async(source As String, target As String) As Task
            Try
                logger.TraceStart("SyncWMSDiensteV2Async")
                If WMSDiensteV2SyncManager.isEnabled Then
                    Await WMSDiensteV2SyncManager.SyncAsync(source, target, BackupParentDir, Konstanten.backupRetentionDays)
                End If
            Finally
                logger.TraceStop("SyncWMSDiensteV2Async")
            End Try
        End Function

        Public Async Function DownloadWMSDiensteV2Async() As Task
            Try
                logger.TraceStart("DownloadWMSDiensteV2Async")
                Await SyncWMSDiensteV2Async(WMSDiensteV2SyncManager.CurrentGroup?.OnlineTarget, LocalWMSDiensteV2File)
            Finally
                logger.TraceStop("DownloadWMSDiensteV2Async")
            End Try
        End Function

        Public Async Function UploadWMSDiensteV2Async() As Task
            Try
                logger.TraceStart("UploadWMSDiensteV2Async")
                ' Reverses the download order: the local file is the source, and the current
                ' group's online target is the target, or Nothing when no group is set.
                Await SyncWMSDiensteV2Async(LocalWMSDiensteV2File, WMSDiensteV2SyncManager.CurrentGroup?.OnlineTarget)
            Finally
                logger.TraceStop("UploadWMSDiensteV2Async")
            End Try
        End Function


    End Class

End Namespace
