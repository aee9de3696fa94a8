' Builds the printing-template folder paths from a property provider and wraps a SyncDirectory,
' configured by an INI file in the online printing folder, to copy templates between the current
' group's online target and the local folder in either direction. Instances come only from the
' shared async factory, which runs the private constructor and then sets up the sync manager that
' the sync methods rely on. Before each enabled sync, files matching "AT -*.PrintLayout" are
' deleted from a common-application-data folder and then from the local folder.
Imports System.IO
Imports Serilog

Namespace Sync
    Public Class PrintingSync

        Public Const PrintingINIFilename As String = "Druckvorlagen Gruppen.ini"

        Dim logger As ILogger

        Public ReadOnly Property BackupParentDir As String
        Public ReadOnly Property LocalPrintingDir As String = Nothing
        Public ReadOnly Property OnlineRootPrintingDir As String = Nothing

        Public ReadOnly Property PrintingSyncManager As SyncDirectory = Nothing

        Dim _rmPrintingPath As String
        ''' <summary>
        ''' Private, so callers must use InitAsync; it only computes paths and logs them, without
        ''' touching the disk.
        ''' </summary>
        Private Sub New(properties As IPropertyProvider, logger As ILogger)
            Me.logger = logger

            logger.Information("ermittle Ordner für Printing Behandlung")

            ' This folder is only cleaned up, never synced.
            _rmPrintingPath = Path.Combine(properties.CommonApplicationData, "renriRix", "GeoMapperSE", "Templates", "Printing")
            _BackupParentDir = IO.Path.Combine(properties.BackupRootDir, "Printing Backups")

            _LocalPrintingDir = Path.Combine(properties.ApplicationData, "renriRix", "GEOmapperSE", "Templates", "Printing")
            logger.Debug("LocalPrintingDir: {0}", LocalPrintingDir)

            _OnlineRootPrintingDir = Path.Combine(properties.RootDir, "Templates", "Printing")

            logger.Debug("OnlineRootPrintingDir: {0}", OnlineRootPrintingDir)
        End Sub


        Public Sub DruckvorlagenCleanup()
            Try
                logger.TraceStart("DruckvorlagenCleanup")
                ' If cleanup of the first folder threw, the local folder is left untouched.
                If Not DruckvorlagenCleanup(_rmPrintingPath) Then Return
                DruckvorlagenCleanup(LocalPrintingDir)
            Finally
                logger.TraceStop("DruckvorlagenCleanup")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the folder is missing or every match was deleted, and False after any
        ''' exception, which is logged but not rethrown. Deletion stops at the first file that
        ''' fails, so files deleted before it stay deleted.
        ''' </summary>
        Public Function DruckvorlagenCleanup(path As String) As Boolean
            Try
                logger.TraceStart("DruckvorlagenCleanup")
                If IO.Directory.Exists(path) Then
                    ' Only the folder itself is searched, not its subfolders.
                    For Each filePath In Directory.GetFiles(path, "AT -*.PrintLayout", SearchOption.TopDirectoryOnly)
                        File.Delete(filePath)
                    Next
                End If
                Return True
            Catch ex As Exception
                logger.[Error](ex, "Info, Östereich Vorlagen cleanup nicht möglich.")
                Return False
            Finally
                logger.TraceStop("DruckvorlagenCleanup")
            End Try
        End Function
        Public Shared Async Function InitAsync(properties As IPropertyProvider, logger As ILogger) As Task(Of PrintingSync)
            Try
                logger.TraceStart("InitAsync")
                Dim cls = New PrintingSync(properties, logger)

                Dim configIniFile = Path.Combine(cls.OnlineRootPrintingDir, PrintingINIFilename)
                cls._PrintingSyncManager = Await SyncDirectory.InitAsync(properties, logger, cls.OnlineRootPrintingDir, configIniFile, "")

                ' If there is no current group, Nothing is passed.
                Funktionen.CheckDefaults.UpdatePrintingSync_2023_09_14(cls.PrintingSyncManager.CurrentGroup?.OnlineTarget)

                Return cls
            Finally
                logger.TraceStop("InitAsync")
            End Try
        End Function

        Public Async Function SyncPrintingAsync(source As String, target As String) As Task
            Try
                logger.TraceStart("SyncPrintingAsync")
                ' When syncing is disabled, the template cleanup is skipped as well.
                If Not PrintingSyncManager.isEnabled Then Return

                DruckvorlagenCleanup()

                Await PrintingSyncManager.SyncAsync(source, target, BackupParentDir, Konstanten.backupRetentionDays)
            Finally
                logger.TraceStop("SyncPrintingAsync")
            End Try
        End Function

        Public Async Function DownloadPrintingAsync() As Task
            Try
                logger.TraceStart("DownloadPrintingAsync")

                ' Download direction: the current group's online target is the source and the
                ' local folder is the target.
                Await SyncPrintingAsync(PrintingSyncManager.CurrentGroup?.OnlineTarget, LocalPrintingDir)
            Finally
                logger.TraceStop("DownloadPrintingAsync")
            End Try
        End Function

        Public Async Function UploadPrintingAsync() As Task
            Try
                logger.TraceStart("UploadPrintingAsync")

                ' Upload direction: the arguments are swapped, so the local folder is the source.
                Await SyncPrintingAsync(LocalPrintingDir, PrintingSyncManager.CurrentGroup?.OnlineTarget)
            Finally
                logger.TraceStop("UploadPrintingAsync")
            End Try
        End Function

    End Class
End Namespace
