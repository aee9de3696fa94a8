Imports System.Net.NetworkInformation

''' <summary>
''' Exposes network availability and the list of network interfaces as instance calls that an
''' implementation supplies, so they can be swapped out.
''' </summary>
Public Interface IAbstractNetworkInterfaceWrapper
  Function GetIsNetworkAvailable() As Boolean
  Function GetAllNetworkInterfaces() As NetworkInterface()
End Interface
