Imports Microsoft.Win32
Imports System.IO
Imports System.Threading

''' <summary>
''' Main sets properties, logger and webServiceProvider once; MainAsync, geomapperstarten and the
''' status thread read them afterwards.
''' </summary>
Module modMain
  Private regkey As RegistryKey = Nothing
  Private webServiceProvider As Klassen.WebServiceProvider

  Private properties As IPropertyProvider
  Private logger As ILogger

  ''' <summary>
  ''' The module constructor runs before Main's body, so the resolver is in place before any type
  ''' from an embedded assembly is needed.
  ''' </summary>
  Sub New()
    AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
  End Sub

#Region "InitProgramm"
  Sub Main()
    webServiceProvider = New Klassen.WebServiceProvider
    logger = New DefaultLogger(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "IXRITRA", "GEOmapper Start"))

    Funktionen.logger = logger
    ' DirectCast succeeds here because logger was created as a DefaultLogger just above.
    properties = New Klassen.DefaultPropertyProvider(DirectCast(logger, DefaultLogger))

    ' Both singletons must exist before MainAsync, which calls them through Instanz.
    ExeUpdateManager.Instanz = New ExeUpdateManager(webServiceProvider, properties, logger)
    KonfigUpdateManager.Instanz = New KonfigUpdateManager(webServiceProvider, properties, logger)

    System.Windows.Forms.Application.EnableVisualStyles()

    ' When this returns True only the dialog is shown and Main ends; the status thread and
    ' MainAsync run only on False.
    If Funktionen.FileSystem.TryCreateCoreDirectories(properties.RootDir) Then
      Using melde As New frmMessagebox
        melde.ShowDialog()
        melde.BringToFront()
      End Using
    Else
      ' Completed once the status window exists and is stored in properties.StatusAnzeige; without
      ' this wait the PushStatus below could meet an unset status display.
      Dim uiThreadInit As New TaskCompletionSource(Of Boolean)

      Dim uiThread = New Thread(Sub()
                                  StartStatusAnzeige(uiThreadInit)
                                End Sub)

      ' WPF windows need a single-threaded apartment thread.
      uiThread.SetApartmentState(ApartmentState.STA)
      uiThread.Start()
      uiThreadInit.Task.Wait()

      properties.StatusAnzeige.PushStatus("Starte GEOmapper-Start")
      ' Runs the async flow synchronously; if MainAsync rethrows, GetResult throws here and the
      ' shutdown on the next line is not reached.
      MainAsync(properties, logger).GetAwaiter().GetResult()

      ' Application.Current is the Application created on the status thread, so Shutdown is sent
      ' through its dispatcher; that ends StatusApp.Run and lets that thread finish.
      System.Windows.Application.Current.Dispatcher.Invoke(Sub() System.Windows.Application.Current.Shutdown())
    End If


  End Sub

  ''' <summary>
  ''' Startet in einem separaten Thread die WPF-Statusanzeige. Muss in eigenem Thread unabhängig von MainAsync() gestartet werden, damit Statusanzeige in keinem Fall gesperrt wird.
  ''' </summary>
  ''' <param name="uiThreadInit"></param>
  Private Sub StartStatusAnzeige(uiThreadInit As TaskCompletionSource(Of Boolean))
    ' Created on this thread so that its dispatcher and the window belong to it.
    Dim StatusApp As New System.Windows.Application
    Dim statusfenster As New frmWpfProzessStatus(properties, logger)
    properties.StatusAnzeige = statusfenster
    ' Released only after StatusAnzeige is set, so the waiting Main thread sees it.
    uiThreadInit.SetResult(True)

    ' Blocks this thread in the WPF message loop until Main calls Shutdown.
    StatusApp.Run(statusfenster)
  End Sub

  Private Function ResolveAssembly(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
    Dim executingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
    Dim ressourcename As String = args.Name.Substring(0, args.Name.IndexOf(","c)) + ".dll"
    Dim assemblyNames As String() = executingAssembly.GetManifestResourceNames()

    ' Resource names carry a namespace prefix, so a suffix match is used, e.g.
    ' Some.Namespace.Foo.dll matches Foo.dll; the first match wins.
    Dim resName As String = assemblyNames.FirstOrDefault(Function(s As String) As Boolean
                                                           Return s.EndsWith(ressourcename)
                                                         End Function)
    ' Not embedded: Nothing lets the runtime go on with its own search.
    If resName Is Nothing Then Return Nothing
    ' Load assembly from resource in memeory stream
    Using stream As Stream = executingAssembly.GetManifestResourceStream(resName)
      Dim assemblyRawBytes As Byte() = New Byte(stream.Length - 1) {}
      stream.Read(assemblyRawBytes, 0, assemblyRawBytes.Length)
      ' Loads the assembly from the bytes read out of the resource stream.
      Return Reflection.Assembly.Load(assemblyRawBytes)
    End Using
  End Function
#End Region


  ''' <summary>
  ''' Chooses between a plain start, a start with the cleaned command line and handing a .geodb3
  ''' project to ProjectProcessor; errors in that choice are logged and shown, not passed up to
  ''' MainAsync.
  ''' </summary>
  Public Async Function geomapperstarten(properties As IPropertyProvider, logger As ILogger) As Task
    Try
      logger.TraceStart()

      ' Exiting here still reaches the Finally, so TraceStop pairs with TraceStart.
      If Funktionen.UI.IsGEOmapperLokalInstalliertMitMeldung(properties) = False Then
        Exit Function
      End If

      Dim sPathAusgabe As String = Funktionen.FileSystem.GetGeomapperExe()
      ' Path.GetDirectoryName returns Nothing for Nothing, so the check below covers both values.
      Dim sPathExeVerzeichnis As String = Path.GetDirectoryName(sPathAusgabe)

      If sPathAusgabe Is Nothing Then
        sPathAusgabe = String.Empty
      Else
        'Änderung an einer Stelle: GEOMapper-Start packt beim Aufruf die Datei GEOLAW-Splash.jpg
        'aus. Evtl. ist die aktuelle schon eingepackt, wenn der GEOMapper gestartet wird -> GEOMapper überschreibt
        'die aktuelle mit der Version vom 22.2.2002 und dann kann man erst sehen, was man eigentlich schon hat
        Funktionen.FileSystem.setzeNeueSplashGrafik(sPathExeVerzeichnis, properties)
      End If

      ' Closes the pre-processing stopwatch started in MainAsync and opens the one for the time up
      ' to the GEOmapper start.
      logger.StoppUhrStoppen(Konstanten.Stoppuhr_PreProcessor)
      logger.StoppUhrStarten(Konstanten.Stoppuhr_PreGEOmapperStart)

      Try
        'Hinweis: GEOMapper building after the working directory has been reset to the GIS-GEOmapper/Program-Directory
        If My.Application.CommandLineArgs.ToArray().Length = 0 Then
          ' The working directory is switched only when there are no command-line arguments.
          Directory.SetCurrentDirectory(sPathExeVerzeichnis)
          ' Instanz is replaced on each start; MainAsync later waits on whichever observer is
          ' stored here.
          GEOmapperObserver.Instanz = New GEOmapperObserver(properties, logger)
          GEOmapperObserver.Instanz.StartInfo.FileName = sPathAusgabe
          Await GEOmapperObserver.Instanz.Start()

        Else
          Dim cmdCLFull As String = Funktionen.GetCommandLineBereinigt(Funktionen.GetCommandLine())
          Dim geodb3 As String = "", cmdAdditions As String = ""
          Funktionen.ParseCommandLine(cmdCLFull, geodb3, cmdAdditions)

          ' Only a path with the .geodb3 extension and no CLImport goes to ProjectProcessor; the
          ' extension is lower-cased first, e.g. Projekt.GEODB3 goes to the processor while
          ' Projekt.rm5 is passed straight to GEOmapper.
          If geodb3.Contains("CLImport") OrElse Path.GetExtension(geodb3).ToLower <> ".geodb3" Then
            'Normaler Befehlszeilenstart des GEOmapper.  z.B. doppelklick auf .rm5 oder .grp
            GEOmapperObserver.Instanz = New GEOmapperObserver(properties, logger)
            GEOmapperObserver.Instanz.StartInfo.FileName = sPathAusgabe
            GEOmapperObserver.Instanz.StartInfo.Arguments = cmdCLFull
            Await GEOmapperObserver.Instanz.Start()
          Else
            logger.TraceStart()
            logger.Debug("geodb3: {0}", geodb3)
            logger.Debug("cmdAddtion: {0}", cmdAdditions)

            Dim processor As New ProjectProcessor(geodb3, properties, logger)
            Await processor.RunProjectProcessorAsync(cmdAdditions)
          End If
        End If
      Catch ex As Exception
        ' Errors are shown to the user here instead of being rethrown, so MainAsync goes on to its
        ' wait and cleanup.
        logger.Error(ex)
        Funktionen.UI.ShowException(properties, ex)
      End Try
    Finally
      logger.TraceStop()
    End Try
  End Function

  Public Async Function MainAsync(properties As IPropertyProvider, ByVal logger As ILogger) As Task
    Try

      'Sonderaktion: Setze die Einstellungen zurück, wenn Control und Alt gedrückt sind.
      'Die Einstellungen sind sonst nicht so ohne weiteres zu löschen.
      If My.Computer.Keyboard.AltKeyDown AndAlso
         My.Computer.Keyboard.CtrlKeyDown Then
        ' Reset changes only the in-memory values; Save writes the defaults back.
        My.Settings.Reset()
        My.Settings.Save()
      End If

      logger.TraceStart()
      ' KompletterStart and PreProcessor start together; geomapperstarten stops PreProcessor just
      ' before the launch.
      logger.StoppUhrStarten(Konstanten.Stoppuhr_KompletterStart)
      logger.StoppUhrStarten(Konstanten.Stoppuhr_PreProcessor)

      logger.Information(Environment.NewLine & ">>>  GEOmapper Start gestartet")

      properties.StatusAnzeige.PushStatus("Prüfe Internetverbindung")
      ' The result is used here only to log the reason; the branches below read properties.Online.
      If Funktionen.IsOnline(webServiceProvider) = False Then
        If Funktionen.IstVpnAktiv(webServiceProvider) Then
          logger.Information("Offlinemodus. Grund: VPN")
        Else
          logger.Information("Offlinemodus. Grund: Es konte keine Verbindung zum Internet hergestellt werden.")
        End If
      End If

      If properties.Online Then
        properties.StatusAnzeige.PushStatus("Prüfe, ob Programm-Updates vorhanden sind")
        ExeUpdateManager.Instanz.StartUpdateRoutine()
        logger.Debug("Exe-Update Routine zuende.")
      End If

      Try
        properties.StatusAnzeige.PushStatus("Setze Registrierungsschlüssel")
        ' CreateSubKey also opens an existing key, so each start just overwrites the value.
        regkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\IXRITRA\GEOmapper")
        regkey.SetValue("Installationsverzeichnis", My.Application.Info.DirectoryPath)
      Catch ex As Exception
        ' On a registry failure the status window is closed before the error dialog, then
        ' KillApplication is called.
        properties.StatusAnzeige.Close()
        Funktionen.UI.ShowRegExError(properties, ex)
        Funktionen.KillApplication(ExeUpdateManager.eRestartMode.Default)
      End Try

      ' When GEOmapper is already running, all installation and update steps are skipped and only
      ' the start routine below runs.
      If Funktionen.IsGEOmapperRunning Then
        'GEOmapper allready running
      Else
        ' Stays True unless a VPN is active and a network load is needed; it then turns True again
        ' only if the user allows slow updates. E.g. VPN on, load needed, user declines: setup,
        ' installer and configuration steps are all skipped.
        Dim letzteVersion As Boolean = True
        If Funktionen.IstVpnAktiv(webServiceProvider) AndAlso
           Funktionen.UpdateCheck.NetLoadNecessary(properties) Then
          letzteVersion = False
          If Funktionen.UI.AllowPotentiallySlowUpdates(properties) Then letzteVersion = True
        End If

        If letzteVersion = True Then
          'MSI Paket installieren wenn vorhanden.
          Funktionen.Routinen.GEOMapperSetupExeEntpackenFallsVorhanden(properties, logger)
          'From this point on, there a MSI-Paket _will_exist_ or the GEOmapper has no Installer due to it beeing a "freetrial" or an Open-Source-Version

          If properties.IstVerteiler = False Then
            'This is an OpenSource-Version
            logger.Information("MSIPaket nicht vorhanden. Kein Verteiler.")
            logger.Information("GEOmapper starten ohne Verteiler.")
            ' Awaits the start before KillApplication is called.
            Await starteGEOMapperOhneStartexeFunktionen(properties, logger)
            Funktionen.KillApplication(ExeUpdateManager.eRestartMode.Default)
          End If

          ' The configuration is preinstalled before the installer routine runs.
          Funktionen.FileSystem.RmdataKonfigurationVorinstallieren(properties)

          Funktionen.Routinen.GEOmapperInstallerRoutine(properties, logger)

          If properties.Online Then
            'Update Konfigs:
            properties.StatusAnzeige.PushStatus("Prüfe, ob es neue Konfigurationen gibt")
            KonfigUpdateManager.Instanz.UpdateNetworkConfigs()
            logger.Debug("Konfig-Update Routine zuende.")
          End If
          ' Runs whether online or offline; only fetching network configurations above needs a
          ' connection.
          KonfigUpdateManager.Instanz.InstallKonfigWennNeuer()
        End If

        ' Runs even when letzteVersion is False, but not when GEOmapper is already running.
        Funktionen.WindowsDefenderAußnahmenSetzen(properties)
      End If


      ' Reached on every path, including when GEOmapper is already running.
      Await geomapperstarten(properties, logger)

      'der GEOmapper wurde gestartet. Wir warten, bis er fertig ist
      If GEOmapperObserver.Instanz IsNot Nothing AndAlso
       properties.User IsNot Nothing Then
        ' Waits only when an observer exists and a user is known; otherwise MainAsync goes
        ' straight to cleanup.
        Await GEOmapperObserver.Instanz.WaitForDone()
      End If

      'GEOmapper wurde gestartet und beendet:

    Catch ex As Exception
      logger.Error(ex)
      ' Rethrown after logging so that GetResult in Main sees the failure; the Finally below still
      ' runs first.
      Throw
    Finally
      logger.StoppUhrStoppen(Konstanten.Stoppuhr_PostGEOmapperStart)

      ' This only hides the window; the status thread keeps running until Main shuts the WPF
      ' application down.
      properties.StatusAnzeige.Close()

      logger.Information(Environment.NewLine & "<<< GEOmapper Start beendet")
      logger.TraceStop()
      ' Blocks until the logger has written everything, so no entries are lost when the process
      ' ends.
      logger.WaitForLoggerFinishAsync().Wait()
    End Try
  End Function

  Public Async Function starteGEOMapperOhneStartexeFunktionen(properties As IPropertyProvider, logger As ILogger) As Task
    logger.TraceStart()

    ' geomapperstarten performs the same installation check again itself.
    If Funktionen.UI.IsGEOmapperLokalInstalliertMitMeldung(properties) Then Await geomapperstarten(properties, logger)

    logger.TraceStop()
  End Function

End Module
