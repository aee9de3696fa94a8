Imports System.IO

Namespace Sync

    ''' <summary>
    ''' Gleicht einen Ordner mit Unterordnern (Druckvorlagen) zwischen Gruppe und Benutzer ab.
    ''' </summary>
    Public Class SyncDirectory
        Inherits SyncGroups

        ''' <summary>
        ''' Passes every argument on unchanged; the base constructor does all the setup.
        ''' </summary>
        Public Sub New(properties As IPropertyProvider, logger As ILogger, onlineRootDir As String, iniPath As String, relativePath As String)
            MyBase.New(properties, logger, onlineRootDir, iniPath, relativePath)
        End Sub

        ''' <summary>
        ''' Awaits LadenAsync before the instance is returned, so a caller never gets a
        ''' SyncDirectory on which it has not yet run.
        ''' </summary>
        Public Shared Async Function InitAsync(properties As IPropertyProvider, logger As ILogger, onlineRootDir As String, ini As String, relativePath As String) As Task(Of SyncDirectory)
            Dim res As New SyncDirectory(properties, logger, onlineRootDir, ini, relativePath)
            Await res.LadenAsync()
            Return res
        End Function

        ''' <summary>
        ''' The backup folder is worked out before the existence check, so that call happens even
        ''' when source is missing; a missing source then returns without copying anything.
        ''' </summary>
        Public Async Function SyncAsync(source As String, target As String, backupParentDir As String, days As Integer) As Task
            Dim backupDir = SicherungsordnerErmitteln(backupParentDir, days)
            If Not Directory.Exists(source) Then Return
            Await Task.Run(Sub()
                               ' Normalising to a full path with exactly one trailing separator
                               ' makes Substring(quelle.Length) a relative path without a leading
                               ' separator, e.g. source C:\T and file C:\T\A4\Hoch.PrintLayout
                               ' give A4\Hoch.PrintLayout.
                               Dim quelle = Path.GetFullPath(source).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                               For Each datei In Directory.GetFiles(quelle, "*", SearchOption.AllDirectories)
                                   Dim relativ = datei.Substring(quelle.Length)
                                   ' The same relative path is used below target and below the
                                   ' backup folder, so both mirror the source's subfolder layout.
                                   KopiereWennNeuer(datei, Path.Combine(target, relativ), Path.Combine(backupDir, relativ))
                               Next
                           End Sub)
        End Function

    End Class

End Namespace
