Namespace Klassen

    ''' <summary>
    ''' Die Exception um das Update der GEOmapper Start.exe während des LaunchVorgangs zu veranlassen.
    ''' </summary>
    Public Class GEOmapperStartEXEUpdateDurchführen_Update
        Inherits Exception

        ''' <summary>
        ''' These exceptions carry no message. The exception type alone selects the action taken by
        ''' whoever catches it.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    Public Class GEOmapperStartEXEUpdateDurchführen_Exe
        Inherits Exception

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Die Exception um einen Neustart als Admin zu erzwingen.
    ''' </summary>
    Public Class AlsAdminNeustartenException
        Inherits Exception

        ''' <summary>
        ''' Thrown to trigger a restart as administrator; the caller acts on the type alone.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Signalisiert, dass GEOmapper fehlt.
    ''' </summary>
    Public Class GEOmapperInstallieren
        Inherits Exception

        Public Sub New()

        End Sub
    End Class

End Namespace
