' Keeps a local favourites XML file and its copy in an online group folder in step, in either
' direction. The private constructor only works out the backup, local and online paths from the
' property provider. The shared InitAsync factory then awaits a SyncFile manager built from the
' online folder, an INI file in it and the file name. Download and upload both go through one
' private method, which passes the current group's online target and the local file to the manager
' in opposite order. That method skips the transfer entirely while the manager reports itself
' disabled.
Imports System.IO
Imports Serilog

Namespace Sync
    Public Class FavouritesSync
        ''' <summary>
        ''' Used both as the local file's name and as the file name handed to SyncFile.InitAsync, so
        ''' both sides share one name.
        ''' </summary>
        Public Const FavouritesFilename = "renriRix_favourites.xml"
        Public Const FavouritesINIFilename = "Favoriten Gruppen.ini"
        Private logger As ILogger

        Public ReadOnly Property BackupParentDir As String

        Public ReadOnly Property LocalFavouritesFile As String = Nothing
        Public ReadOnly Property OnlineRootFavouritesDir As String = Nothing
        ''' <summary>
        ''' Stays Nothing during construction and is assigned only by InitAsync, through its backing
        ''' field.
        ''' </summary>
        Public ReadOnly Property FavouritesSyncManager As SyncFile = Nothing

        Private Sub New(properties As IPropertyProvider, logger As ILogger)
            Me.logger = logger
            logger.Debug("ermittle Ordner für Favoriten Behandlung")
            ' Backups from both directions go under this one subfolder of the backup root, which
            ' is passed to the manager on every sync.
            _BackupParentDir = Path.Combine(properties.BackupRootDir, "Favoriten Backups")
            Dim applicationSettings = Path.Combine(properties.ApplicationData, "renriRix", "GEOmapperSE")
            _LocalFavouritesFile = Path.Combine(applicationSettings, FavouritesFilename)
            logger.Debug("LocalFavouritesFile: {0}", LocalFavouritesFile)
            _OnlineRootFavouritesDir = Path.Combine(properties.RootDir, "Favoriten")
            logger.Debug("OnlineFavouritesDirectory: {0}", OnlineRootFavouritesDir)
        End Sub

        Public Shared Async Function InitAsync(properties As IPropertyProvider, logger As ILogger) As Task(Of FavouritesSync)
            Try
                logger.TraceStart("InitAsync")

                Dim res = New FavouritesSync(properties, logger)

                ' The group INI file sits directly inside the online favourites folder.
                Dim ini = Path.Combine(res.OnlineRootFavouritesDir, FavouritesINIFilename)
                res._FavouritesSyncManager = Await SyncFile.InitAsync(properties, logger, res.OnlineRootFavouritesDir, ini, FavouritesFilename)

                Return res
            Finally
                logger.TraceStop("InitAsync")
            End Try
        End Function

        Private Async Function SyncFavouritesAsync(source As String, target As String) As Task
            Try
                logger.TraceStart("SyncFavouritesAsync")

                ' While the manager is disabled, both download and upload finish without touching
                ' any file, and TraceStop is still logged.
                If FavouritesSyncManager.isEnabled Then
                    Await FavouritesSyncManager.SyncAsync(source, target, BackupParentDir, Konstanten.backupRetentionDays)
                End If
            Finally
                logger.TraceStop("SyncFavouritesAsync")
            End Try
        End Function

        Public Async Function DownloadFavouritesAsync() As Task
            Try
                logger.TraceStart("DownloadFavouritesAsync")

                ' If no current group is set, the null-conditional operator passes Nothing as the
                ' source path.
                Await SyncFavouritesAsync(FavouritesSyncManager.CurrentGroup?.OnlineTarget, LocalFavouritesFile)
            Finally
                logger.TraceStop("DownloadFavouritesAsync")
            End Try
        End Function

        Public Async Function UploadFavouritesAsync() As Task
            Try
                logger.TraceStart("UploadFavouritesAsync")

                Await SyncFavouritesAsync(LocalFavouritesFile, FavouritesSyncManager.CurrentGroup?.OnlineTarget)
            Finally
                logger.TraceStop("UploadFavouritesAsync")
            End Try
        End Function
    End Class

End Namespace
