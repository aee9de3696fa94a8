Namespace Sync

    ''' <summary>
    ''' Gleicht eine einzelne Datei (Favoriten, WMS-Dienste) zwischen Gruppe und Benutzer ab.
    ''' </summary>
    Public Class SyncFile
        Inherits SyncGroups

        Public Sub New(properties As IPropertyProvider, logger As ILogger, onlineRootDir As String, iniPath As String, relativePath As String)
            MyBase.New(properties, logger, onlineRootDir, iniPath, relativePath)
        End Sub

        ''' <summary>
        ''' Awaits LadenAsync before returning the instance, the same pattern as the directory
        ''' variant.
        ''' </summary>
        Public Shared Async Function InitAsync(properties As IPropertyProvider, logger As ILogger, onlineRootDir As String, ini As String, relativePath As String) As Task(Of SyncFile)
            Dim res As New SyncFile(properties, logger, onlineRootDir, ini, relativePath)
            Await res.LadenAsync()
            Return res
        End Function

        ''' <summary>
        ''' Unlike the directory variant, this does not check first whether source exists.
        ''' </summary>
        Public Async Function SyncAsync(source As String, target As String, backupParentDir As String, days As Integer) As Task
            Dim backupDir = SicherungsordnerErmitteln(backupParentDir, days)
            ' Keeps only the target's file name, so the backup copy sits directly in the backup
            ' folder; the copy itself runs on the thread pool.
            Await Task.Run(Sub() KopiereWennNeuer(source, target, IO.Path.Combine(backupDir, IO.Path.GetFileName(target))))
        End Function

    End Class

End Namespace
