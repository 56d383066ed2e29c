' A stand-in for WMI (Windows Management Instrumentation), a Windows service that this machine lacks and
' that Mono's System.Management does not implement. It holds only what FindMACAddress calls, in the namespace
' System.Management, and answers one query for real: Win32_NetworkAdapterConfiguration WHERE IPEnabled = True
' gives this machine's adapters that are up, are not the loopback and hold an IP address, each with its
' Description and its MACAddress in Windows form. Any other class or condition answers no objects.

Namespace System.Management

    Public Class ManagementObjectSearcher
        Private Shared ReadOnly IPEnabledAdapters As New Regex(
            "^\s*SELECT\s+\*\s+FROM\s+Win32_NetworkAdapterConfiguration\s+WHERE\s+IPEnabled\s*=\s*True\s*$", RegexOptions.IgnoreCase)

        Private ReadOnly query As String

        Public Sub New(queryString As String)
            query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim found As New List(Of ManagementObject)
            If IPEnabledAdapters.IsMatch(query) Then
                For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
                    If adapter.OperationalStatus = OperationalStatus.Up AndAlso adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso
                       adapter.GetIPProperties().UnicastAddresses.Count > 0 Then
                        Dim mac = String.Join(":", adapter.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
                        found.Add(New ManagementObject(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                            {"Description", adapter.Description}, {"MACAddress", mac}}))
                    End If
                Next
            End If
            Return New ManagementObjectCollection(found)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable(Of ManagementObject)

        Private ReadOnly objects As List(Of ManagementObject)

        Friend Sub New(found As List(Of ManagementObject))
            objects = found
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ManagementObject) Implements IEnumerable(Of ManagementObject).GetEnumerator
            Return objects.GetEnumerator()
        End Function

        Private Function GetEnumeratorOfObjects() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>One WMI object: its properties by name, without regard to case as in WMI.</summary>
    Public Class ManagementObject
        Private ReadOnly properties As Dictionary(Of String, Object)

        Friend Sub New(values As Dictionary(Of String, Object))
            properties = values
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class

End Namespace
