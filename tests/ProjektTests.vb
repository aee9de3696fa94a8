Imports GEOmapper_Start.IXRITRA.Dateisystem
Imports GEOmapper_Start.Klassen

Public Class ProjektTests

    <Fact>
    Public Sub ProjektsperrenWerdenErkannt()
        ' One folder stands for the network share, the other for the local copy.
        Dim netz = NeuerOrdner(), lokal = NeuerOrdner()
        Dim geodb3 = Path.Combine(netz, "Projekt.geodb3")

        ' Created before any lock file exists and checked again afterwards, so each IsLocked call
        ' must look at the disk anew.
        Dim rmLock As New RMlock(geodb3, Logger)
        Assert.False(rmLock.IsLocked())
        ' The lock file shares the project's base name with the .rmLOCK extension: first line the
        ' user, second the opening time.
        File.WriteAllText(Path.Combine(netz, "Projekt.rmLOCK"), "MEIER" & vbCrLf & "16.12.2026 08:00")
        Assert.True(rmLock.IsLocked())
        Dim info = rmLock.GetLockInfo()
        ' All three fields are compared at once as one array.
        Assert.Equal({"Projekt.geodb3", "MEIER", "16.12.2026 08:00"}, {info.dateiName, info.benutzerName, info.geöffnetSeit})

        Dim use As New UseDatei(geodb3, Logger)
        ' Sperre writes a .use file both next to the project and in the local folder.
        use.Sperre(lokal, geodb3)
        Assert.True(File.Exists(Path.Combine(netz, "Projekt.use")))
        Assert.True(File.Exists(Path.Combine(lokal, "Projekt.use")))
        ' The file just written by Sperre does not count as locked; once it holds a user and a
        ' time, it does.
        Assert.False(use.IstGesperrt())
        File.WriteAllLines(use.Pfad, {"MEIER", "16.12.2026 08:00"})
        Assert.True(use.IstGesperrt())
        ' Unlocking deletes the file, after which the project counts as unlocked again.
        use.Entsperre()
        Assert.False(File.Exists(use.Pfad))
        Assert.False(use.IstGesperrt())
    End Sub

    <Fact>
    Public Async Function XmlDateienWerdenInBeideRichtungenAusgetauscht() As Task
        Dim netz = NeuerOrdner(), lokal = NeuerOrdner()
        ' One proxy per direction, each started with its counterpart, so the test covers both
        ' directions and a file changed again after it has been copied.
        Dim zuLokal As New DateisystemProxy(netz, lokal, "*.xml")
        Dim zuNetz As New DateisystemProxy(lokal, netz, "*.xml")
        zuLokal.Start(zuNetz)
        zuNetz.Start(zuLokal)

        File.WriteAllText(Path.Combine(netz, "a.xml"), "aus dem Netz")
        File.WriteAllText(Path.Combine(lokal, "b.xml"), "lokal")
        ' c.txt does not match the *.xml filter and must stay only in the local folder.
        File.WriteAllText(Path.Combine(lokal, "c.txt"), "bleibt lokal")
        Assert.True(Await Warte(Function() Inhalt(Path.Combine(lokal, "a.xml")) = "aus dem Netz" AndAlso Inhalt(Path.Combine(netz, "b.xml")) = "lokal"))
        ' Während der Proxy die Datei kopiert, kann sie nicht geschrieben werden.
        Assert.True(Await Warte(Function() Schreibe(Path.Combine(lokal, "a.xml"), "geändert")))
        ' The change made locally must reach the network copy, i.e. the file travels back the way
        ' it came.
        Assert.True(Await Warte(Function() Inhalt(Path.Combine(netz, "a.xml")) = "geändert"))
        Assert.False(File.Exists(Path.Combine(netz, "c.txt")))

        zuLokal.Stop()
        zuNetz.Stop()
        ' After Stop, a new file must still be uncopied after two seconds.
        File.WriteAllText(Path.Combine(netz, "d.xml"), "nach dem Ende")
        Await Task.Delay(2000)
        Assert.False(File.Exists(Path.Combine(lokal, "d.xml")))
    End Function

    <Fact>
    Public Sub ArbeitskopieHilfen()
        ' Paths that differ only in letter case must give the same key; different project names
        ' must not.
        Assert.Equal(Funktionen.EindeutigMachen("/Server/Projekte/A.geodb3"), Funktionen.EindeutigMachen("/SERVER/projekte/a.GEODB3"))
        Assert.NotEqual(Funktionen.EindeutigMachen("/Server/Projekte/A.geodb3"), Funktionen.EindeutigMachen("/Server/Projekte/B.geodb3"))

        Dim ordner = NeuerOrdner()
        Dim verknüpfung = Path.Combine(ordner, Konstanten.GEODB3VERKNÜPFUNG_NAME)
        Funktionen.FileSystem.erstelleVerknüpfung(verknüpfung, "/Server/Projekte")
        ' The link file holds the target path as plain text.
        Assert.Equal("/Server/Projekte", File.ReadAllText(verknüpfung))

        Dim geodb3 = Path.Combine(ordner, "A.geodb3")
        File.WriteAllText(geodb3 & ".old", "")
        ' RemoveOldProject must delete the project's .old file.
        Funktionen.Routinen.RemoveOldProject(geodb3, New TestProperties(ordner), Logger)
        Assert.False(File.Exists(geodb3 & ".old"))
    End Sub

End Class
