Imports System.IO

Namespace IXRITRA.Dateisystem

    ''' <summary>
    ''' Die .use-Datei neben einem Netzwerkprojekt: zeigt an, dass es über GEOmapper Start
    ''' geöffnet ist, von wem und seit wann.
    ''' </summary>
    Public Class UseDatei

        Private logger As ILogger
        Private lokaleUseDatei As String = Nothing

        Public ReadOnly Property Pfad As String

        Public Sub New(geodb3 As String, logger As ILogger)
            Me.logger = logger
            _Pfad = Path.ChangeExtension(geodb3, ".use")
        End Sub

        ''' <summary>
        ''' Schreibt Benutzer und Zeit neben das Netzwerkprojekt und in das lokale Verzeichnis.
        ''' </summary>
        Public Sub Sperre(localDir As String, geodb3 As String)
            Dim inhalt = {GetUser(), CStr(Now)}
            File.WriteAllLines(Pfad, inhalt)
            lokaleUseDatei = Path.Combine(localDir, Path.GetFileName(Pfad))
            File.WriteAllLines(lokaleUseDatei, inhalt)
            logger.Debug("Projekt gesperrt: {0}", geodb3)
        End Sub

        Public Sub Entsperre()
            For Each datei In {Pfad, lokaleUseDatei}
                If datei IsNot Nothing AndAlso File.Exists(datei) Then File.Delete(datei)
            Next
        End Sub

        ''' <summary>
        ''' Benutzer und Zeitpunkt aus der .use-Datei, oder Nothing, wenn es sie nicht gibt.
        ''' </summary>
        Public Function GetUseInfo() As String()
            If Not File.Exists(Pfad) Then Return Nothing
            Return File.ReadAllLines(Pfad)
        End Function

        ''' <summary>
        ''' True, wenn ein anderer Benutzer das Projekt geöffnet hat. Die eigene .use-Datei (nach
        ''' einem Absturz) sperrt nicht.
        ''' </summary>
        Public Function IstGesperrt() As Boolean
            Dim info = GetUseInfo()
            Return info IsNot Nothing AndAlso Not String.Equals(info.FirstOrDefault(), GetUser(), StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
