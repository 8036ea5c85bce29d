Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadOCP6d.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadCore6.Ocp
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadDatabaseCore6.Outputs
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.OCP

Namespace Outputs

	<DebuggerDisplay("({OutputType}) {DestinationText}")>
	Public MustInherit Class OcpOutputBase
		Implements INotifyPropertyChanged

#Region "Members"
		Protected _ctr As Threading.CancellationTokenRegistration

		Private _semaphore As Threading.SemaphoreSlim

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Friend Sub New()
			CancellationToken = New Threading.CancellationTokenSource
			_ctr = CancellationToken.Token.Register(AddressOf OnCancelled)
			_semaphore = New Threading.SemaphoreSlim(1)
		End Sub

#End Region

#Region "Properties"

		Public MustOverride ReadOnly Property OutputType As OutputTypeEnum

		''' <summary>
		''' Text that describes the destination of this output.
		''' </summary>
		Public ReadOnly Property DestinationText As String
			Get
				If Settings Is Nothing Then
					Return UnknownDestinationText
				End If

				Return OcpShared.GetDestinationTextFromOutputSettings(Settings, OutputType)
			End Get
		End Property

		Private _IsStarted As Boolean

		''' <summary>
		''' Reports whether this output is currently running (True) or is shutdown (False).
		''' </summary>
		Public Property IsStarted As Boolean
			Get
				Return _IsStarted
			End Get
			Protected Set
				If Not _IsStarted.Equals(Value) Then
					_IsStarted = Value
					NotifyPropertyChanged("IsStarted")
				End If
			End Set
		End Property

		''' <summary>
		''' Returns the type of OCP Output as text.
		''' </summary>
		Public ReadOnly Property OutputTypeText As String
			Get
				Return EnumDescription(OutputType)
			End Get
		End Property

		Public Overridable Sub FinishOutput()
			' Only Good and Delayed are logged as updates. Every other status, including the
			' initial Cancelled, is logged as a failure.
			If Status <> UpdateStatusEnum.Good AndAlso Status <> UpdateStatusEnum.Delayed Then
				Station.Logging.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.Output, "Output", String.Format(OCPResources.FailedToUpdateOutputValueMessageText, DestinationText, UpdateStatus.Description)))
				___BRDebug.Append2(___BRDebug.DebugMode, $"UPDATE FAILED ({DestinationText}): {LastUpdateText} {Status}")
			Else
				Station.Logging.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.Output, "Output", String.Format(OCPResources.UpdatedOutputValueMessageText, DestinationText, UpdateStatus.Description)))
				___BRDebug.Append2(___BRDebug.DebugMode, $"OUTPUT UPDATED ({DestinationText}): {LastUpdateText} {Status}")
			End If

			' Every successful Wait on _semaphore in UpdateOutputAsync is balanced here, so
			' overrides must call this base method or later updates will exit at Wait(0).
			_semaphore.Release()
		End Sub

#End Region

#Region "Settings"

		''' <summary>
		''' WithEvents rewires the handler when Settings is assigned a new object, so changes on the
		''' replacement are still forwarded.
		''' </summary>
		Private WithEvents _settings As New OcpOutputSettingsBase

		Public Property Settings As OcpOutputSettingsBase
			Get
				Return _Settings
			End Get
			Protected Set
				_Settings = Value
			End Set
		End Property

		Private _Station As OcpStation

		Public Property Station As OcpStation
			Get
				Return _station
			End Get
			Set
				If _station Is Nothing OrElse Not _station.Equals(Value) Then
					_station = Value
					NotifyPropertyChanged("Station")
				End If
			End Set
		End Property

		Private _Reference As Integer

		Public Property Reference As Integer
			Get
				Return _reference
			End Get
			Set(value As Integer)
				If Not _reference.Equals(Value) Then
					_reference = Value
					NotifyPropertyChanged("Reference")
				End If
			End Set
		End Property

#End Region

#Region "Run-time"

		''' <summary>
		''' if the cancellation token is triggered then process the command.
		''' </summary>
		Protected Sub OnCancelled()
			___BRDebug.Append2(___BRDebug.DebugMode, $"({DestinationText}) OnCancelled Status: {Status}")
			' This only acts on a running cycle. A cancel while idle just leaves the source
			' cancelled until the next update replaces it.
			If Status = UpdateStatusEnum.InProgress Then
				Status = UpdateStatusEnum.Cancelling
				' This is set after Status, so the cancelling text replaces the enum name that the
				' Status setter wrote into the old description.
				UpdateStatus = New OutputStatus(0, GeneralResources.CancellingEllipsisText, "")
				DoOnCancelled()
			End If
		End Sub

		Protected Overridable Sub DoOnCancelled()
		End Sub

		''' <summary>
		''' Cancels the current update cycle, if one is underway.
		''' </summary>
		Public Sub CancelUpdate()
			___BRDebug.Append2(___BRDebug.DebugMode, $"CancelUpdate: ({DestinationText}): " + LastUpdateText)
			CancellationToken?.Cancel()
		End Sub

#End Region

#Region "Startup and Shutdown"

		''' <summary>
		''' Is called when the OCP system starts. Does any setup that needs to be done.
		''' See also <see cref="ShutdownOutput"/> and <see cref="IsStarted"/>.
		''' </summary>
		Public Overridable Sub StartupOutput()
			___BRDebug.Append2(___BRDebug.DebugMode, $"StartupOutput: ({DestinationText})")

			IsStarted = True
		End Sub

		''' <summary>
		''' Is called when the OCP system is shutting down - so it is no longer needed.
		''' Cancels any outstanding actions and releases resources.
		''' See also <see cref="StartupOutput"/> and <see cref="IsStarted"/>.
		''' </summary>
		Public Overridable Sub ShutdownOutput()
			___BRDebug.Append2(___BRDebug.DebugMode, $"ShutdownOutput: ({DestinationText})")

			' This waits up to 10 seconds for a running update to release the slot before
			' cancelling.
			_semaphore.Wait(10000)
			CancelUpdate()

			IsStarted = False
			_semaphore.Release()
		End Sub

#End Region

#Region "Settings Changed"

		''' <summary>
		''' OnSettingsPropertyChanged is called when a setting is changed.
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		Public Overridable Sub OnSettingsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		End Sub

		Private Sub _settings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _settings.PropertyChanged
			' Settings changes are re-raised under the same property name, so bindings on the
			' output see them.
			NotifyPropertyChanged(e.PropertyName)

			OnSettingsPropertyChanged(sender, e)
		End Sub

#End Region

#Region "Status"

#Region "Cancellation Token"

		Private _CancellationToken As Threading.CancellationTokenSource

		''' <summary>
		''' A token to signal that the Cancel update cycle has been requested.
		''' </summary>
		Protected Property CancellationToken As Threading.CancellationTokenSource
			Get
				Return _CancellationToken
			End Get
			Set
				_CancellationToken = Value
			End Set
		End Property

#End Region

#Region "Core Status"

		Protected _SendingIsDelayed As Boolean

		Private _Status As UpdateStatusEnum = UpdateStatusEnum.Cancelled

		''' <summary>
		''' Current status of this output.
		''' </summary>
		''' <returns></returns>
		Public Property Status As UpdateStatusEnum
			Get
				Return _Status
			End Get
			Set
				If Not _Status.Equals(Value) Then
					_Status = Value

					NotifyPropertyChanged("Status")

					' The description follows the status. Callers that want their own message must
					' assign UpdateStatus after Status.
					If UpdateStatus IsNot Nothing Then UpdateStatus.Description = _Status.ToString
				End If
			End Set
		End Property

		Private _OutputIndex As Integer

		Public Property OutputIndex As Integer
			Get
				Return _OutputIndex
			End Get
			Set
				If Not _OutputIndex.Equals(Value) Then
					_OutputIndex = Value
					NotifyPropertyChanged("OutputIndex")
				End If
			End Set
		End Property

		Private _UpdateStatus As New OutputStatus

		''' <summary>
		''' Current update status of this output.
		''' </summary>
		''' <returns></returns>
		Public Property UpdateStatus As OutputStatus
			Get
				Return _UpdateStatus
			End Get
			Set(value As OutputStatus)
				If Not _UpdateStatus.Equals(value) Then
					_UpdateStatus = value

					NotifyPropertyChanged("UpdateStatus")
				End If
			End Set
		End Property

		Private _LastUpdateUtc As Date

		''' <summary>
		''' Last update time (UTC).
		''' </summary>
		''' <returns></returns>
		Public Property LastUpdateUtc As Date
			Get
				Return Me._LastUpdateUtc
			End Get
			Set(value As Date)
				If Not _LastUpdateUtc.Equals(value) Then
					_LastUpdateUtc = value
					NotifyPropertyChanged("LastUpdateUtc")
				End If
			End Set
		End Property

#End Region

#Region "Updates"

		Private _LastUpdateText As String

		''' <summary>
		''' Last data sent to the output.
		''' </summary>
		''' <returns></returns>
		Public Property LastUpdateText As String
			Get
				Return _LastUpdateText
			End Get
			Set(value As String)
				If _LastUpdateText Is Nothing OrElse Not _LastUpdateText.Equals(value) Then
					_LastUpdateText = value
					NotifyPropertyChanged("LastUpdateText")
				End If
			End Set
		End Property

#End Region

#Region "Programming Control"

		''' <summary>
		''' Runs the code that controls the output, updating it with new information, etc.
		''' </summary>
		Public Overridable Async Function UpdateOutputAsync(updateMode As ForceUpdateModeEnum) As Task
			___BRDebug.Append2(___BRDebug.DebugMode, $"UpdateOutput: ({DestinationText})")

			Dim lastUpdateTime As DateTime = DateTime.UtcNow

			If Not IsStarted Then
				___BRDebug.Append2(DebugMode.Verbose, $"Exit: Output is not started {DestinationText}")
				Exit Function
			ElseIf Status = UpdateStatusEnum.InProgress Then
				___BRDebug.Append2(DebugMode.Verbose, $"Exit: Update already in progress for {DestinationText}")
				Throw New OCPException(UpdateIsInProgressText, "", "", 0)
			ElseIf Not _semaphore.Wait(0) Then
				'already updating so you can go home.
				Exit Function
			End If

			' A cancelled source stays cancelled, so it is replaced before each new cycle. The old
			' registration is disposed first so OnCancelled is no longer hooked to the spent
			' source.
			If CancellationToken.IsCancellationRequested Then
				_ctr.Dispose()

				CancellationToken?.Dispose()
				CancellationToken = New Threading.CancellationTokenSource
				_ctr = CancellationToken.Token.Register(AddressOf OnCancelled)
			End If

			Dim cancelToken As Threading.CancellationToken = CancellationToken.Token

			Dim runTask As Boolean = True

			Try
				' UpdateStatus is replaced before Status is set, because the Status setter writes
				' the enum name into the current UpdateStatus description.
				UpdateStatus = New OutputStatus
				Status = UpdateStatusEnum.InProgress

				___BRDebug.Append2(DebugMode.Verbose, $"Starting Output {DestinationText}")

				Dim loopyTask As Task = DoUpdateOutputWorkAsync(updateMode, cancelToken)
				Await loopyTask

				'Task has completed.
				If loopyTask.IsFaulted Then
					Status = If(loopyTask.IsFaulted, UpdateStatusEnum.Failed, UpdateStatusEnum.Good)
				Else
					' Subclasses set _SendingIsDelayed to have the cycle reported as Delayed.
					' FinishOutput logs Delayed as a success.
					Status = If(_SendingIsDelayed, UpdateStatusEnum.Delayed, UpdateStatusEnum.Good)
				End If
			Catch ex As AggregateException
				Status = UpdateStatusEnum.Failed

				UpdateStatus = New OutputStatus(ex.HResult, ex.Message, "")
			Catch ex As OCPException
				Status = UpdateStatusEnum.Failed

				UpdateStatus = New OutputStatus(ex.HResult, ex.Message, ex.Body)
			Catch ex As OperationCanceledException When cancelToken.IsCancellationRequested
				' Only the cycle's own cancellation is reported so. A request that timed out was not
				' cancelled by the token, and fails below.
				Status = UpdateStatusEnum.Good

				UpdateStatus = New OutputStatus(0, UpdateCancelledText, UpdateCancelledBeforeItCouldCompleteText)
				runTask = False
			Catch ex As Exception
				Status = UpdateStatusEnum.Failed

				Dim body As String = ex.InnerException?.Message

				UpdateStatus = New OutputStatus(ex.HResult, String.Format(GeneralResources.FailedValueText, ex.Message), body)
			Finally
				FinishOutput()

				If runTask Then
					Station.AddTrackedEventCall(TypeName(Me) + ".UpdateOutput")
				End If
			End Try

			' This is set only after a cycle actually ran. Early exits leave the previous time in
			' place.
			LastUpdateUtc = DateTime.UtcNow
		End Function

		Protected Overridable Async Function DoUpdateOutputWorkAsync(updateMode As ForceUpdateModeEnum, ct As Threading.CancellationToken) As Task
			Await Task.CompletedTask
		End Function

		''' <summary>
		''' Sets the travel flag for this output (if available).
		''' </summary>
		''' <returns></returns>
		Public Overridable Async Function SetTravelFlagAsync() As Task
			Await Task.CompletedTask
		End Function

		''' <summary>
		''' Clears the travel flag for this output (if available).
		''' </summary>
		''' <returns></returns>
		Public Overridable Async Function ClearTravelFlagAsync() As Task
			Await Task.CompletedTask
		End Function

		''' <summary>
		''' Sets the show information for this output (if available).
		''' </summary>
		''' <returns></returns>
		Public Overridable Async Function SetShowInfoAsync(showInformation As ShowInformation) As Task
			Await Task.CompletedTask
		End Function

#End Region

#End Region

#Region "Serialised"

		''' <summary>
		''' Writes all the settings to an XElement and returns it.
		''' </summary>
		''' <returns></returns>
		Public Overridable Function ToXElement() As XElement
			Dim item As New XElement("outputSettings")
			item.Add("")
			With item
				.Add(XmlFn.ToXElement(OutputType, "type"))
				.Add(XmlFn.ToXElement(Settings.BaseOutputType, "baseOutputType"))
				.Add(XmlFn.ToXElement(Settings.OutputTypeReference, "outputTypeReference"))
				' With a Nothing value the null-conditional yields Nothing, which Add ignores. The
				' element is then absent, and loading falls back to "".
				.Add(Settings.AppendText?.ToXElementCData("appendText"))

				.Add(XmlFn.ToXElement(Settings.RequireCredentials, "requireCredentials"))
				.Add(Settings.Username?.ToXElementCData("username"))

				' The password is stored only in encrypted form. LoadFromXElement must decrypt
				' with the same parameters.
				Dim encrypted As String = CryptoAES.Encrypt(Settings.Password, "<ENCRYPTION_PASSPHRASE>", "<ENCRYPTION_SALT>", "<ENCRYPTION_IV>")
				.Add(ToXElementCData(encrypted, "password"))

				.Add(Settings.SimpleTextFormat?.ToXElementCData("simpleText"))

				.Add(XmlFn.ToXElement(Settings.UpdateWhenEmpty, "updateWhenEmpty"))
				.Add(XmlFn.ToXElement(Settings.UpdateOnlyOnChange, "updateOnlyOnChange"))

				.Add(XmlFn.ToXElement(Settings.SEImportedFrom, "seImportedFrom"))
			End With

			Return item
		End Function

		Public Overridable Sub LoadFromXElement(el As XElement)
			If el Is Nothing Then
				Throw New InvalidOperationException(NoSettingsToReadText)
			End If

			Dim newType As OutputTypeEnum = ReadSettingFromXml(el, "type", OutputTypeEnum.None)

			' Settings are loaded only into an output of the matching type. A missing type element
			' reads as None and is rejected.
			If newType = OutputTypeEnum.None Then
				Throw New InvalidOperationException(InvalidOutputTypeText)
			ElseIf newType <> OutputType Then
				Throw New InvalidOperationException(OutputSettingsAreNotForThisOutputTypeText)
			End If

			Settings.BaseOutputType = ReadSettingFromXml(el, "baseOutputType", OutputTypeEnum.OutputStudio)

			Settings.OutputTypeReference = ReadSettingFromXml(el, "outputTypeReference", "")
			Settings.AppendText = ReadSettingFromXml(el, "appendText", "")

			Settings.RequireCredentials = ReadSettingFromXml(el, "requireCredentials", False)
			Settings.Username = ReadSettingFromXml(el, "username", "")

			Try
				' If decryption throws, the assignment never happens and Password keeps its
				' previous value.
				Settings.Password = CryptoAES.Decrypt(ReadSettingFromXml(el, "password", ""), "<ENCRYPTION_PASSPHRASE>", "<ENCRYPTION_SALT>", "<ENCRYPTION_IV>")
			Catch ex As Exception
				'Password failed to decrypt - leave blank and they will need to reenter it.
			End Try

			Settings.SimpleTextFormat = ReadSettingFromXml(el, "simpleText", "")

			Settings.UpdateWhenEmpty = ReadSettingFromXml(el, "updateWhenEmpty", False)
			Settings.UpdateOnlyOnChange = ReadSettingFromXml(el, "updateOnlyOnChange", False)

			Settings.SEImportedFrom = ReadSettingFromXml(el, "seImportedFrom", Nothing)
		End Sub

		''' <summary>
		''' This only creates an empty instance of the right type, and the caller still has to call
		''' LoadFromXElement. Unknown types and None return Nothing.
		''' </summary>
		Public Shared Function CreateFromXElement(el As XElement) As OcpOutputBase
			Dim newType As OutputTypeEnum = ReadSettingFromXml(el, "type", OutputTypeEnum.None)

			Select Case newType
				Case OutputTypeEnum.HTTP
					Return New HttpOutput

				Case OutputTypeEnum.IPSerial
					Return New IpSerialOutput

				Case OutputTypeEnum.FileFtp
					Return New FileFtpOutput

				Case OutputTypeEnum.Myriad
					Return New GaldeLioOutput

				Case OutputTypeEnum.DAB
					Return New DABOutput

				Case OutputTypeEnum.Dabify
					Return New DABifyOutput

				Case OutputTypeEnum.ArqivaDab
					Return New ArqivaDABOutput

				Case Else
					Return Nothing
			End Select
		End Function

#End Region

#Region "General"

		''' <summary>
		''' Goes through each item in stringsIn, and if it is normal text, adds it to the list being returned.
		''' If it is in a FILE: tag, looks at the data in the file for each line that matches:
		''' <code>day|start time|text</code>
		''' day is three letters for the day of the week, and can be comma separated.
		''' start time is the hour to start (hyphens are support for ranges).
		''' text is the text to add.
		''' 
		''' The text is parsed using OcpTagDecoder (in the Formats module).
		''' </summary>
		''' <param name="stringsIn">Strings to be checked for text and file-based items.</param>
		''' <param name="time">The time against which to check.</param>
		''' <param name="files">List of files for each file output.</param>
		''' <returns></returns>
		Public Function GetValidAltStringsForDateTime(stringsIn As List(Of String), time As Date, files As List(Of String)) As List(Of String)
			'Format:
			'dayname|start|text
			',' separated dates possible. start and end need a hyphen between them ( - )
			'no hour means all day
			'eg:
			'Mon|7|The Morning Show
			'Mon,Tue|7-8|The Breakfast Show

			Dim res As New List(Of String)
			Dim contents As String = ""

			For Each ln As String In stringsIn
				' The FILE: prefix is matched case-insensitively. The remainder after the five
				' characters is the path.
				If Left(UCase(ln), 5) = "FILE:" Then
					'We have a file - read it
					Dim fname As String = Mid(ln, 6)

					' A name without a backslash is taken relative to the application directory.
					If InStr(fname, "\") = 0 Then
						fname = IO.Path.Combine(My.Application.Info.DirectoryPath, fname)
					End If

					contents = ""
					Try
						' An unreadable or missing file leaves contents empty, so that entry adds
						' nothing.
						contents = IO.File.ReadAllText(fname)
					Catch ex As Exception
					End Try

					If String.IsNullOrWhiteSpace(contents) = False Then
						' CRLF and lone CR are folded to LF so that files with any line-ending
						' style split into the same lines.
						contents = Replace(contents, vbNewLine, vbLf)
						contents = Replace(contents, vbCr, vbLf)
						Dim linesIn As List(Of String) = Split(contents, vbLf).ToList

						For Each l2 As String In linesIn

							If l2 > "" Then
								Dim values As List(Of String) = Split(l2, "|").ToList

								' Lines with fewer than three fields are skipped. Fields after the
								' third are ignored.
								If values.Count >= 3 Then
									'good line - check dayname
									fname = ""
									' Only the first two letters of the current culture's short
									' day name are searched for in the day field. For example,
									' "Mon,Tue" matches a Tuesday through "Tu".
									If values(0).IndexOf(Left(time.ToString("ddd"), 2), StringComparison.InvariantCultureIgnoreCase) >= 0 Then
										'good day - now check time
										Dim spos As Integer = InStr(values(1), "-")

										If spos = 0 Then
											' An empty hour field matches all day. Otherwise the
											' hour must equal the field exactly, so "7" matches
											' 07:00 to 07:59. Val turns non-numeric text into 0,
											' which matches the midnight hour.
											If Trim(values(1)) = "" OrElse Val(values(1)) - Hour(time) = 0 Then
												fname = Trim(values(2))
											End If
										Else
											' For "7-8", 7 and 8 are passed to IsInRange as the
											' start and end hours.
											If IsInRange(Hour(time), Val(Left(values(1), spos - 1)), Val(Mid(values(1), spos + 1))) Then
												fname = Trim(values(2))
											End If
										End If

										' File text goes through the same tag processing as plain
										' strings, with no encoding.
										fname = OcpTagDecoder.OcpProcessString(fname, Station, Settings.SimpleTextFormat, files, OcpStringEncodingEnum.None)

										' Only non-empty processed results are added.
										If fname > "" Then
											res.Add(fname)
										End If
									End If
								End If
							End If
						Next l2
					End If
				Else
					'process string for send
					Dim fname As String = OcpTagDecoder.OcpProcessString(ln, Station, Settings.SimpleTextFormat, files, OcpStringEncodingEnum.None)

					If fname > "" Then
						res.Add(fname)
					End If
				End If
			Next ln

			Return res
		End Function

#End Region

	End Class
End Namespace
