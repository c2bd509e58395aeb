' Stand-in for the outside Firefly library: only the members that ManualDownloader calls.
Imports System.IO
Imports System.Reflection

Namespace Firefly
    Public Class RangeInt64
        Public Lower As Long
        Public Upper As Long

        Public Sub New(ByVal Lower As Long, ByVal Upper As Long)
            Me.Lower = Lower
            Me.Upper = Upper
        End Sub
    End Class

    Public Module NumericOperations
        Public Function Min(ByVal a As Long, ByVal b As Long) As Long
            Return Math.Min(a, b)
        End Function

        Public Function Max(ByVal a As Long, ByVal b As Long) As Long
            Return Math.Max(a, b)
        End Function
    End Module

    Public Module StringDescape
        ''' <summary>
        ''' Composite formatting as String.Format, culture-invariant because it writes header values.
        ''' </summary>
        Public Function Formats(ByVal Format As String, ByVal ParamArray Args As Object()) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Format, Args)
        End Function
    End Module

    Public NotInheritable Class ExceptionInfo
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The running program's assembly description, else its title.
        ''' </summary>
        Public Shared ReadOnly Property AssemblyDescriptionOrTitle As String
            Get
                Dim a As Assembly = Assembly.GetEntryAssembly()
                If a Is Nothing Then Return ""
                Dim Description = a.GetCustomAttribute(Of AssemblyDescriptionAttribute)()
                If Description IsNot Nothing AndAlso Description.Description <> "" Then Return Description.Description
                Dim Title = a.GetCustomAttribute(Of AssemblyTitleAttribute)()
                If Title IsNot Nothing Then Return Title.Title
                Return a.GetName().Name
            End Get
        End Property

        ''' <summary>
        ''' Type, message and stack trace, inner exceptions included.
        ''' </summary>
        Public Shared Function GetExceptionInfo(ByVal ex As Exception) As String
            Return ex.ToString()
        End Function
    End Class

    Public NotInheritable Class CommandLine
        Private Sub New()
        End Sub

        Public Class CommandLineOption
            Public Name As String
        End Class

        Public Class CommandLineArguments
            Public Arguments As String()
            Public Options As CommandLineOption()
        End Class

        ''' <summary>
        ''' The process's arguments: those starting with "/" are options, the others plain arguments.
        ''' </summary>
        Public Shared Function GetCmdLine() As CommandLineArguments
            Dim Args = Environment.GetCommandLineArgs().Skip(1).ToArray()
            Return New CommandLineArguments With {
                .Arguments = Args.Where(Function(a) Not a.StartsWith("/")).ToArray(),
                .Options = Args.Where(Function(a) a.StartsWith("/")).Select(Function(a) New CommandLineOption With {.Name = a.Substring(1)}).ToArray()
            }
        End Function
    End Class
End Namespace

Namespace Firefly.TextEncoding
    Public NotInheritable Class String16
        Private Sub New()
        End Sub

        Public Shared Function UnifyNewLineToLf(ByVal s As String) As String
            Return s.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf)
        End Function
    End Class

    Public NotInheritable Class ControlChars
        Private Sub New()
        End Sub

        Public Const Cr As Char = ChrW(13)
        Public Const Lf As Char = ChrW(10)
        Public Const CrLf As String = ChrW(13) & ChrW(10)
    End Class
End Namespace

Namespace Firefly.Streaming
    Public Interface IWritableStream
        Sub Write(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
    End Interface

    ''' <summary>
    ''' Writes into the given array from Offset on.
    ''' </summary>
    Public Class ByteArrayStream
        Implements IWritableStream, IDisposable

        Private Buffer As Byte()
        Private Position As Integer

        Public Sub New(ByVal Buffer As Byte(), ByVal Offset As Integer)
            Me.Buffer = Buffer
            Me.Position = Offset
        End Sub

        Public Sub Write(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer) Implements IWritableStream.Write
            Array.Copy(Buffer, Offset, Me.Buffer, Position, Count)
            Position += Count
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A file stream: Create opens it for reading and writing, CreateReadable for reading only.
    ''' </summary>
    Public Class StreamEx
        Inherits FileStream
        Implements IWritableStream

        Private Sub New(ByVal Path As String, ByVal Mode As FileMode, ByVal Access As FileAccess, ByVal Share As FileShare)
            MyBase.New(Path, Mode, Access, Share)
        End Sub

        Public Shared Function Create(ByVal Path As String, ByVal Mode As FileMode, ByVal Share As FileShare) As StreamEx
            Return New StreamEx(Path, Mode, FileAccess.ReadWrite, Share)
        End Function

        Public Shared Function CreateReadable(ByVal Path As String, ByVal Mode As FileMode, ByVal Share As FileShare) As StreamEx
            Return New StreamEx(Path, Mode, FileAccess.Read, Share)
        End Function

        Private Sub WriteBytes(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer) Implements IWritableStream.Write
            Write(Buffer, Offset, Count)
        End Sub
    End Class
End Namespace
