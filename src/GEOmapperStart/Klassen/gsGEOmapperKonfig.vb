Imports GEOmapper_Start.Structs

Namespace Klassen

    ''' <summary>
    ''' Repraesentiert eine GEOmapper Konfiguration.
    ''' </summary>
    ''' <remarks>
    ''' [KONFIGURATION DIE IN BETRIEB GENOMMEN WERDEN MUSS WENN UPDATE]
    ''' [KONFIGURATION DIE IN KOOPERATION MIT REMOTE BEIM START MIT UPDATE-DIALOG GELADEN WERDEN MUSS]
    ''' [KONFIGURATION DIE IN KOOPERATION MIT REMOTE BEIM START OHNE UPDATE-DIALOG GELADEN WERDEN MUSS]
    ''' </remarks>
    Public Class gsGEOmapperKonfig

        ''' <summary>
        ''' Prefix fuer Konfiguration welche bei GEOmapper deinstallation installiert werden muss
        ''' </summary>
        Public Const InstallKonfigTmpPrefix As String = "GEOmapper_konfiguration"

        ''' <summary>
        ''' Pfad zur Konfigurationsdatei in der remote Hb
        ''' </summary>
        Public path As String

        ''' <summary>
        ''' Name der Konfigurationsdatei, mit Endung. ("Ver_GEOmapper_v6.0.9057_md.exe")
        ''' </summary>
        Public konfigFile As String

        ''' <summary>
        ''' Name der Konfiguration. Ohne Format-Details. ("Ver_GEOmapper_v6.0.9057_md")
        ''' </summary>
        Public konfigName As String

        ''' <summary>
        ''' Konfiguration die ggf. auf der Ressource landet
        ''' </summary>
        Public konfigurationRemote As rmKonfigVerDatei

        ''' <summary>
        ''' Lokale Konfiguration die in %LocalApplicationData% gecached ist, oder ggf. im RootDir liegt, nur für die MSI-Installation relevant
        ''' </summary>
        Public konfigurationLokal As rmKonfigVerDatei

        Private properties As IPropertyProvider = Nothing

        ''' <summary>
        ''' Private, so instances come only from ParseFromKonfig.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Shared Function ParseFromKonfig(konfigExePath As String, properties As IPropertyProvider) As gsGEOmapperKonfig
            Dim konfig As New gsGEOmapperKonfig
            konfig.properties = properties
            konfig.path = konfigExePath

            'z.B. "Ver_GEOmapper_v6.0.9057_md.exe"
            konfig.konfigFile = IO.Path.GetFileName(konfigExePath)
            konfig.konfigName = IO.Path.GetFileNameWithoutExtension(konfigExePath)

            'Ver_GEOmapper_v6.0.9057_md
            Dim konfigName() As String = konfig.konfigName.Split("_"c)
            ' The file name must contain at least two underscores, or this indexing throws
            ' IndexOutOfRangeException. The type is the last part ("md").
            konfig.konfigurationRemote.konfigurationName = konfigName(1)
            konfig.konfigurationRemote.typ = konfigName(konfigName.Length - 1)
            ' The version comes from the file's ProductVersion, not from its name. An empty or
            ' non-numeric value throws here.
            konfig.konfigurationRemote.version = New Version(FileVersionInfo.GetVersionInfo(konfigExePath).ProductVersion.Trim)
            ' rmDateiBezeichnung reads name, typ and version, so all three must be set before this
            ' line.
            konfig.konfigurationRemote.localPath = IO.Path.Combine(properties.LocalConfig, konfig.konfigurationRemote.rmDateiBezeichnung)

            ' konfigurationLokal is a structure field, so FindLocal updates it in place. Calling
            ' FindLocal on a copy would lose the changes.
            konfig.konfigurationLokal.FindLocal(konfig.konfigurationRemote, properties.LocalConfig)


            Return konfig
        End Function


    End Class

End Namespace
