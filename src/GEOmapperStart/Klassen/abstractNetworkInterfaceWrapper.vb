Imports System.Net.NetworkInformation

Namespace Klassen
    ''' <summary>
    ''' Forwards each member to the matching static NetworkInterface method, so code can hold
    ''' IAbstractNetworkInterfaceWrapper instead of calling the static class.
    ''' </summary>
    Public Class abstractNetworkInterfaceWrapper
        Implements IAbstractNetworkInterfaceWrapper

        ''' <summary>
        ''' Reports whether any network connection is available, straight from the static API.
        ''' </summary>
        Public Function GetIsNetworkAvailable() As Boolean Implements IAbstractNetworkInterfaceWrapper.GetIsNetworkAvailable
            Return NetworkInterface.GetIsNetworkAvailable
        End Function

        Public Function GetAllNetworkInterfaces() As NetworkInterface() Implements IAbstractNetworkInterfaceWrapper.GetAllNetworkInterfaces
            Return NetworkInterface.GetAllNetworkInterfaces
        End Function
    End Class
End Namespace
