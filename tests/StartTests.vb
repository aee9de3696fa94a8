Imports IXRITRA.GEOmapperStart

Public Class StartTests

    <Fact>
    Public Async Function GEOmapperWirdGestartetUndBeendet() As Task
        Dim root = NeuerOrdner()
        Dim programm = Path.Combine(root, "Programme", "renriRix", "GeoMapperSE")
        Directory.CreateDirectory(programm)
        File.Copy(ImTestordner("GeoMapper.exe"), Path.Combine(programm, "GeoMapper.exe"))
        Environment.SetEnvironmentVariable("ProgramFiles", Path.Combine(root, "Programme"))
        Assert.Equal(Path.Combine(programm, "GeoMapper.exe"), Funktionen.FileSystem.GetGeomapperExe())

        Directory.SetCurrentDirectory(root)
        Dim properties As New Klassen.DefaultPropertyProvider(Logger)
        Assert.False(properties.IstVerteiler)
        Assert.Equal(New Version(6, 0, 9057, 0), properties.InstallierteGEOmapperVersion)

        Await modMain.geomapperstarten(properties, Logger)
        Await GEOmapperObserver.Instanz.WaitForDone()

        Assert.True(GEOmapperObserver.Instanz.HasExited)
        Assert.True(properties.GEOmapperWurdeGestartet)
        Assert.Equal(String.Join(" ", Environment.GetCommandLineArgs().Skip(1)), File.ReadAllText(Path.Combine(programm, "GeoMapper.log")).Trim)
        Assert.True(File.Exists(Path.Combine(programm, "GEOLAW-Splash.jpg")))
    End Function

    <Fact>
    Public Sub RegistryWertWirdEinmalGelesenUndEntfernt()
        RegistryFunktionen.SetStartProgramm(eStartProgramme.GEO8_OhneGEORG)
        RegistryFunktionen.SetDokExPfad("/netz/DokEx")

        Dim properties As New Klassen.DefaultPropertyProvider(Logger)
        Assert.Equal(eStartProgramme.GEO8_OhneGEORG, properties.LaunchApplication)
        Assert.Equal("/netz/DokEx", properties.CurrentGEORGDokExPath)

        Assert.Equal(eStartProgramme.OhneIXRITRA, New Klassen.DefaultPropertyProvider(Logger).LaunchApplication)
        Assert.Equal("", RegistryFunktionen.GetDokExPfad())
    End Sub

    <Fact>
    Public Async Function LoggerSchreibtJsonUndTraceNurMitTraceDatei() As Task
        Dim ordner = NeuerOrdner()
        Directory.SetCurrentDirectory(ordner)
        Dim ohneTrace As New DefaultLogger(ordner)
        ohneTrace.TraceStart("OhneTrace")
        ohneTrace.Information("Hallo {0}", "Welt")
        Await ohneTrace.WaitForLoggerFinishAsync()

        File.WriteAllText(Path.Combine(ordner, "TRACE"), "")
        Dim mitTrace As New DefaultLogger(ordner)
        mitTrace.TraceStart("MitTrace")
        Await mitTrace.WaitForLoggerFinishAsync()

        Dim log = File.ReadAllText(Path.Combine(ordner, "Logs", "Protokoll.json"))
        Assert.Contains("Hallo Welt", log)
        Assert.DoesNotContain("OhneTrace", log)
        Assert.Contains("Trace-Start MitTrace", log)
    End Function

End Class
