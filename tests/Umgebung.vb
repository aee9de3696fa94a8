Imports System.Net.NetworkInformation

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Was die Tests gemeinsam brauchen: Ordner, Logger, und Eigenschaften, die der Test setzt.
''' </summary>
Module Umgebung

    ''' <summary>
    ''' The logger is built once, when the module is first used. Building it also assigns it to
    ''' Funktionen.logger, so code under test that logs through that field writes to the same logger
    ''' as the tests.
    ''' </summary>
    Public ReadOnly Logger As DefaultLogger = ErstelleLogger()

    ''' <summary>
    ''' The log folder is a fixed folder under the system temp path. Every folder from NeuerOrdner
    ''' is created below it, so logs and test data end up in one place.
    ''' </summary>
    Private Function ErstelleLogger() As DefaultLogger
        Dim log As New DefaultLogger(Path.Combine(Path.GetTempPath(), "GEOmapperStartTests"))
        Funktionen.logger = log
        Return log
    End Function

    ''' <summary>
    ''' Each call returns a new folder that already exists, named by a fresh GUID in "N" format (32
    ''' hex digits, no hyphens), so no two tests share files. Nothing here deletes these folders
    ''' afterwards.
    ''' </summary>
    Public Function NeuerOrdner() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "GEOmapperStartTests", Guid.NewGuid.ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' This is the folder of the test assembly, from which tests copy built files such as
    ''' GeoMapper.exe through ImTestordner.
    ''' </summary>
    Public ReadOnly Testordner As String = Path.GetDirectoryName(GetType(TestProperties).Assembly.Location)

    Public Function ImTestordner(datei As String) As String
        Return Path.Combine(Testordner, datei)
    End Function

    ''' <summary>
    ''' Der Ordner eines Stand-ins unter stubs/ im Projekt.
    ''' </summary>
    Public Function Stub(name As String) As String
        ' The search starts at the test assembly folder and climbs one parent at a time until a
        ' folder contains stubs\name. For example, with the assembly in X\bin\Debug, it checks
        ' X\bin\Debug\stubs\name, then X\bin\stubs\name, then X\stubs\name. If no ancestor has it,
        ' Parent reaches Nothing above the root and reading FullName throws.
        Dim ordner = New DirectoryInfo(Testordner)
        Do Until Directory.Exists(Path.Combine(ordner.FullName, "stubs", name))
            ordner = ordner.Parent
        Loop
        Return Path.Combine(ordner.FullName, "stubs", name)
    End Function

    ''' <summary>
    ''' Wartet bis zu zehn Sekunden, bis die Bedingung erfüllt ist.
    ''' </summary>
    Public Async Function Warte(bedingung As Func(Of Boolean)) As Task(Of Boolean)
        ' The condition is polled every 100 ms for 100 rounds, which is about ten seconds plus the
        ' time the condition itself takes. The check after the loop gives it one last chance
        ' before returning False.
        For i = 1 To 100
            If bedingung() Then Return True
            Await Task.Delay(100)
        Next
        Return bedingung()
    End Function

    ''' <summary>
    ''' An IOException, for example a file still held open by a process under test, turns into False
    ''' instead of failing the test. Other exceptions, such as UnauthorizedAccessException, still
    ''' propagate.
    ''' </summary>
    Public Function Schreibe(datei As String, text As String) As Boolean
        Try
            File.WriteAllText(datei, text)
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing file also yields Nothing, because FileNotFoundException and
    ''' DirectoryNotFoundException derive from IOException.
    ''' </summary>
    Public Function Inhalt(datei As String) As String
        Try
            Return File.ReadAllText(datei)
        Catch ex As IOException
            Return Nothing
        End Try
    End Function
End Module

''' <summary>
''' Alle Pfade unter einem Ordner des Tests; die übrigen Werte setzt der Test.
''' </summary>
Public Class TestProperties
    Implements IPropertyProvider

    ''' <summary>
    ''' All locations are derived from one root, so a test never touches the real profile, program
    ''' data or temp folders. The order matters: LocalConfig needs CommonApplicationData,
    ''' RMdataKonfiguration needs ApplicationData, and the two marker paths need KonfigOrdner, which
    ''' in turn needs RootDir. Only RootDir, KonfigOrdner and TempPath are created here; the other
    ''' folders are left to the code under test or to the test.
    ''' </summary>
    Public Sub New(root As String)
        Me.RootDir = Path.Combine(root, "Verteiler")
        ApplicationData = Path.Combine(root, "AppData")
        LocalApplicationData = Path.Combine(root, "Local")
        CommonApplicationData = Path.Combine(root, "ProgramData")
        TempPath = Path.Combine(root, "Temp")
        LocalConfig = Path.Combine(CommonApplicationData, "renriRix", "GeoMapperSE")
        RMdataKonfiguration = Path.Combine(ApplicationData, "renriRix", "GeoProject", "renririx_konfiguration.xml")
        KonfigOrdner = Path.Combine(RootDir, "GEOmapper Konfig")
        LetztesEXEUpdatePath = Path.Combine(KonfigOrdner, "LetztesEXEUpdate.txt")
        LetztesKonfigUpdatePath = Path.Combine(KonfigOrdner, "LetztesUpdate.txt")
        BackupRootDir = Path.Combine(LocalApplicationData, "IXRITRA", "GEOmapper Start")
        GEOmapperStartExePfad = Path.Combine(RootDir, "GEOmapper Start.exe")
        UpdateFilePath = Path.Combine(RootDir, "Update.exe")
        For Each ordner In {RootDir, KonfigOrdner, TempPath}
            Directory.CreateDirectory(ordner)
        Next
    End Sub

    Public Property ApplicationData As String Implements IPropertyProvider.ApplicationData
    Public Property LocalApplicationData As String Implements IPropertyProvider.LocalApplicationData
    Public Property CommonApplicationData As String Implements IPropertyProvider.CommonApplicationData
    Public Property TempPath As String Implements IPropertyProvider.TempPath
    Public Property RootDir As String Implements IPropertyProvider.RootDir
    Public Property LocalConfig As String Implements IPropertyProvider.LocalConfig
    Public Property GEOmapperServiceConnections As String Implements IPropertyProvider.GEOmapperServiceConnections
    Public Property RMdataKonfiguration As String Implements IPropertyProvider.RMdataKonfiguration
    Public Property KonfigOrdner As String Implements IPropertyProvider.KonfigOrdner
    Public Property LetztesEXEUpdatePath As String Implements IPropertyProvider.LetztesEXEUpdatePath
    Public Property LetztesKonfigUpdatePath As String Implements IPropertyProvider.LetztesKonfigUpdatePath
    Public Property BackupRootDir As String Implements IPropertyProvider.BackupRootDir
    Public Property GEOmapperStartExePfad As String Implements IPropertyProvider.GEOmapperStartExePfad
    Public Property UpdateFilePath As String Implements IPropertyProvider.UpdateFilePath
    Public Property IsUpdateMode As Boolean Implements IPropertyProvider.IsUpdateMode
    ''' <summary>
    ''' Some defaults are deliberately non-zero: silent mode on, a fixed user name and admin rights.
    ''' InstalledGEOmapperVersion starts as New Version(), which is 0.0, so it is lower than any
    ''' real version until a test sets it.
    ''' </summary>
    Public Property IsSilentMode As Boolean = True Implements IPropertyProvider.IsSilentMode
    Public Property InstallierteGEOmapperVersion As Version = New Version() Implements IPropertyProvider.InstallierteGEOmapperVersion
    Public Property IstVerteiler As Boolean Implements IPropertyProvider.IstVerteiler
    Public Property CurrentGEORGDokExPath As String Implements IPropertyProvider.CurrentGEORGDokExPath
    Public Property LaunchApplication As Global.IXRITRA.GEOmapperStart.eStartProgramme Implements IPropertyProvider.LaunchApplication
    Public Property MSIPaket As String Implements IPropertyProvider.MSIPaket
    Public Property self As String Implements IPropertyProvider.self
    Public Property Online As Boolean Implements IPropertyProvider.Online
    Public Property msiVerPath As String Implements IPropertyProvider.msiVerPath
    Public Property GEOmapperSetupPath As String Implements IPropertyProvider.GEOmapperSetupPath
    Public Property User As String = "TESTER" Implements IPropertyProvider.User
    Public Property IsAdmin As Boolean = True Implements IPropertyProvider.IsAdmin
    Public Property StartExeVersion As Version Implements IPropertyProvider.StartExeVersion
    Public Property AdminStartNichtMöglich As Boolean Implements IPropertyProvider.AdminStartNichtMöglich
    Public Property StatusAnzeige As IStatusUI Implements IPropertyProvider.StatusAnzeige
    Public Property DenyAdminStart As Boolean Implements IPropertyProvider.DenyAdminStart
    Public Property GEOmapperWurdeGestartet As Boolean Implements IPropertyProvider.GEOmapperWurdeGestartet
    Public Property UpdateVersion As Version Implements IPropertyProvider.UpdateVersion
    ''' <summary>
    ''' The event exists to satisfy the interface; nothing in this class raises it.
    ''' </summary>
    Public Event ExitGEOmapper As EventHandler Implements IPropertyProvider.ExitGEOmapper
End Class

''' <summary>
''' Die Pfade des Update-Servers wie in Klassen.WebServiceProvider, aber auf dem Stand-in unter host.
''' </summary>
Public Class TestWebService
    Implements IWebServiceProvider

    Public Sub New(host As String)
        Me.Host = host
    End Sub

    Public ReadOnly Property Protokoll As String = "http://" Implements IWebServiceProvider.Protokoll
    Public ReadOnly Property Host As String Implements IWebServiceProvider.Host
    Public ReadOnly Property RootURL As String Implements IWebServiceProvider.RootURL
        Get
            Return Protokoll & Host
        End Get
    End Property
    Public ReadOnly Property StartExeVersionsdatei As String = "/downloads/geomapper/start_exe/hb.txt" Implements IWebServiceProvider.StartExeVersionsdatei
    Public ReadOnly Property StartExeDatei As String = "/downloads/geomapper/start_exe/GEOmapper Start.exe" Implements IWebServiceProvider.StartExeDatei
    Public ReadOnly Property KonfigExenVersionsdatei As String = "/downloads/geomapper/konfiguration/hb.txt" Implements IWebServiceProvider.KonfigExenVersionsdatei
    Public ReadOnly Property KonfigExenPfad As String = "/downloads/geomapper/konfiguration" Implements IWebServiceProvider.KonfigExenPfad
    Public ReadOnly Property DatumPHP As String = "/dl/GwNet/datum.php" Implements IWebServiceProvider.DatumPHP
    ''' <summary>
    ''' Each instance gets its own TestNetzwerk. Tests reach it through DirectCast to switch
    ''' availability or swap the interface list.
    ''' </summary>
    Public Property NetworkInterface As IAbstractNetworkInterfaceWrapper = New TestNetzwerk() Implements IWebServiceProvider.NetworkInterface
End Class

''' <summary>
''' Network state comes entirely from two public fields that tests change directly. By default the
''' network is available and there are no interfaces.
''' </summary>
Public Class TestNetzwerk
    Implements IAbstractNetworkInterfaceWrapper

    Public Verfügbar As Boolean = True
    Public Schnittstellen As NetworkInterface() = {}

    Public Function GetIsNetworkAvailable() As Boolean Implements IAbstractNetworkInterfaceWrapper.GetIsNetworkAvailable
        Return Verfügbar
    End Function

    Public Function GetAllNetworkInterfaces() As NetworkInterface() Implements IAbstractNetworkInterfaceWrapper.GetAllNetworkInterfaces
        Return Schnittstellen
    End Function
End Class

''' <summary>
''' Only name, description, type and status are overridden. Description returns the name as well, so
''' code matching on either property sees the same text.
''' </summary>
Public Class TestSchnittstelle
    Inherits NetworkInterface

    Private ReadOnly _name As String, _typ As NetworkInterfaceType, _status As OperationalStatus

    Public Sub New(name As String, typ As NetworkInterfaceType, status As OperationalStatus)
        _name = name : _typ = typ : _status = status
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Public Overrides ReadOnly Property Description As String
        Get
            Return _name
        End Get
    End Property
    Public Overrides ReadOnly Property NetworkInterfaceType As NetworkInterfaceType
        Get
            Return _typ
        End Get
    End Property
    Public Overrides ReadOnly Property OperationalStatus As OperationalStatus
        Get
            Return _status
        End Get
    End Property
End Class
