' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the time-span
' result, a stream that reports how far a read or write has gone, and progress change details, as
' the remote edit server's media pieces (part 005) use them. The stream does its plain work for
' real: it passes reads and writes to the stream it wraps and reports each step.
Imports System.ComponentModel
Imports System.IO

Namespace GaldeLio.Common6

    Public Class TimeSpanResult
        Inherits ObjectResult(Of TimeSpan)

        Public Sub New()
        End Sub

        Public Sub New(result As TimeSpan)
            MyBase.New(result)
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Sub New(result As TimeSpan, errorMessage As String, Optional ex As Exception = Nothing)
            MyBase.New(result, errorMessage, ex)
        End Sub
    End Class

    Partial Public Class ProgressClass
        Public Class ProgressChangedEventArgs
            Inherits EventArgs
            Public Property NewValue As Double
        End Class
    End Class

    ''' <summary>Wraps a stream and reports, as a percentage of the expected length, how much has been read or written.</summary>
    Public Class ReadWriteProgressStream
        Inherits Stream

        Private ReadOnly _Inner As Stream
        Private ReadOnly _ExpectedLength As Long
        Private _Done As Long
        Private _Disposed As Boolean

        Public Event ReadProgress As ReadProgressEventHandler
        Public Event WriteProgress As WriteProgressEventHandler
        Public Event Disposed As DisposedEventHandler

        Public Delegate Sub ReadProgressEventHandler(sender As Object, e As ProgressChangedEventArgs)
        ''' <summary>Bytes written so far, of the expected total, by the stream.</summary>
        Public Delegate Sub WriteProgressEventHandler(progress As Long, totalProgress As Long, streamObject As Object)
        Public Delegate Sub DisposedEventHandler(sender As Object, e As EventArgs)

        ''' <param name="forWriting">True when the stream is written to, False when it is read.</param>
        Public Sub New(inner As Stream, forWriting As Boolean, expectedLength As Integer)
            _Inner = inner
            _ExpectedLength = expectedLength
        End Sub

        Private Function Percent() As Integer
            If _ExpectedLength <= 0 Then Return 0
            Return CInt(Math.Min(100, _Done * 100 \ _ExpectedLength))
        End Function

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Dim n = _Inner.Read(buffer, offset, count)
            _Done += n
            RaiseEvent ReadProgress(Me, New ProgressChangedEventArgs(Percent(), Nothing))
            Return n
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            _Inner.Write(buffer, offset, count)
            _Done += count
            RaiseEvent WriteProgress(_Done, _ExpectedLength, Me)
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return _Inner.CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return _Inner.CanSeek
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return _Inner.CanWrite
            End Get
        End Property

        ''' <summary>The wrapped stream's length, or the bytes passed so far when it has none.</summary>
        Public Overrides ReadOnly Property Length As Long
            Get
                Return If(_Inner.CanSeek, _Inner.Length, _Done)
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return If(_Inner.CanSeek, _Inner.Position, _Done)
            End Get
            Set(value As Long)
                _Inner.Position = value
            End Set
        End Property

        Public Overrides Sub Flush()
            _Inner.Flush()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Return _Inner.Seek(offset, origin)
        End Function

        Public Overrides Sub SetLength(value As Long)
            _Inner.SetLength(value)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _Disposed Then
                _Disposed = True
                If disposing Then _Inner.Dispose()
                RaiseEvent Disposed(Me, EventArgs.Empty)
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public MustInherit Class ResultBase
        ''' <summary>Takes another result's outcome: its success, failure text and exception.</summary>
        Protected Sub CopyOutcomeFrom(other As ResultBase)
            If other Is Nothing Then
                SetError("No result", Nothing)
            Else
                Success = other.Success
                ErrorMessage = other.ErrorMessage
                Exception = other.Exception
            End If
        End Sub
    End Class

    Partial Public Class IntegerResult
        Public Sub New(fromResult As ResultBase)
            MyBase.New(fromResult)
        End Sub
    End Class

    ''' <summary>The one HTTP client the programs share for calls to each other's Web APIs.</summary>
    Public NotInheritable Class WebUtilitiesShared
        Public Shared ReadOnly Property SharedHttpClient As New Net.Http.HttpClient
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            Public Sub TrackEvent(eventName As String)
                TrackEvent(eventName, Nothing, Nothing)
            End Sub
        End Class
    End Class

    ''' <summary>A GUID (for example a task's) or the failure that stopped it.</summary>
    Partial Public Class GuidResult
        Inherits ResultBase

        ''' <summary>A result with another result's outcome and no GUID.</summary>
        Public Sub New(fromResult As ResultBase)
            CopyOutcomeFrom(fromResult)
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            SetError(failMessage, ex)
        End Sub
    End Class

    Partial Public Module ___BRDebug
        Public Sub EnterMethod(method As Reflection.MethodBase)
            Debug.WriteLine($"> {method?.Name}")
        End Sub

        Public Sub ExitMethod(method As Reflection.MethodBase)
            Debug.WriteLine($"< {method?.Name}")
        End Sub
    End Module

    Partial Public Module MediaDebugCalls
        Public Sub Log(message As String)
            Debug.WriteLine(message)
        End Sub
    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral
        ''' <summary>The time span without its part of a second.</summary>
        Public Function RoundDownToSecond(value As TimeSpan) As TimeSpan
            Return TimeSpan.FromSeconds(Math.Floor(value.TotalSeconds))
        End Function
    End Module

End Namespace

Namespace GaldeLio.Common6

    Public Module TimeSpanTextExtensions
        ''' <summary>The time span in words a person reads at a glance, e.g. "2.5 s" or "3.1 min".</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ToFriendlyElapsedString(value As TimeSpan, decimals As Integer) As String
            If value.TotalMinutes >= 1 Then Return $"{Math.Round(value.TotalMinutes, decimals).ToString(Globalization.CultureInfo.InvariantCulture)} min"
            Return $"{Math.Round(value.TotalSeconds, decimals).ToString(Globalization.CultureInfo.InvariantCulture)} s"
        End Function
    End Module

    Partial Public Class GuidResult
        Public Sub New(result As Guid)
            Me.Result = result
            Success = True
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug
        Public Sub Print(message As String)
            Debug.WriteLine(message)
        End Sub
    End Module

End Namespace
