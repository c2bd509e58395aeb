' Wraps a connected socket to move HTTP messages over it. ReadHeaderString takes one receive and
' cuts out the text before the blank line as the header. It keeps any bytes after that line in
' ContentBuffer, and Read hands those out before it receives more, so body reads that follow a
' header see the stream in order. WriterHeaderString and Write each send with a single call and
' treat a short send as a protocol error. ReadTo and ReadToStream pump a body of known length
' through Read in chunks and report Progress as they go.
Imports System.Net
Imports System.Net.Sockets
Imports Firefly

Public Class Http
    ''' <summary>
    ''' Caps a header at 65536 bytes, the most the single receive in ReadHeaderString takes;
    ''' SegementLength is the 16384-byte chunk ReadTo and ReadToStream copy per step.
    ''' </summary>
    Shared ReadOnly HeaderLength As Integer = &H10000
    Shared ReadOnly SegementLength As Integer = &H4000
    ''' <summary>
    ''' CR LF CR LF, the blank line that ends an HTTP header; it is searched for when reading and
    ''' appended when writing.
    ''' </summary>
    Shared ReadOnly Terminator() As Byte = {13, 10, 13, 10}
    Dim s As Socket

    Sub New(ByVal s As Socket)
        Me.s = s
    End Sub

    Function ReadRequestHeader() As HttpRequestHeader
        Return HttpRequestHeader.Parse(ReadHeaderString())
    End Function

    Function ReadResponseHeader() As HttpResponseHeader
        Return HttpResponseHeader.Parse(ReadHeaderString())
    End Function

    Sub WriterRequestHeader(ByVal h As HttpRequestHeader)
        WriterHeaderString(h.ToString)
    End Sub

    Sub WriterResponseHeader(ByVal h As HttpResponseHeader)
        WriterHeaderString(h.ToString)
    End Sub

    ''' <summary>
    ''' Body bytes that arrived in the same receive as the header; Nothing means none are waiting.
    ''' </summary>
    Dim ContentBuffer() As Byte
    Function ReadHeaderString() As String
        ' A new header may only be read once the previous body has been drained through Read,
        ' otherwise those waiting bytes would be lost.
        If ContentBuffer IsNot Nothing AndAlso ContentBuffer.Length <> 0 Then Throw New ProtocolViolationException
        Static Buffer(HeaderLength - 1) As Byte
        Dim SocketError As SocketError = SocketError.Success
        ' Only one receive is made, so the whole header must arrive in this call or the terminator
        ' search below throws.
        Dim rcv As Integer = s.Receive(Buffer, 0, HeaderLength, 0, SocketError)
        Select Case SocketError
            Case SocketError.Success
            Case SocketError.TimedOut
                Throw New TimeoutException
            Case Else
                Throw New ProtocolViolationException
        End Select

        '找结尾符
        Dim TerminatorPoint As Integer = -1
        ' Tries each start where four bytes still fit; with rcv = 100 and the terminator at 80,
        ' HeaderEnd is 84 and bytes 84 to 99, sixteen of them, become ContentBuffer.
        For i As Integer = 0 To rcv - Terminator.Length
            Dim Same As Boolean = True
            For j As Integer = 0 To Terminator.Length - 1
                If Buffer(i + j) <> Terminator(j) Then
                    Same = False
                    Exit For
                End If
            Next

            If Same Then
                TerminatorPoint = i
                Exit For
            End If
        Next
        If TerminatorPoint < 0 Then Throw New ProtocolViolationException

        Dim HeaderEnd As Integer = TerminatorPoint + Terminator.Length
        If HeaderEnd <> rcv Then ContentBuffer = Buffer.Skip(HeaderEnd).Take(rcv - HeaderEnd).ToArray
        Return Text.Encoding.ASCII.GetString(Buffer, 0, TerminatorPoint)
    End Function

    Sub Read(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer)
        If Length = 0 Then Exit Sub

        ' Stored bytes go first: a store of exactly Length or more satisfies the call by itself,
        ' while a smaller one is drained and the remainder comes from the socket.
        If ContentBuffer IsNot Nothing Then
            If ContentBuffer.Length = Length Then
                Array.Copy(ContentBuffer, 0, Buffer, Offset, Length)
                ContentBuffer = Nothing
                Exit Sub
            ElseIf ContentBuffer.Length > Length Then
                Array.Copy(ContentBuffer, 0, Buffer, Offset, Length)
                ContentBuffer = ContentBuffer.Skip(Length).ToArray
                Exit Sub
            Else
                Array.Copy(ContentBuffer, 0, Buffer, Offset, ContentBuffer.Length)
                Offset += ContentBuffer.Length
                Length -= ContentBuffer.Length
                ContentBuffer = Nothing
            End If
        End If

        ' Receive may return fewer bytes than asked for, so keep reading until Length is filled.
        ' It returns none once the peer has closed, and then the rest will never come.
        Do While Length > 0
            Dim SocketError As SocketError = SocketError.Success
            Dim rcv As Integer = s.Receive(Buffer, Offset, Length, 0, SocketError)
            Select Case SocketError
                Case SocketError.Success
                Case SocketError.TimedOut
                    Throw New TimeoutException
                Case Else
                    Throw New ProtocolViolationException
            End Select
            If rcv = 0 Then Throw New ProtocolViolationException

            Offset += rcv
            Length -= rcv
        Loop

        If Length < 0 Then Throw New InvalidOperationException
    End Sub

    Sub Write(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Length As Integer)
        If Length = 0 Then Exit Sub
        Dim send As Integer = s.Send(Buffer, Offset, Length, 0)
        If send <> Length Then Throw New ProtocolViolationException
    End Sub

    Event Progress(ByVal Offset As Long, ByVal Total As Long)
    ''' <summary>
    ''' Copies exactly Length bytes to Output in SegementLength chunks, raising Progress before the
    ''' first and after each. For Length 40000 the loop runs i = 0 to 2 with chunks 16384, 16384 and
    ''' 7232; for Length 0 only Progress(0, 0) is raised.
    ''' </summary>
    Sub ReadTo(ByVal Output As Http, ByVal Length As Long)
        Static Buffer(SegementLength - 1) As Byte
        RaiseEvent Progress(0, Length)

        Dim Received As Long = 0
        For i As Long = 0 To (Length + SegementLength - 1) \ SegementLength - 1
            Dim thisLength As Integer = CInt(NumericOperations.Min(SegementLength, Length - SegementLength * i))
            Read(Buffer, 0, thisLength)
            Output.Write(Buffer, 0, thisLength)

            Received += thisLength
            RaiseEvent Progress(Received, Length)
        Next
    End Sub

    ''' <summary>
    ''' Same chunking and Progress reports as ReadTo, writing to a stream instead of another
    ''' connection.
    ''' </summary>
    Sub ReadToStream(ByVal Output As Streaming.IWritableStream, ByVal Length As Long)
        Static Buffer(SegementLength - 1) As Byte
        RaiseEvent Progress(0, Length)

        Dim Received As Long = 0
        For i As Long = 0 To (Length + SegementLength - 1) \ SegementLength - 1
            Dim thisLength As Integer = CInt(NumericOperations.Min(SegementLength, Length - SegementLength * i))
            Read(Buffer, 0, thisLength)
            Output.Write(Buffer, 0, thisLength)

            Received += thisLength
            RaiseEvent Progress(Received, Length)
        Next
    End Sub

    Sub WriterHeaderString(ByVal h As String)
        ' The header text has no final CRLF, so the appended terminator both ends the last line
        ' and adds the blank line.
        Dim HeaderLength As Integer = Text.Encoding.ASCII.GetByteCount(h)
        Dim bh(HeaderLength + Terminator.Length - 1) As Byte
        Text.Encoding.ASCII.GetBytes(h, 0, h.Length, bh, 0)
        Array.Copy(Terminator, 0, bh, HeaderLength, Terminator.Length)

        Dim TotalLength As Integer = HeaderLength + Terminator.Length
        Dim Send As Integer = s.Send(bh)
        If Send <> TotalLength Then Throw New ProtocolViolationException
    End Sub

End Class
