' Parses HTTP request and response headers from text and writes them back out. Each Parse splits
' the text into lines, matches the first against a start-line pattern and turns every other line
' into an HttpHeaderField. The properties look fields up by name, ignoring case, and read typed
' values from them. ToString rebuilds the lines joined by CRLF with no final terminator, the form
' WriterHeaderString expects.
Imports System.Text.RegularExpressions
Imports Firefly

Public Class HttpRequestHeader
    Public Verb As String
    Public Url As String
    Public Version As String
    Public Fields As HttpHeaderField()

    Private Shared rRequest As New Regex("^(?<verb>\S+)\s*(?<url>\S+)\s*HTTP/(?<version>\S+)\s*$", RegexOptions.ExplicitCapture)
    Private Shared rRange As New Regex("^bytes=(?<lower>\d*)-(?<upper>\d*)$", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
    Private Shared rHost As New Regex("^http://(?<host>((?!/)\S)+).*$", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)

    ''' <summary>
    ''' Lines are split on LF after newlines are unified, and every line after the first must parse
    ''' as a field, so an empty line among them throws ArgumentException. 'GET /a HTTP/1.1' gives
    ''' Verb GET, Url /a and Version 1.1.
    ''' </summary>
    Public Shared Function Parse(ByVal h As String) As HttpRequestHeader
        Dim Lines As String() = TextEncoding.String16.UnifyNewLineToLf(h).Split(CChar(TextEncoding.ControlChars.Lf))
        If Lines.Length < 1 Then Throw New ArgumentException
        Dim m As Match = rRequest.Match(Lines(0))
        If Not m.Success Then Throw New ArgumentException
        Dim Verb As String = m.Result("${verb}")
        Dim Url As String = m.Result("${url}")
        Dim Version As String = m.Result("${version}")
        Dim Fields As HttpHeaderField() = Lines.Skip(1).Select(Function(Line) HttpHeaderField.Parse(Line)).ToArray
        Return New HttpRequestHeader With {.Verb = Verb, .Url = Url, .Version = Version, .Fields = Fields}
    End Function

    Public Function TryGetField(ByVal Name As String) As HttpHeaderField
        ' SingleOrDefault gives Nothing for an absent name and throws if the name occurs twice in
        ' any mix of case.
        Return Fields.Where(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase)).SingleOrDefault
    End Function

    Public ReadOnly Property ContentLength As Long
        Get
            ' A missing Content-Length counts as an empty body; a non-numeric value makes
            ' Long.Parse throw.
            Dim f As HttpHeaderField = TryGetField("Content-Length")
            If f IsNot Nothing Then Return Long.Parse(f.Value)
            Return 0
        End Get
    End Property

    Public ReadOnly Property ConnectionClose As Boolean
        Get
            ' An explicit Connection value decides first; otherwise HTTP/1.0 means close and 1.1
            ' keep-alive, and any other value or version throws.
            Dim f As HttpHeaderField = TryGetField("Connection")
            If f IsNot Nothing Then
                If String.Equals(f.Value, "close", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(f.Value, "keep-alive", StringComparison.OrdinalIgnoreCase) Then Return False
                Throw New Net.ProtocolViolationException
            End If
            Select Case Version
                Case "1.0"
                    Return True
                Case "1.1"
                    Return False
                Case Else
                    Throw New Net.ProtocolViolationException
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Only one 'bytes=lower-upper' form is understood, and an empty side becomes 0 or
    ''' Int64.MaxValue: 'bytes=100-' reads as 100 to MaxValue and 'bytes=-500' as 0 to 500. With no
    ''' Range field the full span 0 to MaxValue is returned.
    ''' </summary>
    Public Property Range As RangeInt64
        Get
            Dim f As HttpHeaderField = TryGetField("Range")
            If f IsNot Nothing Then
                Dim m As Match = rRange.Match(f.Value)
                If Not m.Success Then Throw New InvalidOperationException
                Dim LowerText As String = m.Result("${lower}")
                Dim UpperText As String = m.Result("${upper}")
                Dim Lower As Long
                If LowerText = "" Then
                    Lower = 0
                Else
                    Lower = Long.Parse(LowerText)
                End If
                Dim Upper As Long
                If UpperText = "" Then
                    Upper = Int64.MaxValue
                Else
                    Upper = Long.Parse(UpperText)
                End If
                If Lower > Upper Then Throw New InvalidOperationException
                Return New RangeInt64(Lower, Upper)
            End If
            Return New RangeInt64(0, Int64.MaxValue)
        End Get
        Set(ByVal Value As RangeInt64)
            ' The reverse mapping writes an upper bound of Int64.MaxValue as an empty side, so
            ' RangeInt64(100, Int64.MaxValue) becomes 'bytes=100-'; an existing field is edited in
            ' place, otherwise a new one is appended.
            Dim Lower As String = Value.Lower.ToString
            Dim Upper As String = ""
            If Value.Upper <> Int64.MaxValue Then Upper = Value.Upper.ToString
            Dim RangeText As String = StringDescape.Formats("bytes={0}-{1}", Lower, Upper)
            Dim f As HttpHeaderField = TryGetField("Range")
            If f IsNot Nothing Then
                f.Value = RangeText
            Else
                Fields = Fields.Concat(New HttpHeaderField() {New HttpHeaderField With {.Name = "Range", .Value = RangeText}}).ToArray
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Host field wins; otherwise the host is the text after an absolute http URL's scheme up to
    ''' the first slash, port included, and a relative URL with no Host field throws.
    ''' </summary>
    Public Function TryGetHost() As String
        Dim f As HttpHeaderField = TryGetField("Host")
        If f IsNot Nothing Then Return f.Value
        Dim m As Match = rHost.Match(Url)
        If m.Success Then Return m.Result("${host}")
        Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Lines are joined by CRLF but not ended by one; WriterHeaderString appends the terminator.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim l As New List(Of String)
        l.Add(StringDescape.Formats("{0} {1} HTTP/{2}", Verb, Url, Version))
        l.AddRange(Fields.Select(Function(f) f.ToString()))
        Return String.Join(TextEncoding.ControlChars.CrLf, l.ToArray)
    End Function
End Class

Public Class HttpResponseHeader
    Public Version As String
    Public StatusCode As Integer
    Public StatusText As String
    Public Fields As HttpHeaderField()

    ''' <summary>
    ''' The lazy status text leaves trailing whitespace out, so 'HTTP/1.1 404 Not Found' gives
    ''' Version 1.1, StatusCode 404 and StatusText 'Not Found'.
    ''' </summary>
    Private Shared rResponse As New Regex("^HTTP/(?<version>\S+)\s*(?<statuscode>\d+)\s*(?<statustext>.*?)\s*$", RegexOptions.ExplicitCapture)

    Public Shared Function Parse(ByVal h As String) As HttpResponseHeader
        Dim Lines As String() = TextEncoding.String16.UnifyNewLineToLf(h).Split(CChar(TextEncoding.ControlChars.Lf))
        If Lines.Length < 1 Then Throw New ArgumentException
        Dim m As Match = rResponse.Match(Lines(0))
        If Not m.Success Then Throw New ArgumentException
        Dim Version As String = m.Result("${version}")
        Dim StatusCode As Integer = Integer.Parse(m.Result("${statuscode}"))
        Dim StatusText As String = m.Result("${statustext}")
        Dim Fields As HttpHeaderField() = Lines.Skip(1).Select(Function(Line) HttpHeaderField.Parse(Line)).ToArray
        Return New HttpResponseHeader With {.Version = Version, .StatusCode = StatusCode, .StatusText = StatusText, .Fields = Fields}
    End Function

    Public Function TryGetField(ByVal Name As String) As HttpHeaderField
        Return Fields.Where(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase)).SingleOrDefault
    End Function

    Public ReadOnly Property ContentLength As Long
        Get
            Dim f As HttpHeaderField = TryGetField("Content-Length")
            If f IsNot Nothing Then Return Long.Parse(f.Value)
            Return 0
        End Get
    End Property

    Public ReadOnly Property ConnectionClose As Boolean
        Get
            Dim f As HttpHeaderField = TryGetField("Connection")
            If f IsNot Nothing Then
                If String.Equals(f.Value, "close", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(f.Value, "keep-alive", StringComparison.OrdinalIgnoreCase) Then Return False
                Throw New Net.ProtocolViolationException
            End If
            Select Case Version
                Case "1.0"
                    Return True
                Case "1.1"
                    Return False
                Case Else
                    Throw New Net.ProtocolViolationException
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the field is absent.
    ''' </summary>
    Public ReadOnly Property ContentType As String
        Get
            Dim f As HttpHeaderField = TryGetField("Content-Type")
            If f IsNot Nothing Then Return f.Value
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property AcceptRangesBytes As Boolean
        Get
            Dim f As HttpHeaderField = TryGetField("Accept-Ranges")
            Return f IsNot Nothing AndAlso String.Equals(f.Value, "bytes", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim l As New List(Of String)
        ' An empty StatusText still leaves a space after the code.
        l.Add(StringDescape.Formats("HTTP/{0} {1} {2}", Version, StatusCode, StatusText))
        l.AddRange(Fields.Select(Function(f) f.ToString()))
        Return String.Join(TextEncoding.ControlChars.CrLf, l.ToArray)
    End Function
End Class

Public Class HttpHeaderField
    Public Name As String
    Public Value As String

    ''' <summary>
    ''' The name runs up to the first colon and may hold no whitespace, so 'Host :x' fails; the
    ''' value is trimmed, so 'Host:  a  ' gives Value 'a'.
    ''' </summary>
    Private Shared rField As New Regex("^(?<name>((?!:)\S)+):\s*(?<value>.*?)\s*$", RegexOptions.ExplicitCapture)

    Public Shared Function Parse(ByVal Text As String) As HttpHeaderField
        Dim m As Match = rField.Match(Text)
        If Not m.Success Then Throw New ArgumentException
        Dim Name As String = m.Result("${name}")
        Dim Value As String = m.Result("${value}")
        Return New HttpHeaderField With {.Name = Name, .Value = Value}
    End Function

    Public Overrides Function ToString() As String
        Return StringDescape.Formats("{0}: {1}", Name, Value)
    End Function
End Class
