Imports System.IO

Namespace Sync

    ''' <summary>
    ''' Ein Abschnitt der Gruppen-INI: der Gruppenname, seine Benutzer und Kommentarzeilen.
    ''' </summary>
    Public Class SyncGroup

        Public ReadOnly Property GroupName As String
        Public ReadOnly Property Users As New List(Of String)
        Public ReadOnly Property Commented As New List(Of String)
        Public Property IsFreeGroup As Boolean = False

        ''' <summary>
        ''' Die Datei (Favoriten, WMS-Dienste) oder der Ordner (Druckvorlagen) der Gruppe im
        ''' Online-Verzeichnis: onlineRootDir\groupName\relativePath.
        ''' </summary>
        Public ReadOnly Property OnlineTarget As String

        Public Sub New(onlineRootDir As String, groupName As String, relativePath As String)
            _GroupName = groupName
            _OnlineTarget = Path.Combine(onlineRootDir, groupName, relativePath)
        End Sub

        Public Sub AddUser(user As String)
            Users.Add(user)
        End Sub

    End Class

End Namespace
