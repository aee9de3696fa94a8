Imports System.IO

Namespace IXRITRA.Dateisystem

    ''' <summary>
    ''' Überwacht sourceDir und kopiert jede neue oder geänderte Datei, die zum Filter passt, nach
    ''' targetDir. Zwei Proxies, gegeneinander gestartet, tauschen Dateien in beide Richtungen aus.
    ''' </summary>
    Public Class DateisystemProxy

        Private ReadOnly targetDir As String
        Private ReadOnly watcher As FileSystemWatcher
        Private sperre As New Object

        Public Sub New(sourceDir As String, targetDir As String, filter As String)
            Me.targetDir = targetDir
            watcher = New FileSystemWatcher(sourceDir, filter) With {.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite}
            AddHandler watcher.Created, AddressOf Geändert
            AddHandler watcher.Changed, AddressOf Geändert
            AddHandler watcher.Renamed, AddressOf Geändert
        End Sub

        ''' <summary>
        ''' Beginnt die Überwachung. Beide kopieren unter derselben Sperre, und eine Kopie behält die
        ''' Änderungszeit ihres Originals: die Kopien des Gegenstücks (counterpart) sind daher nie
        ''' neuer als das Original und werden nicht zurückkopiert.
        ''' </summary>
        Public Sub Start(counterpart As DateisystemProxy)
            sperre = counterpart.sperre
            watcher.EnableRaisingEvents = True
        End Sub

        Public Sub [Stop]()
            watcher.EnableRaisingEvents = False
        End Sub

        Private Sub Geändert(sender As Object, e As FileSystemEventArgs)
            Dim ziel = Path.Combine(targetDir, Path.GetFileName(e.FullPath))
            ' Solange die Datei noch geschrieben wird, schlägt das Kopieren fehl: dann wird es nach
            ' einer Pause wiederholt, bis zu fünf Sekunden lang.
            For versuch = 1 To 20
                Try
                    SyncLock sperre
                        If Not File.Exists(e.FullPath) OrElse
                           (File.Exists(ziel) AndAlso File.GetLastWriteTimeUtc(ziel) >= File.GetLastWriteTimeUtc(e.FullPath)) Then Return
                        File.Copy(e.FullPath, ziel, True)
                    End SyncLock
                    Return
                Catch ex As IOException
                    Threading.Thread.Sleep(250)
                End Try
            Next
        End Sub

    End Class

End Namespace
