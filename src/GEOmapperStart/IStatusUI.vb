Imports System.Windows

Public Interface IStatusUI
    ReadOnly Property IsVisible As Boolean
    Sub PushStatus(status As String)
    Sub Close()

    ''' <summary>
    ''' Takes the whole MessageBoxContent structure and returns the WPF MessageBoxResult for the
    ''' button that was chosen.
    ''' </summary>
    Function ShowMessagebox(template As MessageBoxContent) As MessageBoxResult
End Interface

''' <summary>
''' A value type, so each copy passed on is independent; any field left unset keeps its default
''' value.
''' </summary>
Public Structure MessageBoxContent
    Public Message As String
    Public Title As String
    Public Buttons As MessageBoxButton
    Public Image As MessageBoxImage
End Structure
