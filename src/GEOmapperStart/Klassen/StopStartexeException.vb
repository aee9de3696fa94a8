Namespace Klassen

    ''' <summary>
    ''' Eine Spezielle Exception für den Fall, dass die GEOmapper Start.exe geschlossen werden soll.
    ''' </summary>
    Public Class StopStartexeException
        Inherits Exception

        ''' <summary>
        ''' Carries no message; the exception type alone tells the caller to close the launcher.
        ''' </summary>
        Public Sub New()
        End Sub

    End Class

End Namespace
