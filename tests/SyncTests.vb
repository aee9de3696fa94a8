Imports GEOmapper_Start.Sync

Public Class SyncTests

    <Fact>
    Public Async Function FavoritenDerGruppeWerdenGeladenUndZurückgeschrieben() As Task
        Dim p As New TestProperties(NeuerOrdner())
        Dim gruppenOrdner = Directory.CreateDirectory(Path.Combine(p.RootDir, "Favoriten", "Vermessung")).FullName
        ' The user list mixes cases; the test user is found in it, so a group exists on init.
        File.WriteAllLines(Path.Combine(p.RootDir, "Favoriten", "Favoriten Gruppen.ini"), {"[Vermessung]", "Benutzernamen = meier, Tester"})
        Dim gruppenDatei = Path.Combine(gruppenOrdner, "renriRix_favourites.xml")
        File.WriteAllText(gruppenDatei, "<gruppe/>")
        ' Backdating the group file an hour makes the later local write newer, so the upload
        ' copies it.
        File.SetLastWriteTime(gruppenDatei, Now.AddHours(-1))

        Dim sync = Await FavouritesSync.InitAsync(p, Logger)
        Assert.False(sync.FavouritesSyncManager.HadNoGroupOnInit)
        Await sync.DownloadFavouritesAsync()
        ' Download puts the group's file into the local favourites file.
        Assert.Equal("<gruppe/>", File.ReadAllText(sync.LocalFavouritesFile))

        ' Backup folders are named by time; during upload the 31-day-old one must be removed and
        ' the 29-day-old one kept.
        Dim alteSicherung = Directory.CreateDirectory(Path.Combine(sync.BackupParentDir, Now.AddDays(-31).ToString("yyyy-MM-dd_HH-mm-ss"))).FullName
        Dim jüngereSicherung = Directory.CreateDirectory(Path.Combine(sync.BackupParentDir, Now.AddDays(-29).ToString("yyyy-MM-dd_HH-mm-ss"))).FullName
        File.WriteAllText(sync.LocalFavouritesFile, "<lokal/>")
        Await sync.UploadFavouritesAsync()

        Assert.Equal("<lokal/>", File.ReadAllText(gruppenDatei))
        ' Exactly one backup, holding the group file's content before the upload.
        Dim sicherung = Directory.GetFiles(sync.BackupParentDir, "renriRix_favourites.xml", SearchOption.AllDirectories).Single()
        Assert.Equal("<gruppe/>", File.ReadAllText(sicherung))
        Assert.False(Directory.Exists(alteSicherung))
        Assert.True(Directory.Exists(jüngereSicherung))
    End Function

    <Fact>
    Public Async Function BenutzerOhneGruppeBekommtEinenAbschnitt() As Task
        Dim p As New TestProperties(NeuerOrdner())
        ' With no INI, init creates one and reports that the user had no group.
        Dim sync = Await WMSDiensteV2Sync.InitAsync(p, Logger)
        Assert.True(sync.WMSDiensteV2SyncManager.HadNoGroupOnInit)

        Dim zeilen = File.ReadAllLines(Path.Combine(sync.OnlineRootWMSDiensteV2Dir, WMSDiensteV2Sync.WMSDiensteV2INIFilename))
        ' The created INI begins with [Nicht gruppiert] and adds a section named after the user,
        ' listing that user.
        Assert.Equal("[Nicht gruppiert]", zeilen.First())
        Assert.Contains("[TESTER]", zeilen)
        Assert.Contains("Benutzernamen = TESTER", zeilen)

        Dim später = Await WMSDiensteV2Sync.InitAsync(p, Logger)
        Assert.False(später.WMSDiensteV2SyncManager.HadNoGroupOnInit)
        ' A second init finds that section, so the group's target becomes
        ' root\TESTER\ServiceConnections.xml.
        Assert.Equal(Path.Combine(sync.OnlineRootWMSDiensteV2Dir, "TESTER", "ServiceConnections.xml"), später.WMSDiensteV2SyncManager.CurrentGroup.OnlineTarget)

        ' Bleibt die INI in Benutzung, wird der Abgleich abgeschaltet, statt endlos neu zu laden.
        Dim ini = Path.Combine(p.RootDir, "Favoriten", FavouritesSync.FavouritesINIFilename)
        Directory.CreateDirectory(Path.GetDirectoryName(ini))
        File.WriteAllLines(ini, {"[Nicht gruppiert]", "Benutzernamen = DUMMY"})
        Dim favoriten As Task(Of FavouritesSync)
        ' FileShare.Read keeps the INI readable but blocks writing while the stream is open; the
        ' user is not listed, so a section would have to be written.
        Using New FileStream(ini, FileMode.Open, FileAccess.Read, FileShare.Read)
            favoriten = FavouritesSync.InitAsync(p, Logger)
            Assert.True(Await Warte(Function() favoriten.IsCompleted))
        End Using
        ' Init must still complete with syncing disabled, and a later upload must not throw.
        Assert.False(favoriten.Result.FavouritesSyncManager.isEnabled)
        Await favoriten.Result.UploadFavouritesAsync()
    End Function

    <Fact>
    Public Async Function DruckvorlagenOhneDieZurückgezogenen() As Task
        Dim p As New TestProperties(NeuerOrdner())
        Dim printing = Path.Combine(p.RootDir, "Templates", "Printing")
        ' The group folder holds one file at top level and one in the A4 subfolder.
        Dim gruppe = Directory.CreateDirectory(Path.Combine(printing, "Vermessung", "A4")).Parent.FullName
        File.WriteAllLines(Path.Combine(printing, PrintingSync.PrintingINIFilename), {"[Vermessung]", "Benutzernamen = TESTER"})
        File.WriteAllText(Path.Combine(gruppe, "Lageplan.PrintLayout"), "lageplan")
        File.WriteAllText(Path.Combine(gruppe, "A4", "Hoch.PrintLayout"), "hoch")
        File.WriteAllText(Path.Combine(gruppe, "AT - Kataster.PrintLayout"), "zurückgezogen")

        Dim sync = Await PrintingSync.InitAsync(p, Logger)
        ' The withdrawn template is already deleted from the group folder by InitAsync, before any
        ' download.
        Assert.False(File.Exists(Path.Combine(gruppe, "AT - Kataster.PrintLayout")))
        Await sync.DownloadPrintingAsync()

        ' The download keeps the subfolder layout, e.g. A4\Hoch.PrintLayout stays in A4.
        Assert.Equal("lageplan", File.ReadAllText(Path.Combine(sync.LocalPrintingDir, "Lageplan.PrintLayout")))
        Assert.Equal("hoch", File.ReadAllText(Path.Combine(sync.LocalPrintingDir, "A4", "Hoch.PrintLayout")))
        Assert.False(File.Exists(Path.Combine(sync.LocalPrintingDir, "AT - Kataster.PrintLayout")))
    End Function

    <Fact>
    Public Async Function GruppenIniWirdNachIhrenRegelnGelesen() As Task
        Dim p As New TestProperties(NeuerOrdner())
        Dim ini = Path.Combine(p.RootDir, "Gruppen.ini")
        ' Covers a comment before the first section, a comment inside one, a repeated section and
        ' the test user listed under both Planung and [Nicht gruppiert].
        File.WriteAllLines(ini, {"; vor dem ersten Abschnitt",
                                 "[Vermessung]", "; Außendienst", "Benutzernamen = MEIER",
                                 "[Planung]", "Benutzernamen = huber, tester",
                                 "[Vermessung]", "Benutzernamen = schulz, Meier",
                                 "[Nicht gruppiert]", "Benutzernamen = Tester"})

        Dim gruppen = Await SyncFile.InitAsync(p, Logger, p.RootDir, ini, "datei.xml")

        ' Repeated sections are merged and names upper-cased without duplicates: MEIER, then
        ' SCHULZ; Meier is not added again.
        Assert.Equal({"MEIER", "SCHULZ"}, gruppen.Groups("Vermessung").Users)
        ' Only the comment inside the section is kept; the one before the first section is not.
        Assert.Equal({"; Außendienst"}, gruppen.Groups("Vermessung").Commented)
        ' Although the test user also appears under Planung, the free group becomes the current
        ' group.
        Assert.Same(gruppen.FreeGroup, gruppen.CurrentGroup)
        Assert.False(gruppen.HadNoGroupOnInit)
    End Function

End Class
