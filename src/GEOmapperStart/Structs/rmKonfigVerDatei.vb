Namespace Structs

    ''' <summary>
    ''' Definiert eine Struktur, welche Spezifische Konfiguration charakterisiert. Hilft, MSI und EXE Konfigurationsdateien von einander zu unterscheiden.
    ''' </summary>
    Public Structure rmKonfigVerDatei

        ''' <summary>
        ''' Beinhaltet den Pfad zu einer lokalen Konfiguration, oder Nothing, falls keine lokal gefunden wurde.
        ''' </summary>
        Public localPath As String

        ''' <summary>
        ''' Der Name der Konfiguration. 
        ''' </summary>
        ''' <remarks>Die Konfiguration "Ver_GEOmapper_v6.0.9057_md.msi" hat den Namen "GEOmapper"</remarks>
        Public konfigurationName As String

        ''' <summary>
        ''' Beinhaltet den Typ der Konfiguration. Relevant bei Kundenspezifischen Konfigurationen:
        ''' </summary>
        ''' <remarks>Die Konfiguration "Ver_GEOmapper_v6.0.9057_md.msi" hat den Typ "md"</remarks>
        Public typ As String

        ''' <summary>
        ''' Beinhaltet die Version der Konfiguration.
        ''' </summary>
        ''' <remarks>Die Konfiguration "Ver_GEOmapper_v6.0.9057_md.msi" hat die Version "9057"</remarks>
        Public version As Version

        ''' <summary>
        ''' Ermittelt den Namen der rmKonfigVerDatei version Datei.
        ''' </summary>
        Public ReadOnly Property rmDateiBezeichnung As String
            Get
                ' Example: name "A", typ "md" and version 6.0.9057 give "Ver_A_md_6.0.9057".
                ' Version prints only its defined parts. A Nothing version throws
                ' NullReferenceException.
                Return String.Format("Ver_{0}_{1}_{2}", Me.konfigurationName, Me.typ, Me.version.ToString)
            End Get
        End Property

        ''' <summary>
        ''' Ermittelt den Pfad, in welchem die rmKonfigVerDatei liegt.
        ''' </summary>
        Public ReadOnly Property directory As String
            Get
                ' Returns Nothing when localPath is Nothing, that is, when no local file was
                ' found.
                Return IO.Path.GetDirectoryName(Me.localPath)
            End Get
        End Property

        ''' <summary>
        ''' Ermittelt die Verfügbare Konfiguration, ausgehend von konfigurationNeu. 
        ''' </summary>
        ''' <param name="konfigurationNeu"></param>
        Public Sub FindLocal(ByVal konfigurationNeu As rmKonfigVerDatei, localKonfig As String)
            Me.konfigurationName = konfigurationNeu.konfigurationName
            Me.typ = konfigurationNeu.typ
            ' Matches files named "Ver_<name>_<typ>_" followed by anything, in the top folder
            ' only.
            Dim suchmuster As String = String.Format("Ver_{0}_{1}_*", Me.konfigurationName, Me.typ)
            ' Only the first match is used, and the order is not specified. A missing folder
            ' throws DirectoryNotFoundException.
            Me.localPath = IO.Directory.EnumerateFiles(localKonfig, suchmuster, IO.SearchOption.TopDirectoryOnly).FirstOrDefault
            Me.version = New Version("1.0.0.0")
            If Me.localPath IsNot Nothing Then
                Dim eintrag() As String = IO.Path.GetFileName(Me.localPath).Split("_"c)
                ' Takes the fourth underscore part, for example "6.0.9057" from
                ' "Ver_A_md_6.0.9057". An underscore inside the name or typ shifts this index.
                Me.version = Version.Parse(eintrag(3))
            End If
        End Sub

    End Structure

End Namespace
