' Turns a server name into an IP address string: a four-part dotted name that parses as an address
' comes back unchanged, otherwise the first forward-resolved address whose reverse lookup yields
' the same host name is used, with the original name as fallback.
Imports System.Net

Friend Module Hostname_IP
    Public Function IPAddress(ByVal sServerName As String) As String
        Dim sReturnValue As String
        Dim sIPAddress As String
        Dim entry As System.Net.IPAddress
        Try
            sIPAddress = String.Empty
            If sServerName.Contains(".") AndAlso Split(sServerName, ".").Length = 4 AndAlso System.Net.IPAddress.TryParse(sServerName, entry) Then
                'Assume ServerName is an IP Address
                Return (sServerName)
            Else
                'Get the IP Address from the host name
                For Each entry In Dns.GetHostEntry(sServerName).AddressList
                    ' Each address costs a reverse DNS lookup, compared trimmed and lowercased, so
                    ' "Server01" matches "server01".
                    If Dns.GetHostEntry(entry.ToString()).HostName.ToString().ToLower().Trim() = sServerName.ToLower().Trim Then
                        sIPAddress = entry.ToString()
                        Exit For
                    End If
                Next
                If sIPAddress.Length = 0 Then
                    'Let's give the hostname a trial to the app
                    sIPAddress = sServerName
                End If
                sReturnValue = sIPAddress
            End If
            Return (sReturnValue)
        Catch ex As Exception
            ' Any lookup failure returns the input name unchanged.
            Return (sServerName)
        End Try
    End Function
End Module
