Imports System.IO

Namespace IXRITRA.Dateisystem

    ''' <summary>
    ''' Überwacht sourceDir und kopiert jede neue oder geänderte Datei, die zum Filter passt, nach
    ''' targetDir. Zwei Proxies, gegeneinander gestartet, tauschen Dateien in beide Richtungen aus.
    ''' </summary>
    Public Class DateisystemProxy

        Private ReadOnly targetDir As String
        Private ReadOnly watcher As FileSystemWatcher

        Public Sub New(sourceDir As String, targetDir As String, filter As String)
            Me.targetDir = targetDir
            watcher = New FileSystemWatcher(sourceDir, filter) With {.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite}
            AddHandler watcher.Created, AddressOf Geändert
            AddHandler watcher.Changed, AddressOf Geändert
            AddHandler watcher.Renamed, AddressOf Geändert
        End Sub

        ''' <summary>
        ''' Beginnt die Überwachung. Die Kopien des Gegenstücks (counterpart) behalten ihre
        ''' Änderungszeit und sind daher nicht neuer als ihr Original: sie werden nicht zurückkopiert.
        ''' </summary>
        Public Sub Start(counterpart As DateisystemProxy)
            watcher.EnableRaisingEvents = True
        End Sub

        Public Sub [Stop]()
            watcher.EnableRaisingEvents = False
        End Sub

        Private Sub Geändert(sender As Object, e As FileSystemEventArgs)
            Dim ziel = Path.Combine(targetDir, Path.GetFileName(e.FullPath))
            Try
                SyncLock watcher
                    If Not File.Exists(e.FullPath) OrElse
                       (File.Exists(ziel) AndAlso File.GetLastWriteTimeUtc(ziel) >= File.GetLastWriteTimeUtc(e.FullPath)) Then Return
                    File.Copy(e.FullPath, ziel, True)
                End SyncLock
            Catch ex As IOException
                ' Die Datei wird noch geschrieben; das nächste Changed-Ereignis kopiert sie.
            End Try
        End Sub

    End Class

End Namespace
