' Checks a local file against what a server returns for the same request by sampling it. The file
' is split into at most 1024 parts, and for each part only its first 1024 bytes (fewer if the part
' is shorter) are fetched with a Range request and compared byte for byte. One connection is
' reused across parts and reopened whenever either side asks to close. Mismatching parts are
' collected, adjacent ones merged, and the result or any failure is shown through UiCaller;
' cancellation stops the run without a dialog.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports Firefly
Imports Firefly.Streaming

Public Class Verifyer
    Private Cancellation As CancellationToken
    Private RequestHeader As HttpRequestHeader
    Private FilePath As String
    ''' <summary>
    ''' Milliseconds, applied as the send and receive timeout of every server socket opened in Run.
    ''' </summary>
    Private Timeout As Integer = 60000

    Public Sub New(ByVal Cancellation As CancellationToken, ByVal RequestHeader As String, ByVal FilePath As String)
        Me.Cancellation = Cancellation
        Me.RequestHeader = HttpRequestHeader.Parse(RequestHeader)
        Me.FilePath = FilePath
    End Sub

    ''' <summary>
    ''' Reports to the form first, then turns a cancellation request into TaskCanceledException,
    ''' which Run catches without showing anything.
    ''' </summary>
    Private Sub Progress(ByVal Offset As Long, ByVal Total As Long)
        UiCaller.Progress(Offset, Total)

        If Cancellation.IsCancellationRequested Then
            Throw New TaskCanceledException
        End If
    End Sub

    Public Sub Run()
        ' Declared outside Try so that Finally closes a connection left open by a Return or an
        ' exception.
        Dim ServerSocket As Socket = Nothing
        Try

            Dim Host = RequestHeader.TryGetHost
            If Host = "" Then
                Throw New ProtocolViolationException("Request Host not parsed")
            End If

            Dim TargetEndPoint = DnsCache.DomainEndPointToIPEndPoint(Host)

            Dim ServerHttp As Http = Nothing


            Dim Length As Long = New FileInfo(FilePath).Length


            ' Part size is the length divided by 1024 rounded up, but at least 1024, so Count
            ' never exceeds 1024: 10,000,000 bytes give PartSize 9766 and Count 1024, 3000 bytes
            ' give PartSize 1024 and Count 3, and an empty file gives Count 0 and shows Success.
            Dim PartSize As Long = Max((Length + 1024 - 1) \ 1024, 1024)
            Dim Count As Long = (Length + PartSize - 1) \ PartSize

            Dim WindowSize As Integer = 1024

            Dim FileBuffer(0 To WindowSize - 1) As Byte
            Dim NetworkBuffer(0 To WindowSize - 1) As Byte

            Dim ErrorRange As New List(Of RangeInt64)

            Using Stream = StreamEx.CreateReadable(FilePath, FileMode.Open, FileShare.Read)
                Dim Part As Long
                Dim RangeOffset As Long
                Dim RangeLength As Long
                Dim BufferSize As Long

                For Part = 0 To Count - 1
                    Progress(Part, Count)

                    RangeOffset = Part * PartSize
                    RangeLength = Min(PartSize, Length - RangeOffset)
                    ' Only the window at the start of each part is compared; in the 3000-byte case
                    ' the last part spans 2048-2999, so its window is those 952 bytes.
                    BufferSize = Min(WindowSize, RangeLength)

                    ' Range spans the whole part and is what gets reported on a mismatch, while
                    ' Read spans just the sampled window sent in the Range header.
                    Dim Range As New RangeInt64(RangeOffset, RangeOffset + RangeLength - 1)
                    Dim Read As New RangeInt64(RangeOffset, RangeOffset + BufferSize - 1)
                    RequestHeader.Range = Read
                    If ServerSocket Is Nothing Then
                        ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        ServerSocket.ReceiveTimeout = Timeout
                        ServerSocket.SendTimeout = Timeout
                        ServerSocket.Connect(TargetEndPoint)
                        ServerHttp = New Http(ServerSocket)
                    End If

                    ServerHttp.WriterRequestHeader(RequestHeader)

                    Dim ResponseHeader = ServerHttp.ReadResponseHeader

                    If Not String.Equals(ResponseHeader.ContentType, "application/octet-stream",
                                           StringComparison.OrdinalIgnoreCase) Then
                        UiCaller.ShowError("ServerReturnNonOctet")
                        Return
                    End If

                    ' A body length other than the requested window means the range was not
                    ' honoured at this offset; Return still passes through Finally, which disposes
                    ' the socket.
                    If ResponseHeader.ContentLength <> BufferSize Then
                        UiCaller.ShowError(Formats("ServerReturnErrorAt {0}", RangeOffset))
                        Return
                    End If

                    Using ServerStream As New Streaming.ByteArrayStream(NetworkBuffer, 0)
                        ServerHttp.ReadToStream(ServerStream, BufferSize)
                    End Using

                    ' Either side asking to close ends this connection, so the next part opens a
                    ' fresh one above.
                    If RequestHeader.ConnectionClose OrElse ResponseHeader.ConnectionClose Then
                        ServerSocket.Shutdown(SocketShutdown.Both)
                        ServerSocket.Dispose()
                        ServerSocket = Nothing
                        ServerHttp = Nothing
                    End If

                    Stream.Position = RangeOffset
                    Stream.Read(FileBuffer, 0, CInt(BufferSize))

                    ' Both buffers are reused and may still hold bytes from an earlier part beyond
                    ' BufferSize, so only the first BufferSize bytes are compared.
                    If Not FileBuffer.Take(CInt(BufferSize)).SequenceEqual(NetworkBuffer.Take(CInt(BufferSize))) Then
                        ErrorRange.Add(Range)
                    End If

                Next
                Progress(Count, Count)
                If ServerSocket IsNot Nothing Then
                    ServerSocket.Shutdown(SocketShutdown.Both)
                    ServerSocket.Dispose()
                    ServerSocket = Nothing
                    ServerHttp = Nothing
                End If
            End Using

            If ErrorRange.Count > 0 Then
                Dim MergedErrorRange As New List(Of RangeInt64)

                ' Parts were checked in ascending order, so a range starting right after the
                ' previous one's Upper is merged into it; 0-1023 and 1024-2047 become 0-2047.
                Dim Last As RangeInt64 = Nothing
                For Each Item In ErrorRange
                    If Last IsNot Nothing Then
                        If Last.Upper + 1 = Item.Lower Then
                            Last.Upper = Item.Upper
                            Continue For
                        Else
                            MergedErrorRange.Add(Last)
                        End If
                    End If
                    Last = Item
                Next
                If Last IsNot Nothing Then
                    MergedErrorRange.Add(Last)
                End If
                UiCaller.ShowError("ErrorAt", String.Join(TextEncoding.ControlChars.CrLf.ToString, MergedErrorRange.Select(
                    Function(r As RangeInt64) As String
                        Return Formats("{0}-{1}", r.Lower, r.Upper)
                    End Function).ToArray))
            Else
                UiCaller.ShowInfo("Success")
            End If
        Catch ex As TaskCanceledException
        Catch ex As Exception
            ' Any other failure, including socket errors and the missing-host check above, is
            ' shown with its exception details.
            UiCaller.ShowError("Failure", ExceptionInfo.GetExceptionInfo(ex))
        Finally
            If ServerSocket IsNot Nothing Then ServerSocket.Dispose()
        End Try
    End Sub
End Class
