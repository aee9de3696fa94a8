Namespace My.Resources

    ''' <summary>
    ''' Hand-written access to the art that the launcher carries as embedded files (Resources\*).
    ''' The icon and the splash image are blank placeholders.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private Function Lesen(name As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(name)
        End Function

        ''' <summary>
        ''' Das Programmsymbol für die Fenster des Launchers.
        ''' </summary>
        Friend ReadOnly Property GEOmapper_App_Icon As Icon
            Get
                Using stream = Lesen("GEOmapper_App_Icon.ico")
                    Return New Icon(stream)
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Die Splash-Grafik, die GEOmapper als GEOLAW-Splash.jpg anzeigt.
        ''' </summary>
        Friend ReadOnly Property GEOLAW_Splash As Byte()
            Get
                Using stream = Lesen("GEOLAW-Splash.jpg"), inhalt As New IO.MemoryStream
                    stream.CopyTo(inhalt)
                    Return inhalt.ToArray()
                End Using
            End Get
        End Property

    End Module

End Namespace
