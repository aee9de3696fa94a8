Namespace Klassen

    ''' <summary>
    ''' Beinhaltet die Daten einer HB Zeile, welche eine einzelne GEOmapper Version oder Konfiguration in der hb.txt beschreibt.
    ''' </summary>
    Public Class HB
        Public Type As String
        Public Name As String
        Public FileName As String
        Public Version As Version

        ''' <summary>
        ''' Parst eine HB Zeile, welche eine einzelne GEOmapper Version oder Konfiguration in der hb.txt beschreibt
        ''' </summary>
        ''' <param name="hbLine">Die HB Zeile zum parsen</param>
        ''' <returns>Die geparste HB Zeile als eigene Variable</returns>
        Public Shared Function Parse(ByVal hbLine As String, logger As ILogger) As HB
            ' Needs at least four ';'-separated fields, for example "a;b;c.exe;6.0.9057". Extra
            ' fields are ignored. A bad fourth field makes Version.Parse throw, and the Finally
            ' block still logs TraceStop.
            Try
                logger.TraceStart("Parse")
                Dim elems() As String = hbLine.Split(";"c)
                If elems.Length < 4 Then
                    Throw New ArgumentException("Falsch Formatierte HB line erhalten.")
                End If
                Dim newHB As New HB() With {
                    .Type = elems(0),
                    .Name = elems(1),
                    .FileName = elems(2),
                    .Version = Version.Parse(elems(3))
                }
                Return newHB
            Finally
                logger.TraceStop("Parse")
            End Try

        End Function
    End Class

End Namespace
