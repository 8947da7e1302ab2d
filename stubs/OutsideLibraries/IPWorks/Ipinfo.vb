' Stand-in for the nsoftware.IPWorks Ipinfo component (not served by any registry): the machine's
' network adapters from System.Net.NetworkInformation, one IPv4 address each ("" when an adapter
' has none); AdapterIndex chooses the adapter AdapterIPAddress reads.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace nsoftware.IPWorks

    Public Class Ipinfo
        Inherits Component

        Private ReadOnly arrAdapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()

        Public Property AdapterIndex As Integer

        Public ReadOnly Property AdapterCount As Integer
            Get
                Return arrAdapters.Length
            End Get
        End Property

        Public ReadOnly Property AdapterIPAddress As String
            Get
                For Each objAddress As UnicastIPAddressInformation In arrAdapters(AdapterIndex).GetIPProperties().UnicastAddresses
                    If objAddress.Address.AddressFamily = AddressFamily.InterNetwork Then Return objAddress.Address.ToString()
                Next
                Return ""
            End Get
        End Property

    End Class

End Namespace
