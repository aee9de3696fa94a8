''' <summary>
''' Holds shared values: stopwatch names that suit the uniqueName parameter of ILogger's timer
''' methods, command-line switch strings, fixed file and shortcut names, a backup retention of 30
''' days, a settable shared IWin32Window for message boxes, and a set of illegal characters.
''' IllegaleZeichen returns the same shared array on every call, so any change to its elements is
''' seen by all callers.
''' </summary>
Public Class Konstanten
  'Timer-Namen:
  Public Const Stoppuhr_KompletterStart As String = "Kompletter Start"
  Public Const Stoppuhr_PreProcessor As String = "PreProcessor"
  Public Const Stoppuhr_PreGEOmapperStart As String = "PreGEOmapperStart"
  Public Const Stoppuhr_PostGEOmapperStart As String = "PostGEOmapperStart"

  Public Const cmdSilent As String = "-KeinDialog"
  Public Const cmdDeleteUpdate As String = "-DeleteUpdate"
  Public Const DateinameFürUpdate As String = "Update.exe"
  Public Const GEODB3VERKNÜPFUNG_NAME As String = "Original_Projektverzeichnis.lnk"
  Public Const GEORGDOKEXVERKNÜPFUNG_NAME As String = "GEORG_DokEx.lnk"

  Public Const backupRetentionDays As Integer = 30

  Public Shared messageBoxParent As IWin32Window

#Region "Konstanten ohne Tests"
  Private Shared _IllegaleZeichen As Char() = {"~"c, """"c, "#"c, "%"c, "&"c, "*"c, ":"c, "<"c, ">"c, "?"c, "/"c, "\"c, "{"c, "|"c, "}"c}
  Public Shared ReadOnly Property IllegaleZeichen As Char()
    Get
      Return _IllegaleZeichen
    End Get
  End Property
#End Region

End Class
