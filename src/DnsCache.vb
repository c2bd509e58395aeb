' Turns "host" or "host:port" strings into IPv4 endpoints, with port 80 as the default. Each
' host's address is memoized in a process-wide dictionary guarded by SyncLock. A lookup tries the
' cache first, then literal IP parsing, then DNS, and writes the result back. Entries are never
' evicted.
Imports System.Net
Public Class DnsCache
    Private Shared Cache As New Dictionary(Of String, IPAddress)
    Public Shared Function DomainEndPointToIPEndPoint(ByVal Host As String) As IPEndPoint
        Dim HostName As String = ""
        Dim Port As Integer = 80

        ' The string is split at the first colon, so "example.com:8080" gives host "example.com"
        ' and port 8080. A non-numeric port makes Integer.Parse throw.
        If Host.Contains(":") Then
            HostName = Host.Substring(0, Host.IndexOf(":"))
            Port = Integer.Parse(Host.Substring(Host.IndexOf(":") + 1))
        Else
            HostName = Host
        End If
        Dim Ip As IPAddress = Nothing
        ' The lock covers only dictionary access, so two concurrent misses on one host may both
        ' resolve it; the later write simply overwrites the earlier one.
        SyncLock Cache
            Cache.TryGetValue(HostName, Ip)
        End SyncLock
        If Ip IsNot Nothing Then
            Return New IPEndPoint(Ip, Port)
        End If
        ' Literal addresses skip DNS entirely but are still cached under their own text.
        If IPAddress.TryParse(HostName, Ip) Then
            SyncLock Cache
                If Cache.ContainsKey(HostName) Then
                    Cache(HostName) = Ip
                Else
                    Cache.Add(HostName, Ip)
                End If
            End SyncLock
            Return New IPEndPoint(Ip, Port)
        End If
        Dim HostEntry As IPHostEntry = Nothing
        Try
            HostEntry = Dns.GetHostEntry(HostName)
        Catch ex As Exception
            Stop
            Throw
        End Try
        Dim AddressList = HostEntry.AddressList
        If AddressList.Length < 1 Then
            Throw New InvalidOperationException()
        End If
        ' Only the first IPv4 address returned is used and cached, since the callers' sockets are
        ' IPv4. With none, First throws InvalidOperationException.
        Dim Address = AddressList.First(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork)
        SyncLock Cache
            If Cache.ContainsKey(HostName) Then
                Cache(HostName) = Address
            Else
                Cache.Add(HostName, Address)
            End If
        End SyncLock
        Return New IPEndPoint(Address, Port)
    End Function
End Class
