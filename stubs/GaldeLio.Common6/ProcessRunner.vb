' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the runner that a
' supervising program starts a child program with (or attaches to one already running) and stops
' it through: first the child's own shutdown web address, with the launch validation key the child
' was started with (/LaunchValidationKey=, which its RequestShutdown checks), then, if it has not
' exited in time, by ending the process. It really starts and stops processes.
Imports System.Net.Http
Imports System.Threading

Namespace GaldeLio.Common6

    Partial Public Class ProcessRunner

        Public ReadOnly Property ProcessFilename As String
        Public ReadOnly Property Arguments As String
        Public ReadOnly Property ShutdownUri As String
        Public ReadOnly Property Process As Process

        ''' <summary>The key made for the process this runner started, which its shutdown request carries; empty for an attached process.</summary>
        Public ReadOnly Property LaunchValidationKey As String = ""

        ''' <summary>How long CloseProcessAsync waits for the child to exit after asking it to shut down.</summary>
        Public Property ShutdownTimeout As TimeSpan = TimeSpan.FromSeconds(10)

        Private ReadOnly _CancellationToken As CancellationToken

        Public Sub New(processFilename As String, arguments As String, shutdownUri As String, cancellationToken As CancellationToken)
            Me.ProcessFilename = If(processFilename, "")
            Me.Arguments = If(arguments, "")
            Me.ShutdownUri = shutdownUri
            _CancellationToken = cancellationToken
        End Sub

        ''' <summary>Takes charge of a process that is already running instead of starting one.</summary>
        Public Sub AttachToProcess(existing As Process)
            _Process = existing
        End Sub

        ''' <summary>Starts the program with its arguments and a new launch validation key. A missing program is reported and nothing starts.</summary>
        Public Function StartApplication() As Boolean
            If _CancellationToken.IsCancellationRequested Then Return False
            If Not ___BRGeneral.CheckFileExists(ProcessFilename) Then
                ___BRDebug.ReportError($"starting {ProcessFilename}", New IO.FileNotFoundException("The program to start was not found.", ProcessFilename), True)
                Return False
            End If
            Try
                _LaunchValidationKey = Guid.NewGuid().ToString("N")
                Dim info As New ProcessStartInfo(ProcessFilename, $"{Arguments} /LaunchValidationKey={LaunchValidationKey}".TrimStart()) With {
                    .UseShellExecute = False,
                    .WorkingDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(ProcessFilename))
                }
                _Process = Process.Start(info)
                Return _Process IsNot Nothing
            Catch ex As Exception
                ___BRDebug.ReportError($"starting {ProcessFilename}", ex, True)
                Return False
            End Try
        End Function

        Public ReadOnly Property IsRunning As Boolean
            Get
                Try
                    Return _Process IsNot Nothing AndAlso Not _Process.HasExited
                Catch ex As InvalidOperationException
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>Asks the child to shut down through its shutdown address (with ?validationKey= when this runner started it), waits for it to exit and ends it when it does not (or when forceKill is set and it is still running after the wait).</summary>
        Public Async Function CloseProcessAsync(forceKill As Boolean) As Task
            If Not IsRunning Then Return
            If Not String.IsNullOrEmpty(ShutdownUri) Then
                Try
                    Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(5))
                        Dim address As String = ShutdownUri
                        If LaunchValidationKey <> "" Then address &= If(address.Contains("?"), "&", "?") & "validationKey=" & Uri.EscapeDataString(LaunchValidationKey)
                        Using response = Await HttpController.Instance.GetAsync(address, cts.Token).ConfigureAwait(False)
                        End Using
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError($"asking {ProcessFilename} to shut down", ex, True)
                End Try
            End If
            Dim waited = Await Task.Run(Function() _Process.WaitForExit(CInt(ShutdownTimeout.TotalMilliseconds))).ConfigureAwait(False)
            If Not waited AndAlso forceKill AndAlso IsRunning Then
                Try
                    _Process.Kill()
                    _Process.WaitForExit(5000)
                Catch ex As Exception
                    ___BRDebug.ReportError($"ending {ProcessFilename}", ex, True)
                End Try
            End If
        End Function

    End Class

End Namespace
