Namespace Klassen

    ''' <summary>
    ''' Beinhaltet die Remote Webpfade
    ''' </summary>
    Public Class WebServiceProvider
        Implements IWebServiceProvider

        ''' <summary>
        ''' Property initializers run in declaration order before this body. RootURL reads Protokoll
        ''' and Host, so both must stay declared above it. RootURL has no trailing slash, and each
        ''' path below starts with one.
        ''' </summary>
        Public Sub New()
            NetworkInterface = New abstractNetworkInterfaceWrapper()
        End Sub
        ''' <summary>
        ''' Beinhaltet die Zugriffsprotokoll
        ''' </summary>
        ''' <value>Wert ist "https://"</value>
        ''' <returns>Wert ist "https://"</returns>
        Public ReadOnly Property Protokoll As String = "https://" Implements IWebServiceProvider.Protokoll

        ''' <summary>
        ''' Beinhaltet den Namen des Hosts
        ''' </summary>
        ''' <value>Wert ist "updates.example"</value>
        ''' <returns>Wert ist "updates.example"</returns>
        Public ReadOnly Property Host As String = "updates.example" Implements IWebServiceProvider.Host

        ''' <summary>
        ''' Die Baseadresse des Hosts. Set als Protokoll + Host
        ''' </summary>
        ''' <value>Wert ist "https://updates.example"</value>
        ''' <returns>Wert ist "https://updates.example"</returns>
        Public ReadOnly Property RootURL As String = $"{Protokoll}{Host}" Implements IWebServiceProvider.RootURL

        ''' <summary>
        ''' Die Versionsdatei der StartEXE in der Update-Server HB
        ''' </summary>
        ''' <value>Wert ist "/downloads/geomapper/start_exe/hb.txt"</value>
        ''' <returns>Wert ist "/downloads/geomapper/start_exe/hb.txt"</returns>
        Public ReadOnly Property StartExeVersionsdatei As String = "/downloads/geomapper/start_exe/hb.txt" Implements IWebServiceProvider.StartExeVersionsdatei

        ''' <summary>
        ''' Die StartEXE als Datei in der Update-Server HB
        ''' </summary>
        ''' <value>Wert ist "/downloads/geomapper/start_exe/GEOmapper Start.exe"</value>
        ''' <returns>Wert ist "/downloads/geomapper/start_exe/GEOmapper Start.exe"</returns>
        Public ReadOnly Property StartExeDatei As String = "/downloads/geomapper/start_exe/GEOmapper Start.exe" Implements IWebServiceProvider.StartExeDatei

        ''' <summary>
        ''' Die Versionsdatei der Konfiguration in der Update-Server HB
        ''' </summary>
        ''' <value>Wert ist "/downloads/geomapper/konfiguration/hb.txt"</value>
        ''' <returns>Wert ist "/downloads/geomapper/konfiguration/hb.txt"</returns>
        Public ReadOnly Property KonfigExenVersionsdatei As String = "/downloads/geomapper/konfiguration/hb.txt" Implements IWebServiceProvider.KonfigExenVersionsdatei

        ''' <summary>
        ''' Der Pfad der Update-Server HB, in der die GEOmapper Konfigurationen liegen 
        ''' </summary>
        ''' <value>Wert ist "/downloads/geomapper/konfiguration"</value>
        ''' <returns>Wert ist "/downloads/geomapper/konfiguration"</returns>
        Public ReadOnly Property KonfigExenPfad As String = "/downloads/geomapper/konfiguration" Implements IWebServiceProvider.KonfigExenPfad

        ''' <summary>
        ''' Die Datumdatei der Update-Server HB
        ''' </summary>
        ''' <value>Wert ist "/dl/GwNet/datum.php"</value>
        ''' <returns>Wert ist "/dl/GwNet/datum.php"</returns>
        Public ReadOnly Property DatumPHP As String = "/dl/GwNet/datum.php" Implements IWebServiceProvider.DatumPHP

        ''' <summary>
        ''' Read-write, so another IAbstractNetworkInterfaceWrapper can replace the one created in
        ''' the constructor.
        ''' </summary>
        Public Property NetworkInterface As IAbstractNetworkInterfaceWrapper Implements IWebServiceProvider.NetworkInterface

    End Class

End Namespace
