Imports IXRITRA.GEOmapperStart
Imports System.Security.Principal

Namespace Klassen

    ''' <summary>
    ''' Supplies the launcher's paths, versions and mode flags. Most members compute their value on
    ''' first read and keep it for the life of the instance. RootDir and self are fixed when the
    ''' instance is constructed.
    ''' </summary>
    Public Class DefaultPropertyProvider
        Implements IPropertyProvider

        ''' <summary>
        ''' Cache for the current path to the per registry defined DocumentationExchange directory.
        ''' </summary>
        Private Shared _CurrentGEORGDokExPath As String = Nothing

        ''' <summary>
        ''' Used for trace and debug output by the property getters below.
        ''' </summary>
        Private logger As DefaultLogger

        Friend Sub New(logger As DefaultLogger)

            Me.logger = logger

        End Sub

        ''' <summary>
        ''' %appdata% = C:\Users\nutzername\AppData\Roaming
        ''' </summary>
        Public ReadOnly Property ApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) Implements IPropertyProvider.ApplicationData


        ''' <summary>
        ''' %appdata;local% = C:\Users\nutzername\AppData\Local
        ''' </summary>
        ''' <remarks>
        ''' %local;app;data% = C:\Users\nutzername\AppData\Local\
        ''' </remarks>
        Public ReadOnly Property LocalApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) Implements IPropertyProvider.LocalApplicationData

        ''' <summary>
        ''' %common;appdata% = C:\ProgramData
        ''' </summary>
        Public ReadOnly Property CommonApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) Implements IPropertyProvider.CommonApplicationData

        ''' <summary>
        ''' %TEMP% = C:\Users\username\AppData\Local\Temp\   
        ''' </summary>
        Public ReadOnly Property TempPath As String = System.IO.Path.GetTempPath Implements IPropertyProvider.TempPath

        ''' <summary>
        ''' der Fundort der GEOmapper Start.exe Datei
        ''' </summary>
        Public ReadOnly Property RootDir As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) Implements IPropertyProvider.RootDir

        ''' <summary>
        ''' beinhaltet die Unterverzeichnisse aller Konfigurationen
        ''' </summary>
        Public ReadOnly Property LocalConfig As String = "C:\ProgramData\renriRix\GeoMapperSE" Implements IPropertyProvider.LocalConfig

        ''' <summary>
        ''' beinhaltet den Pfad zu ServiceConnections.xml
        ''' </summary>
        ''' <value>%CommonApplicationData%\renriRix\GeoMapperSE\Settings\ServiceConnections.xml</value>
        Public ReadOnly Property GEOmapperServiceConnections As String Implements IPropertyProvider.GEOmapperServiceConnections
            Get
                ' Built on every read from the common application data folder. LocalConfig, by
                ' contrast, is a fixed literal path.
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "renriRix", "GeoMapperSE", "Settings", "ServiceConnections.xml")
            End Get
        End Property

        ''' <summary>
        ''' beinhaltet den Pfad zu renririx_konfiguration.xml
        ''' </summary>
        ''' <value>%ApplicationData%\renriRix\GeoProject\renririx_konfiguration.xml</value>
        Public ReadOnly Property RenriRixKonfiguration As String Implements IPropertyProvider.RMdataKonfiguration
            Get
                ' Lies in the per-user roaming folder, so each Windows user has a separate file.
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "renriRix", "GeoProject", "renririx_konfiguration.xml")
            End Get
        End Property

        ''' <summary>
        ''' Ordner GEOmapper Konfig im RootOrdner von GEOmapper Start.exe.
        ''' Hier werden durch Update installierbare GEOmapper Konfiguration downgeloadet 
        ''' </summary>
        Public ReadOnly Property KonfigOrdner As String Implements IPropertyProvider.KonfigOrdner
            Get
                ' Built from RootDir, the folder of GEOmapper Start.exe, whatever the working
                ' directory is.
                Return IO.Path.Combine(RootDir, "GEOmapper Konfig")
            End Get
        End Property


        ''' <summary>
        ''' Pfad zur LetztesEXEUpdate.txt Datei in "GEOmapper Konfig" Ordner
        ''' </summary>
        Public ReadOnly Property LetztesEXEUpdatePath As String Implements IPropertyProvider.LetztesEXEUpdatePath
            Get
                Return IO.Path.Combine(KonfigOrdner, "LetztesEXEUpdate.txt")
            End Get
        End Property

        ''' <summary>
        ''' Pfad zur LetztesUpdate.txt Datei in "GEOmapper Konfig" Ordner
        ''' </summary>
        Public ReadOnly Property LetztesKonfigUpdatePath As String Implements IPropertyProvider.LetztesKonfigUpdatePath
            Get
                Return IO.Path.Combine(KonfigOrdner, "LetztesUpdate.txt")
            End Get
        End Property


        ''' <summary>
        ''' Backup Verzeichnis in %LocalApplicationData%
        ''' </summary>
        Private _backupRootDir As String = Nothing
        ''' <summary>
        ''' Cached on first read. It lies in the per-user local application data folder, not next to
        ''' the executable.
        ''' </summary>
        Public ReadOnly Property BackupRootDir As String Implements IPropertyProvider.BackupRootDir
            Get
                If _backupRootDir Is Nothing Then
                    Dim laPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                    _backupRootDir = IO.Path.Combine(laPath, "IXRITRA", "GEOmapper Start")
                End If
                Return _backupRootDir
            End Get
        End Property

        Private _GEOmapperStartExePfad As String = Nothing
        Public ReadOnly Property GEOmapperStartExePfad As String Implements IPropertyProvider.GEOmapperStartExePfad
            Get
                ' Only the path is composed here; the file does not have to exist.
                If _GEOmapperStartExePfad Is Nothing Then
                    _GEOmapperStartExePfad = IO.Path.Combine(RootDir, "GEOmapper Start.exe")
                End If
                Return _GEOmapperStartExePfad
            End Get
        End Property

        Private _UpdateFilePath As String = Nothing
        Public ReadOnly Property UpdateFilePath As String Implements IPropertyProvider.UpdateFilePath
            Get
                ' Only the path is composed here; UpdateVersion is what fails if Update.exe is
                ' absent.
                If _UpdateFilePath Is Nothing Then
                    _UpdateFilePath = IO.Path.Combine(RootDir, Konstanten.DateinameFürUpdate)
                End If
                Return _UpdateFilePath
            End Get
        End Property

        Private _IsUpdateMode As Boolean? = Nothing
        Public ReadOnly Property IsUpdateMode As Boolean Implements IPropertyProvider.IsUpdateMode
            Get
                ' Computed once. It is True when this process's own file is named Update.exe, in
                ' any letter case, because both sides are lowered before comparing.
                If _IsUpdateMode Is Nothing Then
                    _IsUpdateMode = IO.Path.GetFileName(Me.self).ToLower = Konstanten.DateinameFürUpdate.ToLower
                End If
                Return _IsUpdateMode.Value
            End Get
        End Property

        Private _IsSilentMode As Boolean? = Nothing

        ''' <summary>
        ''' Gibt an, ob ein Kommandozeilenargument mitgegeben wurde, welches
        ''' bewirkt, dass alle Meldungsausgaben niemals dargestellt werden.
        ''' </summary>
        ''' <returns>True, falls es keine Ausgabe geben soll, False ansonsten.</returns>
        Public ReadOnly Property IsSilentMode As Boolean Implements IPropertyProvider.IsSilentMode
            Get
                ' The Finally block logs TraceStop even if reading the command line throws, so
                ' start and stop traces stay paired.
                Try
                    logger.TraceStart("IsSilentMode")
                    ' The command line is evaluated only once per instance. Later reads return the
                    ' cached result.
                    If _IsSilentMode Is Nothing Then
                        _IsSilentMode = Funktionen.GetCommandLine.Contains(Konstanten.cmdSilent)
                    End If
                    logger.Debug("Kein Dialog: {0}", _IsSilentMode)

                    Return _IsSilentMode.Value
                Finally
                    logger.TraceStop("IsSilentMode")
                End Try
            End Get
        End Property

        Private _InstallierteGEOmapperVersion As Version = Nothing

        ''' <summary>
        ''' Gibt die aktuell installierte Version von GEOmapper zurück.
        ''' </summary>
        ''' <returns>Version, oder 0,0,0,0 falls GEOmapper nicht installiert ist.</returns>
        Public Property InstallierteGEOmapperVersion As Version Implements IPropertyProvider.InstallierteGEOmapperVersion
            Get
                logger.TraceStart("InstallierteGEOmapperVersion")

                ' A Nothing cache triggers the lookup. A value set through the setter is returned
                ' as is, without reading the file.
                If (_InstallierteGEOmapperVersion Is Nothing) Then
                    Dim geomapperExePath As String = Funktionen.FileSystem.GetGeomapperExe
                    If geomapperExePath IsNot Nothing Then
                        ' Version.Parse throws if the file has no numeric file version. The cache
                        ' then stays Nothing, and the next read tries again.
                        _InstallierteGEOmapperVersion = Version.Parse(FileVersionInfo.GetVersionInfo(geomapperExePath).FileVersion)
                    Else
                        ' New Version() is 0.0, which compares lower than any real version.
                        ' Callers can use it to mean "not installed".
                        _InstallierteGEOmapperVersion = New Version()
                    End If
                End If

                logger.Debug("Installierte GEOmapper Version: {0}", _InstallierteGEOmapperVersion)
                logger.TraceStop("InstallierteGEOmapperVersion")

                Return _InstallierteGEOmapperVersion
            End Get
            Set(value As Version)
                ' Assigning Nothing forces the next read to query the executable again.
                _InstallierteGEOmapperVersion = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, ob GEOmapper auf diesem System als Verteiler installiert wurde.
        ''' </summary>
        ''' <returns>True, wenn GEOmapper als Verteiler installiert wurde, False wenn nicht.</returns>
        Public ReadOnly Property IstVerteiler As Boolean Implements IPropertyProvider.IstVerteiler
            Get
                logger.TraceStart("IstVerteiler")
                Dim ret As Boolean = False
                ' Not cached. File existence is checked on every read, against the MSI chosen for
                ' this process's bitness.
                If (Not String.IsNullOrWhiteSpace(MSIPaket)) AndAlso
                           IO.File.Exists(MSIPaket) Then
                    ret = True
                End If
                logger.Debug("Ist Verteiler: {0}", ret)
                logger.TraceStop("IstVerteiler")

                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Gibt den aktuell durch GEOmapper registrierten DokumentationsAbgleichsPfad zurück.
        ''' </summary>
        ''' <returns>Der Pfad des DokumentationsAbgleichsPfades, welcher in der Registry hinterlegt ist, oder Nothing, falls kein solcher Pfad hinterlegt ist.</returns>
        Public ReadOnly Property CurrentGEORGDokExPath As String Implements IPropertyProvider.CurrentGEORGDokExPath
            Get
                logger.TraceStart("CurrentGEORGDokExPath")
                ' The value is consumed: it is read once and then removed from the registry. The
                ' cache is Shared, so all instances in the process see the first result. The
                ' delete also runs when the read failed. If the read yields Nothing, the next
                ' access repeats both steps.
                If _CurrentGEORGDokExPath Is Nothing Then
                    Try
                        _CurrentGEORGDokExPath = RegistryFunktionen.GetDokExPfad()
                    Catch ex As Exception
                        logger.Error(ex)
                    End Try
                    Try
                        RegistryFunktionen.DeleteRegKeyDokExPfad()
                    Catch ex As Exception
                        logger.Error(ex)
                    End Try
                End If
                logger.Debug("Aktueller DokEx Pfad: {0}", _CurrentGEORGDokExPath)
                logger.TraceStop("CurrentGEORGDokExPath")
                Return _CurrentGEORGDokExPath
            End Get
        End Property

        Private _LaunchApplication As eStartProgramme? = Nothing
        ''' <summary>
        ''' Aktuell eingetragener Startprogramm Wert in der Registry, oder OhneIXRITRA,
        ''' falls der Wert nicht gelesen oder entfernt werden konnte.
        ''' </summary>
        Public ReadOnly Property LaunchApplication As eStartProgramme Implements IPropertyProvider.LaunchApplication
            Get
                logger.TraceStart("LaunchApplication")

                ' Read-then-delete, as for the DokEx path, but cached per instance. A failure in
                ' either step yields OhneIXRITRA, even when the read itself succeeded.
                If (_LaunchApplication Is Nothing) Then
                    Try
                        _LaunchApplication = RegistryFunktionen.GetStartProgramm()
                    Catch ex As Exception
                        logger.Error(ex)
                        _LaunchApplication = eStartProgramme.OhneIXRITRA
                    End Try

                    Try
                        RegistryFunktionen.DeleteRegKeyStartProgramm()
                    Catch ex As Exception
                        logger.Error(ex)
                        _LaunchApplication = eStartProgramme.OhneIXRITRA
                    End Try
                End If

                logger.Debug("Startanwendung: {0}", _LaunchApplication)

                logger.TraceStop("LaunchApplication")

                Return _LaunchApplication.Value
            End Get
        End Property

        Private _MSIPaket As String = Nothing
        Public ReadOnly Property MSIPaket As String Implements IPropertyProvider.MSIPaket
            Get
                If String.IsNullOrWhiteSpace(_MSIPaket) Then
                    logger.TraceStart("MSIPaket")
                    Dim path As String = RootDir
                    ' IntPtr.Size is 8 only in a 64-bit process. A 32-bit process on 64-bit
                    ' Windows therefore picks the 32-bit package.
                    If IntPtr.Size = 8 Then
                        path = IO.Path.Combine(path, "SupportFiles", "GeoMapper64Setup.msi")
                    Else
                        path = IO.Path.Combine(path, "SupportFiles", "GeoMapper32Setup.msi")
                    End If

                    _MSIPaket = path
                    logger.Debug("MSI Paket: {0}", _MSIPaket)
                    logger.TraceStop("MSIPaket")
                End If

                Return _MSIPaket
            End Get
        End Property

        ''' <summary>
        ''' This is the full path of the running executable's main module. IsUpdateMode is derived
        ''' from it.
        ''' </summary>
        Public ReadOnly Property self As String = Process.GetCurrentProcess.MainModule.FileName Implements IPropertyProvider.self

        ''' <summary>
        ''' UseDefault means "not yet checked". Assigning a Boolean stores True as -1
        ''' (TriState.True) and False as 0 (TriState.False).
        ''' </summary>
        Private Property _Online As TriState = TriState.UseDefault
        Public ReadOnly Property Online As Boolean Implements IPropertyProvider.Online
            Get
                ' The online check runs once per instance. A failed check keeps reporting offline
                ' until a new instance is created.
                If _Online = TriState.UseDefault Then
                    _Online = Funktionen.IsOnline(New WebServiceProvider())
                End If
                ' The conversion back to Boolean treats any non-zero TriState as True.
                Return _Online
            End Get
        End Property

        Private _msiVerPath As String = Nothing
        ''' <summary>
        ''' Gibt den Pfad der Ver Datei zurück. 
        ''' </summary>
        Public Property msiVerPath As String Implements IPropertyProvider.msiVerPath
            Get
                If _msiVerPath Is Nothing Then
                    ' GetFiles throws DirectoryNotFoundException if SupportFiles is missing. With
                    ' several Ver_* files, which one comes first is not specified. If none match,
                    ' the result is Nothing and the next read searches again.
                    _msiVerPath = IO.Directory.GetFiles(IO.Path.Combine(RootDir, "SupportFiles"), "Ver_*", IO.SearchOption.TopDirectoryOnly).FirstOrDefault()
                End If
                Return _msiVerPath
            End Get
            Set(value As String)
                _msiVerPath = value
            End Set
        End Property


        Private _GEOmapperSetupPath As String = Nothing
        ''' <summary>
        ''' Provides the file path of the GEOmapper setup.exe file, or null if there is no setup exe in the current directory.
        ''' </summary>
        Public Property GEOmapperSetupPath() As String Implements IPropertyProvider.GEOmapperSetupPath
            Get
                If (String.IsNullOrWhiteSpace(_GEOmapperSetupPath)) Then
                    ' If nothing matches, Nothing is cached, so the next read searches again.
                    ' Setting an empty string also forces a new search.
                    _GEOmapperSetupPath = IO.Directory.GetFiles(RootDir, "GeoMapperSetup*.exe", IO.SearchOption.TopDirectoryOnly).FirstOrDefault
                End If
                Return _GEOmapperSetupPath
            End Get
            Set(value As String)
                _GEOmapperSetupPath = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, was durch Neustarten von GEOmapper verlohren geht.
        ''' </summary>
        ''' <param name="e">Leer.</param>
        Public Event ExitGEOmapper As EventHandler Implements IPropertyProvider.ExitGEOmapper

        Private _User As String = Nothing

        ''' <summary>
        ''' Gibt den Benutzernamen an, unter dem das Programm ausgeführt wird. 
        ''' </summary>
        ''' <value>%USERNAME%</value>
        ''' <returns>Nothing, wenn der Benutzername nicht ausgelesen werden konnte.</returns>
        Public ReadOnly Property User As String Implements IPropertyProvider.User
            Get
                If _User Is Nothing Then
                    _User = Funktionen.GetUser()
                    ' An empty string marks "lookup done, no name", so GetUser is called only
                    ' once. Callers still receive Nothing.
                    If _User Is Nothing Then
                        _User = ""
                    End If
                End If

                If String.IsNullOrWhiteSpace(_User) Then
                    Return Nothing
                Else
                    Return _User
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gibt an, ob die aktuelle Instanz eine Admin ist
        ''' </summary>
        Public ReadOnly Property IsAdmin As Boolean Implements IPropertyProvider.IsAdmin
            Get
                Dim ret As Boolean = False
                Try
                    logger.TraceStart("IsAdmin")
                    ' Under UAC, an administrator running without elevation has a filtered token,
                    ' so this returns False until the process is elevated.
                    ret = New WindowsPrincipal(WindowsIdentity.GetCurrent).IsInRole(WindowsBuiltInRole.Administrator)
                    Return ret
                Finally
                    logger.Debug("istAdmin {0}", ret)
                    logger.TraceStop("IsAdmin")
                End Try

            End Get
        End Property

        ''' <summary>
        ''' Gibt die aktuelle Version der startexe als Version zurück
        ''' </summary>
        ''' <remarks>Die Versionsnummer wird aus der GEOmapper Start.exe ausgelesen</remarks>
        Public ReadOnly Property StartExeVersion As Version Implements IPropertyProvider.StartExeVersion
            Get
                ' Reads the exe at GEOmapperStartExePfad on every call, which need not be the
                ' running file (self). Version.Parse needs 2 to 4 numeric parts: "6.0" parses,
                ' while "6" or "6.0-beta" throws.
                Return Version.Parse(FileVersionInfo.GetVersionInfo(Me.GEOmapperStartExePfad).ProductVersion)
            End Get
        End Property

        ''' <summary>
        ''' Hier wird gespeichert, ob der Start der GEOmapperStart.exe nicht als Admin möglich ist. 
        ''' </summary>
        ''' <value>AdminStartNichtMöglich</value>
        ''' <returns>AdminStartNichtMöglich</returns>
        Public Property AdminStartNichtMöglich As Boolean = False Implements IPropertyProvider.AdminStartNichtMöglich

        ''' <summary>
        ''' nicht implementiert. Hier kann gespeichert werden, dass der Start als Admin nicht gewünscht ist
        ''' </summary>
        ''' <value>False</value>
        ''' <returns>False</returns>
        Public ReadOnly Property DenyAdminStart As Boolean Implements IPropertyProvider.DenyAdminStart
            Get
                ' Always False, so nothing that checks this flag ever blocks an admin start.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gibt an, ob ein GEOmapper gestartet ist.
        ''' </summary>
        Public Property GEOmapperWurdeGestartet As Boolean Implements IPropertyProvider.GEOmapperWurdeGestartet

        ''' <summary>
        ''' Gibt an, welche Version gerade installiert werden soll. 
        ''' </summary>
        Public ReadOnly Property UpdateVersion As Version Implements IPropertyProvider.UpdateVersion
            Get
                ' Reads Update.exe under RootDir on every call. GetVersionInfo throws
                ' FileNotFoundException if that file is absent. Assigning to the property name
                ' sets the getter's return value.
                UpdateVersion = Version.Parse(FileVersionInfo.GetVersionInfo(Me.UpdateFilePath).ProductVersion)
            End Get
        End Property

        Public Property StatusAnzeige As IStatusUI Implements IPropertyProvider.StatusAnzeige
    End Class

End Namespace
