Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Das Statusfenster des Launchers (WPF, im Code aufgebaut). Es läuft im eigenen Thread
''' (modMain.StartStatusAnzeige); die Aufrufer kommen aus anderen Threads, daher geht jeder
''' Zugriff über den Dispatcher.
''' </summary>
Public Class frmWpfProzessStatus
    Inherits Window
    Implements IStatusUI

    Private logger As ILogger
    Private statusText As New TextBlock With {.Margin = New Thickness(20), .TextWrapping = TextWrapping.Wrap}

    Public Sub New(properties As IPropertyProvider, logger As ILogger)
        Me.logger = logger
        Title = "GEOmapper Start"
        Width = 420
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Content = statusText
    End Sub

    Public ReadOnly Property IstSichtbar As Boolean Implements IStatusUI.IsVisible
        Get
            Return Dispatcher.Invoke(Function() IsVisible)
        End Get
    End Property

    ''' <summary>
    ''' Zeigt den Status an, und das Fenster wieder, wenn es verborgen war.
    ''' </summary>
    Public Sub PushStatus(status As String) Implements IStatusUI.PushStatus
        logger.Debug("Status: {0}", status)
        Dispatcher.Invoke(Sub()
                              statusText.Text = status
                              If Not IsVisible Then Show()
                          End Sub)
    End Sub

    ''' <summary>
    ''' Verbirgt das Fenster; die Anwendung beendet der Launcher selbst.
    ''' </summary>
    Public Sub Schliessen() Implements IStatusUI.Close
        Dispatcher.Invoke(Sub() Hide())
    End Sub

    Public Function ShowMessagebox(template As MessageBoxContent) As MessageBoxResult Implements IStatusUI.ShowMessagebox
        Return Dispatcher.Invoke(Function() System.Windows.MessageBox.Show(Me, template.Message, template.Title, template.Buttons, template.Image))
    End Function
End Class
