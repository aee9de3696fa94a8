Imports IXRITRA.GEOmapperStart

Public Interface IPropertyProvider

#Region "Pfade"
    ''' <summary>
    ''' This region and the next contain only read-only strings, so callers cannot redirect any of
    ''' these paths through this interface.
    ''' </summary>
    ReadOnly Property ApplicationData As String
    ReadOnly Property LocalApplicationData As String
    ReadOnly Property CommonApplicationData As String
    ReadOnly Property TempPath As String

#End Region

#Region "Pfade, lokale Dateien"
    ReadOnly Property RootDir As String
    ReadOnly Property LocalConfig As String
    ReadOnly Property GEOmapperServiceConnections As String
    ReadOnly Property RMdataKonfiguration As String
    ReadOnly Property KonfigOrdner As String
    ReadOnly Property LetztesEXEUpdatePath As String
    ReadOnly Property LetztesKonfigUpdatePath As String
    ReadOnly Property BackupRootDir As String

    ReadOnly Property GEOmapperStartExePfad As String

    '''<summary>
    ''' BIn ich Update? Wenn ja Start ich dann die Update GEOmapperStart Exe oder nicht.
    ''' </summary>
    ReadOnly Property UpdateFilePath As String

#End Region

#Region "Weitere Eigenschaften"
    ReadOnly Property IsUpdateMode As Boolean
    ReadOnly Property IsSilentMode As Boolean

    ''' <summary>
    ''' This is one of only six settable members, together with msiVerPath, GEOmapperSetupPath,
    ''' AdminStartNichtMöglich, StatusAnzeige and GEOmapperWurdeGestartet; all other members are
    ''' read-only.
    ''' </summary>
    Property InstallierteGEOmapperVersion As Version

    ReadOnly Property IstVerteiler As Boolean
#End Region

#Region "Pfade, die von der Registry gesetzt wurden"
    ReadOnly Property CurrentGEORGDokExPath As String
    ''' <summary>
    ''' Typed as eStartProgramme from the imported IXRITRA.GEOmapperStart namespace rather than as a
    ''' path string like its neighbours.
    ''' </summary>
    ReadOnly Property LaunchApplication As eStartProgramme
    ReadOnly Property MSIPaket As String

#End Region

#Region "Abhängigkeitsinjektion"
    ReadOnly Property self As String
    ReadOnly Property Online As Boolean
    Property msiVerPath As String
    Property GEOmapperSetupPath As String
    ReadOnly Property User As String
    ReadOnly Property IsAdmin As Boolean
    ReadOnly Property StartExeVersion As Version
    Property AdminStartNichtMöglich As Boolean
    ''' <summary>
    ''' Any IStatusUI implementation can be assigned after construction, which lets status text and
    ''' message boxes be routed elsewhere.
    ''' </summary>
    Property StatusAnzeige As IStatusUI
    ReadOnly Property DenyAdminStart As Boolean
    Property GEOmapperWurdeGestartet As Boolean
#End Region

    ''' <summary>
    ''' System.Version values compare component by component with the usual operators, so this can
    ''' be checked directly against StartExeVersion or InstallierteGEOmapperVersion.
    ''' </summary>
    ReadOnly Property UpdateVersion As Version

    ''' <summary>
    ''' Uses the plain EventHandler signature, so handlers receive only a sender and EventArgs.
    ''' </summary>
    Event ExitGEOmapper As EventHandler
End Interface
