Namespace Klassen

    ''' <summary>
    ''' Repraesentiert die Logik, ob der GEOmapper gesperrt ist. Prüft, ob eine Lockdatei neben der Datenbankdatei existiert.
    ''' </summary>
    Public Class RMlock

        Public Sub New(GeoDB3Path As String, logger As ILogger)
            Me.logger = logger
            _DB3 = GeoDB3Path
            ' Replaces the database extension, for example "project.geodb3" becomes
            ' "project.rmLOCK". A path without an extension gets ".rmLOCK" appended.
            _lockDatei = System.IO.Path.ChangeExtension(GeoDB3Path, ".rmLOCK")
        End Sub

        Private logger As ILogger

        ''' <summary>
        ''' Struktur, welche die Lock Information beinhaltet
        ''' </summary>
        Public Structure RMLockInfo
            Public dateiName As String
            Public benutzerName As String
            Public geöffnetSeit As String
        End Structure

        Private _lockDatei As String = ""

        Private _DB3 As String = ""

        ''' <summary>
        ''' Provides true if the locked file exists, otherwise, provides false.
        ''' </summary>
        Public Function IsLocked() As Boolean
            Dim ret As Boolean = System.IO.File.Exists(_lockDatei)
            If ret Then
                logger.Information(".rmLOCK-Datei gefunden, Projekt ist bereits geöffnet")
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Liest aus der .rmLOCK Datei Name des Nutzers, und Zeitpunkt, an welchem die Datei erzeugt wurde.
        ''' </summary>
        Public Function GetLockInfo() As RMLockInfo
            ' When no lock file exists, the returned structure has all fields Nothing.
            Dim ret As New RMLockInfo
            If IsLocked() Then
                Dim lines() As String
                ' FileShare.ReadWrite allows reading while another process still holds the lock
                ' file open for writing.
                Using fs = New IO.FileStream(_lockDatei, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using sr = New IO.StreamReader(fs)
                        ' Splits on CR only. With CRLF line ends, the LF stays at the start of the
                        ' second entry, and Trim removes it.
                        lines = sr.ReadToEnd.Split(CChar(vbCr))
                    End Using
                End Using
                ret.dateiName = IO.Path.GetFileName(_DB3)
                ' A lock file with fewer than two lines throws IndexOutOfRangeException here.
                ret.benutzerName = lines(0).Trim()
                ret.geöffnetSeit = lines(1).Trim()
            End If
            Return ret
        End Function
    End Class

End Namespace
