''' <summary>
''' Exposes read-only strings for protocol, host, root URL and several file and path names, plus one
''' settable IAbstractNetworkInterfaceWrapper that callers can replace with another implementation.
''' </summary>
Public Interface IWebServiceProvider
    ReadOnly Property Protokoll As String
    ReadOnly Property Host As String
    ReadOnly Property RootURL As String

    ReadOnly Property StartExeVersionsdatei As String
    ReadOnly Property StartExeDatei As String

    ReadOnly Property KonfigExenVersionsdatei As String
    ReadOnly Property KonfigExenPfad As String

    ReadOnly Property DatumPHP As String
    Property NetworkInterface As IAbstractNetworkInterfaceWrapper
End Interface
