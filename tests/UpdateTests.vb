Imports System.Net.NetworkInformation
Imports GEOmapper_Start.Klassen

''' <summary>
''' Every test works in its own folders from NeuerOrdner. The tests that change the current
''' directory or environment variables rely on the assembly-wide setting that disables parallel test
''' runs.
''' </summary>
Public Class UpdateTests

    ''' <summary>
    ''' Writes a file at a relative path, creating the folders in between. The tests use it to build
    ''' a folder for UpdateServer whose layout matches the web service paths, such as
    ''' downloads/geomapper/konfiguration.
    ''' </summary>
    Private Shared Sub Ablegen(ordner As String, relativ As String, inhalt As String)
        Dim datei = Path.Combine(ordner, relativ)
        Directory.CreateDirectory(Path.GetDirectoryName(datei))
        File.WriteAllText(datei, inhalt)
    End Sub

    <Fact>
    Public Sub KonfigurationenAusDerListeWerdenHeruntergeladen()
        Dim p As New TestProperties(NeuerOrdner())
        Dim serverOrdner = NeuerOrdner()
        Ablegen(serverOrdner, "downloads/geomapper/konfiguration/Ver_A_md.exe", "Konfiguration A")
        ' The download list lies in TempPath under the name from
        ' KonfigUpdateManager.makeUpdateFilename and holds one file name per line. The test
        ' expects the list to be gone after the update.
        Dim liste = Path.Combine(p.TempPath, KonfigUpdateManager.makeUpdateFilename)
        File.WriteAllLines(liste, {"Ver_A_md.exe"})

        Using server As New UpdateServer(serverOrdner)
            Dim manager As New KonfigUpdateManager(New TestWebService(server.Host), p, Logger)
            manager.UpdateNetworkConfigs()

            Assert.Equal("Konfiguration A", File.ReadAllText(Path.Combine(p.KonfigOrdner, "Ver_A_md.exe")))
            ' GetLastWriteTime includes the time of day, so equality with Today holds only if the
            ' marker's write time was set to midnight of the current day.
            Assert.Equal(Today, File.GetLastWriteTime(p.LetztesKonfigUpdatePath))
            Assert.False(File.Exists(liste))

            ' Am selben Tag wird nicht mehr nachgefragt: der Server hat keine hb.txt, eine Anfrage schlüge fehl.
            manager.UpdateNetworkConfigs()
        End Using
    End Sub

    <Fact>
    Public Sub FehlendeUndNeuereKonfigurationenWerdenInstalliert()
        Dim p As New TestProperties(NeuerOrdner())
        For Each name In {"Ver_A_md.exe", "Ver_B_md.exe", "Ver_C_md.exe"}
            File.Copy(ImTestordner("GeoMapper.exe"), Path.Combine(p.KonfigOrdner, name))
        Next
        ' The names are sorted, so the comparison does not depend on enumeration order. The lambda
        ' re-reads the folders on every call, so it sees the marker files written in between.
        Dim namen = Function() Funktionen.UpdateCheck.KonfigsThatNeedUpdates(p).Select(Function(k) k.konfigName).OrderBy(Function(n) n).ToArray()

        Assert.Equal({"Ver_A_md", "Ver_B_md", "Ver_C_md"}, namen())
        Dim mitVersion = Path.Combine(p.TempPath, "Ver_D_v6.0.9057_md.exe")
        File.Copy(ImTestordner("GeoMapper.exe"), mitVersion)
        ' From the file name "Ver_D_v6.0.9057_md.exe", the test expects the type to be the last
        ' part, "md".
        Assert.Equal("md", gsGEOmapperKonfig.ParseFromKonfig(mitVersion, p).konfigurationRemote.typ)
        File.WriteAllText(Path.Combine(p.LocalConfig, "Ver_B_md_6.0.1.0"), "")
        File.WriteAllText(Path.Combine(p.LocalConfig, "Ver_C_md_6.0.9057.0"), "")
        Assert.Equal({"Ver_A_md", "Ver_B_md"}, namen())

        ' Expected outcomes: False while the folder is not a distribution folder. True once it is,
        ' with an msi version of 6.0.9057.0 and the same installed version, because A has no
        ' marker and B is at 6.0.1.0. False after both are marked 6.0.9057.0.
        Assert.False(Funktionen.UpdateCheck.NetLoadNecessary(p))
        p.IstVerteiler = True
        p.msiVerPath = "Ver_GeoMapper_msi_6.0.9057.0"
        p.InstallierteGEOmapperVersion = New Version(6, 0, 9057, 0)
        Assert.True(Funktionen.UpdateCheck.NetLoadNecessary(p))
        File.WriteAllText(Path.Combine(p.LocalConfig, "Ver_A_md_6.0.9057.0"), "")
        File.Move(Path.Combine(p.LocalConfig, "Ver_B_md_6.0.1.0"), Path.Combine(p.LocalConfig, "Ver_B_md_6.0.9057.0"))
        Assert.False(Funktionen.UpdateCheck.NetLoadNecessary(p))
        ' Lowering the installed version to 6.0, below the msi version, is expected to make a
        ' network load necessary again, even though every marker is current.
        p.InstallierteGEOmapperVersion = New Version(6, 0)
        Assert.True(Funktionen.UpdateCheck.NetLoadNecessary(p))
    End Sub

    <Fact>
    Public Sub OhneNeuereStartExeWirdNurDiePrüfungNotiert()
        ' StartExeVersion equals the version in the server's list line, so there is no newer exe.
        Dim p As New TestProperties(NeuerOrdner()) With {.StartExeVersion = New Version(1, 73, 150, 0)}
        Dim serverOrdner = NeuerOrdner()
        Ablegen(serverOrdner, "downloads/geomapper/start_exe/hb.txt", "exe;GEOmapper Start;GEOmapper Start.exe;1.73.150.0" & vbLf)
        Ablegen(serverOrdner, "downloads/geomapper/start_exe/GEOmapper Start.exe", "neu")

        Using server As New UpdateServer(serverOrdner)
            Call New ExeUpdateManager(New TestWebService(server.Host), p, Logger).StartUpdateRoutine()
        End Using

        Assert.Equal(Today, File.GetLastWriteTime(p.LetztesEXEUpdatePath))
        ' No Update.exe is expected, meaning nothing was downloaded.
        Assert.False(File.Exists(p.UpdateFilePath))
        Assert.Throws(Of ArgumentException)(Function() HB.Parse("exe;GEOmapper Start;1.73.150.0", Logger))
    End Sub

    <Fact>
    Public Sub BefehlszeileWirdBereinigtUndGeteilt()
        ' The test expects the switches -KeinDialog and -DeleteUpdate to be removed, while the
        ' quoted path and /readonly are kept.
        Dim cmd = Funktionen.GetCommandLineBereinigt("-KeinDialog ""/netz/Projekt A.geodb3"" /readonly -DeleteUpdate")
        Assert.Equal("""/netz/Projekt A.geodb3"" /readonly", cmd)

        Dim geodb3 = "", rest = ""
        Funktionen.ParseCommandLine(cmd, geodb3, rest)
        Assert.Equal("/netz/Projekt A.geodb3", geodb3)
        Assert.Equal("/readonly", rest)

        Funktionen.ParseCommandLine("/daten/plan.rm5", geodb3, rest)
        Assert.Equal("/daten/plan.rm5", geodb3)
        Assert.Equal("", rest)
    End Sub

    <Fact>
    Public Sub OnlineNurMitNetzUndAntwortDesServers()
        Dim serverOrdner = NeuerOrdner()
        Using server As New UpdateServer(serverOrdner)
            Dim web As New TestWebService(server.Host)
            Dim netz = DirectCast(web.NetworkInterface, TestNetzwerk)
            ' IsOnline is False until datum.php exists on the server, then True. It turns False
            ' again when the network is reported unavailable, even though the server still
            ' answers.
            Assert.False(Funktionen.IsOnline(web))
            Ablegen(serverOrdner, "dl/GwNet/datum.php", "16.12.2026")
            Assert.True(Funktionen.IsOnline(web))
            netz.Verfügbar = False
            Assert.False(Funktionen.IsOnline(web))
        End Using
    End Sub

    <Fact>
    Public Sub VpnIstEineAktivePppOderVpnVerbindung()
        Dim web As New TestWebService("localhost")
        Dim netz = DirectCast(web.NetworkInterface, TestNetzwerk)
        ' The expectations are: an interface that is Up with "VPN" in its name counts even with
        ' type Ethernet, one that is Down does not, and a Ppp interface that is Up counts whatever
        ' its name.
        netz.Schnittstellen = {New TestSchnittstelle("eth0", NetworkInterfaceType.Ethernet, OperationalStatus.Up),
                               New TestSchnittstelle("Firmen-VPN", NetworkInterfaceType.Ethernet, OperationalStatus.Down)}
        Assert.False(Funktionen.IstVpnAktiv(web))
        netz.Schnittstellen = {New TestSchnittstelle("Firmen-VPN", NetworkInterfaceType.Ethernet, OperationalStatus.Up)}
        Assert.True(Funktionen.IstVpnAktiv(web))
        netz.Schnittstellen = {New TestSchnittstelle("ppp0", NetworkInterfaceType.Ppp, OperationalStatus.Up)}
        Assert.True(Funktionen.IstVpnAktiv(web))
    End Sub

    <Fact>
    Public Sub SetupWirdImVerteilerEntpackt()
        ' Der Verteiler ist der Ordner von GEOmapper Start.exe (mit GeoMapperSetup.exe), nicht das Arbeitsverzeichnis.
        Directory.SetCurrentDirectory(NeuerOrdner())
        ' Because the current directory is a fresh empty folder, the result can only come from the
        ' exe's own folder.
        Dim properties As New DefaultPropertyProvider(Logger)
        Assert.False(properties.IstVerteiler)

        Try
            ' The extraction writes SupportFiles into the test output folder. The Finally block
            ' deletes it, so later runs start without it.
            Funktionen.Routinen.GEOMapperSetupExeEntpackenFallsVorhanden(properties, Logger)

            Assert.True(properties.IstVerteiler)
            Assert.Equal("Ver_GeoMapper_msi_6.1.0.0", Path.GetFileName(properties.msiVerPath))
            Assert.True(File.Exists(ImTestordner("SupportFiles/GeoMapper32Setup.msi")))
        Finally
            If Directory.Exists(ImTestordner("SupportFiles")) Then Directory.Delete(ImTestordner("SupportFiles"), True)
        End Try
    End Sub

    <Fact>
    Public Sub ErsterStartLegtOrdnerUndDateienAn()
        Dim p As New TestProperties(NeuerOrdner())
        ' The test expects False for a fresh folder (while the config folder gets created) and
        ' True when the given path is an existing file.
        Assert.False(Funktionen.FileSystem.TryCreateCoreDirectories(p.RootDir))
        Assert.True(Directory.Exists(Path.Combine(p.RootDir, "GEOmapper Konfig")))
        Dim keinOrdner = Path.Combine(p.RootDir, "Datei")
        File.WriteAllText(keinOrdner, "")
        Assert.True(Funktionen.FileSystem.TryCreateCoreDirectories(keinOrdner))

        Ablegen(p.RootDir, "rmKonfig/renririx_konfiguration.xml", "<verteiler/>")
        ' The first call copies the file from rmKonfig. The second call, with a file already in
        ' place, is expected to keep the existing content.
        Funktionen.FileSystem.RmdataKonfigurationVorinstallieren(p)
        Assert.Equal("<verteiler/>", File.ReadAllText(p.RMdataKonfiguration))
        File.WriteAllText(p.RMdataKonfiguration, "<eigene/>")
        Funktionen.FileSystem.RmdataKonfigurationVorinstallieren(p)
        Assert.Equal("<eigene/>", File.ReadAllText(p.RMdataKonfiguration))

        Funktionen.FileSystem.setzeNeueSplashGrafik(p.RootDir, p)
        Assert.Equal(GEOmapper_Start.My.Resources.GEOLAW_Splash, File.ReadAllBytes(Path.Combine(p.RootDir, "GEOLAW-Splash.jpg")))

        Dim protokoll = Path.Combine(p.RootDir, "powershell.log")
        ' These settings are process-wide and are not restored afterwards. POWERSHELL_LOG names
        ' the file in which the test looks for the recorded call. Prepending the stubs powershell
        ' folder to PATH makes it be found first. Redirecting ProgramFiles puts the expected
        ' exclusion path under the test root.
        Environment.SetEnvironmentVariable("POWERSHELL_LOG", protokoll)
        Environment.SetEnvironmentVariable("PATH", Stub("powershell") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("ProgramFiles", Path.Combine(p.RootDir, "Programme"))
        Funktionen.WindowsDefenderAußnahmenSetzen(p)
        Dim aufruf = File.ReadAllText(protokoll)
        Assert.Contains("Add-MpPreference -ExclusionPath", aufruf)
        Assert.Contains(Path.Combine(p.RootDir, "Programme", "renriRix", "GeoMapperSE"), aufruf)
        Assert.Contains(Path.Combine(p.ApplicationData, "Ixritra", "GEOmapper", "tmp"), aufruf)
    End Sub

End Class
