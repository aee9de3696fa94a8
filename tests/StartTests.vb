Imports IXRITRA.GEOmapperStart

Public Class StartTests

    <Fact>
    Public Async Function GEOmapperWirdGestartetUndBeendet() As Task
        Dim root = NeuerOrdner()
        ' Pointing ProgramFiles at the temporary root makes GetGeomapperExe find the copied
        ' executable at Programme\renriRix\GeoMapperSE\GeoMapper.exe.
        Dim programm = Path.Combine(root, "Programme", "renriRix", "GeoMapperSE")
        Directory.CreateDirectory(programm)
        File.Copy(ImTestordner("GeoMapper.exe"), Path.Combine(programm, "GeoMapper.exe"))
        Environment.SetEnvironmentVariable("ProgramFiles", Path.Combine(root, "Programme"))
        Assert.Equal(Path.Combine(programm, "GeoMapper.exe"), Funktionen.FileSystem.GetGeomapperExe())

        Directory.SetCurrentDirectory(root)
        Dim properties As New Klassen.DefaultPropertyProvider(Logger)
        Assert.False(properties.IstVerteiler)
        ' The copied test executable must be detected as installed version 6.0.9057.0, and
        ' IstVerteiler must be False.
        Assert.Equal(New Version(6, 0, 9057, 0), properties.InstallierteGEOmapperVersion)

        ' geomapperstarten reads the process's own command line, so the branch taken and the
        ' arguments depend on how the test process was started.
        Await modMain.geomapperstarten(properties, Logger)
        Await GEOmapperObserver.Instanz.WaitForDone()

        Assert.True(GEOmapperObserver.Instanz.HasExited)
        Assert.True(properties.GEOmapperWurdeGestartet)
        ' The test executable logs its arguments, which must equal the test process's arguments
        ' after the program name.
        Assert.Equal(String.Join(" ", Environment.GetCommandLineArgs().Skip(1)), File.ReadAllText(Path.Combine(programm, "GeoMapper.log")).Trim)
        ' The splash graphic must have been placed in the program folder before the launch.
        Assert.True(File.Exists(Path.Combine(programm, "GEOLAW-Splash.jpg")))

        ' Ein GEOmapper, der nicht startet, meldet seinen Fehler, statt zu hängen.
        Dim fehlt As New GEOmapperObserver(New TestProperties(root), Logger)
        fehlt.StartInfo.FileName = Path.Combine(programm, "Fehlt.exe")
        ' Without the shell, starting a missing file fails at once; the Start task must fault and
        ' WaitForDone must already be complete, so nothing waits forever.
        fehlt.StartInfo.UseShellExecute = False
        Dim start = fehlt.Start()
        Assert.True(Await Warte(Function() start.IsCompleted))
        Assert.True(start.IsFaulted)
        Assert.True(fehlt.WaitForDone().IsCompleted)

        ' Nicht eingebettete Assemblies sucht die Laufzeit selbst.
        Assert.Throws(Of FileNotFoundException)(Function() Reflection.Assembly.Load("Fehlt, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null"))
    End Function

    <Fact>
    Public Sub RegistryWertWirdEinmalGelesenUndEntfernt()
        ' Both values are written before the provider is created, which reads them.
        RegistryFunktionen.SetStartProgramm(eStartProgramme.GEO8_OhneGEORG)
        RegistryFunktionen.SetDokExPfad("/netz/DokEx")

        Dim properties As New Klassen.DefaultPropertyProvider(Logger)
        Assert.Equal(eStartProgramme.GEO8_OhneGEORG, properties.LaunchApplication)
        Assert.Equal("/netz/DokEx", properties.CurrentGEORGDokExPath)

        ' A second provider gets the defaults, showing that the first read removed the values.
        Assert.Equal(eStartProgramme.OhneIXRITRA, New Klassen.DefaultPropertyProvider(Logger).LaunchApplication)
        Assert.Equal("", RegistryFunktionen.GetDokExPfad())
    End Sub

    <Fact>
    Public Async Function LoggerSchreibtJsonUndTraceNurMitTraceDatei() As Task
        Dim ordner = NeuerOrdner()
        Directory.SetCurrentDirectory(ordner)
        ' With no TRACE file in the folder, ordinary messages are logged but the trace start is
        ' not.
        Dim ohneTrace As New DefaultLogger(ordner)
        ohneTrace.TraceStart("OhneTrace")
        ohneTrace.Information("Hallo {0}", "Welt")
        Await ohneTrace.WaitForLoggerFinishAsync()

        ' The TRACE file must exist before the logger is created; only then is the trace start
        ' written.
        File.WriteAllText(Path.Combine(ordner, "TRACE"), "")
        Dim mitTrace As New DefaultLogger(ordner)
        mitTrace.TraceStart("MitTrace")
        Await mitTrace.WaitForLoggerFinishAsync()

        ' Both loggers write to the same Logs\Protokoll.json below the given folder.
        Dim log = File.ReadAllText(Path.Combine(ordner, "Logs", "Protokoll.json"))
        Assert.Contains("Hallo Welt", log)
        Assert.DoesNotContain("OhneTrace", log)
        Assert.Contains("Trace-Start MitTrace", log)
    End Function

End Class
