Imports System.IO

Namespace IXRITRA.Dateisystem

    ''' <summary>
    ''' Überwacht sourceDir und kopiert jede neue oder geänderte Datei, die zum Filter passt, nach
    ''' targetDir. Zwei Proxies, gegeneinander gestartet, tauschen Dateien in beide Richtungen aus;
    ''' die Änderungen, die die Kopien des Gegenstücks auslösen, werden übergangen.
    ''' </summary>
    Public Class DateisystemProxy

        Private ReadOnly targetDir As String
        Private ReadOnly watcher As FileSystemWatcher
        Private counterpart As DateisystemProxy
        ''' <summary>
        ''' Dateiname und Änderungszeit der Kopien, die das Gegenstück hierher gelegt hat.
        ''' </summary>
        Private ReadOnly kopienDesGegenstücks As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(sourceDir As String, targetDir As String, filter As String)
            Me.targetDir = targetDir
            watcher = New FileSystemWatcher(sourceDir, filter) With {.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite}
            AddHandler watcher.Created, AddressOf Geändert
            AddHandler watcher.Changed, AddressOf Geändert
            AddHandler watcher.Renamed, AddressOf Geändert
        End Sub

        Public Sub Start(counterpart As DateisystemProxy)
            Me.counterpart = counterpart
            watcher.EnableRaisingEvents = True
        End Sub

        Public Sub [Stop]()
            watcher.EnableRaisingEvents = False
        End Sub

        Private Sub KopieAngekündigt(name As String, zeit As DateTime)
            SyncLock kopienDesGegenstücks
                kopienDesGegenstücks(name) = zeit
            End SyncLock
        End Sub

        Private Sub Geändert(sender As Object, e As FileSystemEventArgs)
            Try
                If Not File.Exists(e.FullPath) Then Return
                Dim zeit = File.GetLastWriteTimeUtc(e.FullPath)
                SyncLock kopienDesGegenstücks
                    Dim kopiezeit As DateTime
                    If kopienDesGegenstücks.TryGetValue(e.Name, kopiezeit) AndAlso kopiezeit = zeit Then Return
                End SyncLock
                ' File.Copy behält die Änderungszeit, daran erkennt das Gegenstück die Kopie.
                counterpart?.KopieAngekündigt(e.Name, zeit)
                File.Copy(e.FullPath, Path.Combine(targetDir, e.Name), True)
            Catch ex As IOException
                ' Die Datei wird noch geschrieben; das nächste Changed-Ereignis kopiert sie.
            End Try
        End Sub

    End Class

End Namespace
