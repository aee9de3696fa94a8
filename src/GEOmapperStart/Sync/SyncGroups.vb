' Reads a group configuration INI, where each [name] section lists users on a Benutzernamen line,
' and finds the group the upper-cased current user belongs to. The section named by FREE is kept
' apart as the free group. LadenAsync is the entry point: it first makes sure the INI folder
' exists and seeds a missing INI with a dummy free section, then loads the configuration once.
' Parsing hands each finished section to addGroupToGroups, which merges repeated sections, and
' LoadUsersCurrentGroup then picks the user's group; if there is none, a section for the user is
' appended and the load repeats. Access failures set isEnabled to False, which turns later loads
' into no-ops; derived classes also get helpers for copying with backups.
Imports System.IO
Imports System.Threading.Tasks
Imports Serilog

Namespace Sync

    Public MustInherit Class SyncGroups

        ''' <summary>
        ''' Exact, case-sensitive section name that marks the free group; also used as the header of
        ''' the dummy entry.
        ''' </summary>
        Private Const FREE As String = "Nicht gruppiert"

        ''' <summary>
        ''' Root folder handed to every SyncGroup created while parsing, together with RelativePath.
        ''' </summary>
        Private ReadOnly OnlineRootDir As String
        Private ReadOnly INI As String
        Protected logger As ILogger

        Public ReadOnly Property RelativePath As String
        ''' <summary>
        ''' Cleared on access errors or when the INI stays in use; once False, LadeKonfigAsync
        ''' returns at once, which also ends its reload recursion.
        ''' </summary>
        Public ReadOnly Property isEnabled As Boolean = True
        Public ReadOnly Property UserName As String
        ''' <summary>
        ''' Stays Nothing until a load produces a named group or finds the user; LadeKonfigAsync
        ''' treats a non-Nothing value as already loaded and skips parsing unless reloading.
        ''' </summary>
        Public ReadOnly Property Groups As Dictionary(Of String, SyncGroup) = Nothing
        Public ReadOnly Property CurrentGroup As SyncGroup
        Public ReadOnly Property FreeGroup As SyncGroup
        ''' <summary>
        ''' Set when the first parse found the user in no group, so a section for the user was
        ''' appended.
        ''' </summary>
        Public ReadOnly Property HadNoGroupOnInit As Boolean = False

        ''' <summary>
        ''' Only stores settings; nothing is read until LadenAsync. The user name is upper-cased
        ''' here to match the upper-cased names that parsing produces.
        ''' </summary>
        Public Sub New(properties As IPropertyProvider, logger As ILogger, onlineRootDir As String, iniPath As String, Optional relativePath As String = "")
            Try
                logger.TraceStart(".ctor")
                logger.Debug("CTOR-SyncGroups: {0}", properties.User)
                Me.logger = logger

                _UserName = properties.User.ToUpper
                Me.OnlineRootDir = onlineRootDir
                Me.INI = iniPath
                _RelativePath = relativePath

                logger.Debug("INI: {0}", INI)

            Catch ex As Exception
                logger.TraceStop(".ctor")
            End Try
        End Sub

        ''' <summary>
        ''' The free group is checked first, so a user listed there wins over any named group;
        ''' otherwise the first named group in dictionary order that contains the user is taken. If
        ''' nothing matches, CurrentGroup keeps its value, which after a reload is Nothing.
        ''' </summary>
        Private Sub LoadUsersCurrentGroup()
            If FreeGroup IsNot Nothing AndAlso FreeGroup.Users.Contains(UserName) Then
                _CurrentGroup = FreeGroup
            ElseIf Groups IsNot Nothing Then
                For Each kvp In Groups
                    If kvp.Value.Users.Contains(UserName) Then
                        _CurrentGroup = kvp.Value
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Group is ByRef so the caller's variable can be reset to Nothing once stored; Nothing is
        ''' ignored, which covers the call made at the first section header.
        ''' </summary>
        Private Sub addGroupToGroups(ByRef Group As SyncGroup)
            Try
                logger.TraceStart("addGroupToGroups")
                If Group IsNot Nothing Then
                    If Group.IsFreeGroup Then
                        ' A repeated free section merges its users into the first one.
                        If FreeGroup Is Nothing Then
                            _FreeGroup = Group
                        Else
                            For Each entry In Group.Users
                                If Not FreeGroup.Users.Contains(entry) Then FreeGroup.AddUser(entry)
                            Next
                        End If
                    Else
                        If Groups Is Nothing Then
                            _Groups = New Dictionary(Of String, SyncGroup)
                        End If
                        ' A second section with the same name adds only its new users to the
                        ' stored group; its comment lines are dropped.
                        If Groups.ContainsKey(Group.GroupName) Then
                            For Each entry In Group.Users
                                If Not Groups.Item(Group.GroupName).Users.Contains(entry) Then
                                    Groups.Item(Group.GroupName).AddUser(entry)
                                End If
                            Next
                        Else
                            Groups.Add(Group.GroupName, Group)
                        End If
                    End If
                    Group = Nothing
                End If
            Finally
                logger.TraceStop("addGroupToGroups")
            End Try
        End Sub

        ''' <summary>
        ''' Parses only on the first call or when Reload is True. If the user is in no group, a
        ''' section is appended and the method calls itself with Reload, which is expected to find
        ''' it; if appending failed, isEnabled is False and the nested call returns at once.
        ''' </summary>
        Private Async Function LadeKonfigAsync(Optional Reload As Boolean = False) As Task
            Try
                logger.TraceStart("LadeKonfigAsync")
                If Not isEnabled Then
                    Exit Function
                ElseIf Groups IsNot Nothing AndAlso Not Reload Then
                    Exit Function
                End If
                logger.StoppUhrStarten("LadeKonfigAsync")
                ' State is cleared so the re-parse starts empty instead of merging into the old
                ' groups.
                If Reload Then
                    _FreeGroup = Nothing
                    _CurrentGroup = Nothing
                    _Groups = Nothing
                End If

                Try
                    Await ParseGroupsIniAsync(INI)
                    LoadUsersCurrentGroup()
                    If CurrentGroup Is Nothing Then
                        _HadNoGroupOnInit = True
                        Await ZuIniHinzufügen()
                        Await LadeKonfigAsync(True)
                    Else
                        ' A user found only in the free group leaves Groups Nothing; an empty
                        ' dictionary marks the configuration as loaded so later calls skip
                        ' parsing.
                        If Groups Is Nothing Then
                            _Groups = New Dictionary(Of String, SyncGroup)
                        End If
                    End If

                Catch ex As Exception
                    ' Any other failure during parsing or appending disables syncing instead of
                    ' propagating to the caller.
                    Funktionen.UI.ShowAccessErrorParseGroupsIni(ex, INI)
                    _isEnabled = False
                End Try
            Finally
                logger.StoppUhrStoppen("LadeKonfigAsync")
                logger.TraceStop("LadeKonfigAsync")
            End Try
        End Function

        ''' <summary>
        ''' Folder creation runs first so that a missing INI is seeded with a dummy free section
        ''' before it is parsed.
        ''' </summary>
        Public Async Function LadenAsync() As Task
            Await OrdnerstrukturErstellenAsync()
            Await LadeKonfigAsync()
        End Function

        ''' <summary>
        ''' Reads line by line, building one SyncGroup per section and passing the previous one to
        ''' addGroupToGroups when the next header appears; the last group is passed after the loop.
        ''' </summary>
        Private Async Function ParseGroupsIniAsync(iniPath As String) As Task
            Try
                logger.TraceStart("ParseGroupsIniAsync")
                Using reader As New StreamReader(iniPath)
                    Dim Group As SyncGroup = Nothing
                    Do While Not reader.EndOfStream
                        Dim line = Await reader.ReadLineAsync
                        line = line.Trim
                        If Not String.IsNullOrWhiteSpace(line) Then
                            ' Comment lines are kept with the current section; before the first
                            ' section they fall through to the key branch and are ignored there.
                            If line.StartsWith(";") AndAlso Group IsNot Nothing Then
                                Group.Commented.Add(line)
                            ElseIf line.StartsWith("[") AndAlso line.EndsWith("]") Then
                                addGroupToGroups(Group)
                                ' All leading [ and trailing ] are removed but inner spaces stay,
                                ' so only an exact [Nicht gruppiert] header marks the free group.
                                line = line.TrimStart("["c).TrimEnd("]"c)
                                Group = New SyncGroup(OnlineRootDir, line, RelativePath)
                                Group.IsFreeGroup = line.Equals(FREE)
                            ElseIf Not String.IsNullOrWhiteSpace(line) Then
                                Dim entry = line.Split("="c)
                                ' Only the Benutzernamen key is read. Example: Benutzernamen =
                                ' mueller, , Schmidt, MUELLER adds MUELLER and SCHMIDT once each;
                                ' names appearing before any section are dropped.
                                If entry(0).Trim.Equals("Benutzernamen") Then
                                    For Each user In entry(1).Split(","c)
                                        user = user.Trim.ToUpper()
                                        If Not String.IsNullOrWhiteSpace(user) Then
                                            If Group IsNot Nothing AndAlso Not Group.Users.Contains(user) Then
                                                Group.AddUser(user)
                                            End If
                                        End If
                                    Next user
                                End If
                            End If
                        End If
                    Loop
                    addGroupToGroups(Group)
                End Using
            Catch uae As UnauthorizedAccessException
                ' Only access errors are handled here and they disable syncing; other exceptions
                ' reach the handler in LadeKonfigAsync.
                Funktionen.UI.ShowAccessErrorRead(INI)
                _isEnabled = False
                logger.Information("Zugriffsfehler: {0}", INI)
            Finally
                logger.TraceStop("ParseGroupsIniAsync")
            End Try
        End Function

        Private Async Function OrdnerstrukturErstellenAsync() As Task
            Try
                logger.TraceStart("OrdnerstrukturErstellenAsync")
                logger.Information("Function OrdnerstrukturErstellenAsync Printing")
                ' Only the INI's folder is created here; the file itself is seeded by
                ' DummyEintragErstellen.
                Dim iniDir = Path.GetDirectoryName(INI)
                If Not Directory.Exists(iniDir) Then
                    logger.Debug("Erstelle Ordner: {0}", iniDir)
                    Directory.CreateDirectory(iniDir)
                End If
                Await DummyEintragErstellen()

            Catch ex As UnauthorizedAccessException
                logger.Error(ex)
                ' The dialog is modal, so loading waits until it is closed; syncing stays disabled
                ' afterwards.
                Using frm As New frmAccessViolation(ex.ToString + vbNewLine + vbNewLine +
                                                    "Druckvorlagen Ordnerstruktur kann nicht erstellt werden.", True)
                    frm.ShowDialog()
                    _isEnabled = False
                End Using
            Finally
                logger.TraceStop("OrdnerstrukturErstellenAsync")
            End Try
        End Function

        ''' <summary>
        ''' Appends to the INI, creating an empty file first if needed. With isDummy a free section
        ''' holding the placeholder user DUMMY is written; otherwise a section for the current user.
        ''' </summary>
        Public Async Function ZuIniHinzufügen(Optional isDummy As Boolean = False) As Task
            Try
                logger.TraceStart("ZuIniHinzufügen")
                Dim counter As Integer = 0
                If Not File.Exists(INI) Then
                    File.Create(INI).Close()
                End If
                ' This waits at most 4 × 500 ms = 2 s. If the file is still in use, nothing is
                ' written and syncing is disabled, so the reload stops.
                While Funktionen.FileSystem.IstDateiInBenutzung(INI) AndAlso counter <> 4
                    Await Task.Delay(500)
                    counter += 1
                End While
                If Not Funktionen.FileSystem.IstDateiInBenutzung(INI) Then
                    Using sw As New StreamWriter(INI, True)
                        If isDummy Then
                            sw.WriteLine($"[{FREE}]")
                            sw.WriteLine("Benutzernamen = DUMMY")
                            sw.WriteLine()
                        Else
                            Dim name = UserName
                            ' Each entry of Konstanten.IllegaleZeichen is replaced by an
                            ' underscore only in the section header; the Benutzernamen line keeps
                            ' the unchanged name, so lookup by user still finds the group.
                            For Each e In Konstanten.IllegaleZeichen
                                If name.Contains(e) Then
                                    name = name.Replace(e, "_")
                                End If
                            Next
                            sw.WriteLine($"[{name}]")
                            sw.WriteLine($"Benutzernamen = {UserName}")
                            sw.WriteLine()
                        End If

                    End Using
                Else
                    _isEnabled = False
                End If

            Catch uae As UnauthorizedAccessException
                Funktionen.UI.ShowAccessErrorRead(INI)
                _isEnabled = False
                logger.Information("Zugriffsfehler: {0}", INI)
            Finally
                logger.TraceStop("ZuIniHinzufügen")
            End Try
        End Function

        ''' <summary>
        ''' Backup folders are named by timestamps in this format, which SicherungsordnerErmitteln
        ''' both writes and parses back.
        ''' </summary>
        Private Const SicherungsZeitformat As String = "yyyy-MM-dd_HH-mm-ss"

        ''' <summary>
        ''' Löscht die Sicherungsordner unter backupParentDir, die älter als days Tage sind, und gibt
        ''' den Ordner für die Sicherungen dieses Abgleichs zurück (nach der Zeit benannt).
        ''' </summary>
        Protected Shared Function SicherungsordnerErmitteln(backupParentDir As String, days As Integer) As String
            ' Only subfolders whose name parses exactly in this format are candidates, so other
            ' folders are left alone. Example with days = 7: a folder stamped eight days ago is
            ' deleted, one stamped six days ago stays. The returned path uses the current local
            ' time and is not created here.
            If Directory.Exists(backupParentDir) Then
                For Each ordner In Directory.GetDirectories(backupParentDir)
                    Dim zeit As DateTime
                    If DateTime.TryParseExact(Path.GetFileName(ordner), SicherungsZeitformat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, zeit) AndAlso
                       zeit < Now.AddDays(-days) Then
                        Directory.Delete(ordner, True)
                    End If
                Next
            End If
            Return Path.Combine(backupParentDir, Now.ToString(SicherungsZeitformat))
        End Function

        ''' <summary>
        ''' Kopiert source nach target, wenn target fehlt oder älter ist. Ein target, das
        ''' überschrieben wird, wird vorher nach backupFile gesichert.
        ''' </summary>
        Protected Sub KopiereWennNeuer(source As String, target As String, backupFile As String)
            ' Write times are compared in UTC; equal times count as up to date, so neither copy
            ' nor backup happens. A missing source does nothing, and a missing target is copied
            ' without a backup.
            If Not File.Exists(source) Then Return
            If File.Exists(target) Then
                If File.GetLastWriteTimeUtc(target) >= File.GetLastWriteTimeUtc(source) Then Return
                Funktionen.FileSystem.Copy(target, backupFile, True)
            End If
            logger.Debug("Kopiere {0} nach {1}", source, target)
            Funktionen.FileSystem.Copy(source, target, True)
        End Sub

        ''' <summary>
        ''' Only a missing INI gets the dummy free section, so an existing file is not changed here.
        ''' </summary>
        Private Async Function DummyEintragErstellen() As Task
            logger.TraceStart("DummyEintragErstellen")
            If Not File.Exists(INI) Then
                Await ZuIniHinzufügen(True)
            End If
            logger.TraceStop("DummyEintragErstellen")
        End Function

    End Class

End Namespace
