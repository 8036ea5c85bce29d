' Serves the gRPC callbacks through which a remote media engine reports player and engine events
' back to this application. Per-player calls look up a remote player proxy by its reference in the
' engine's RemoteMediaEngineClient, turn the JSON payload into the matching event type with
' Newtonsoft.Json, and forward it to that proxy. Engine-wide calls (fallback list state, server
' terminating, settings, new play logs) act on the RemoteMediaEngineClient directly. Most handlers
' report failure inside the reply through ExceptionMessage and ExceptionTypeName rather than
' failing the call. The one shared state is the engine given to the constructor.
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports Grpc.Core
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.SmoothStream6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports Newtonsoft.Json

Public Class EngineCallbackHostGrpc
	Inherits MediaEngineCallback.MediaEngineCallbackBase

	''' <summary>
	''' Engine whose RemoteMediaEngineClient holds the player proxies every handler reaches; set
	''' once here and never replaced.
	''' </summary>
	Private _Engine As MediaEngine
	Sub New(engine As MediaEngine)
		_Engine = engine
	End Sub

	Public Overrides Function MediaItemChanged(request As ItemChangedRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		' Traces the player reference and raw JSON on entry; the Finally block pairs this with
		' ExitMethod2 on every return path.
		___BRDebug.EnterMethod2(, String.Format("{0}:{1}", request.PlayerReference, request.MediaItemJson))
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			' If _Engine or RemoteMediaEngineClient is Nothing, the null-conditional chain yields
			' Nothing, which If treats as False, so the call takes the player-not-found branch
			' instead of throwing. Players itself is not null-guarded, so a missing collection
			' throws and is caught below.
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
				Dim mediaItem As MediaItem = JsonConvert.DeserializeObject(Of MediaItem)(request.MediaItemJson)
				player.MediaItemChanged(mediaItem)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				' Unknown reference: Result keeps its default False and only the resource text is
				' sent, with no ExceptionTypeName, so the caller can tell this apart from a caught
				' exception.
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If
		Catch ex As Exception
			' Any failure, including bad JSON or an exception raised by the player, comes back
			' inside the reply as the full exception text and type name instead of failing the
			' gRPC call.
			Return Task.FromResult(New GBooleanResult With {
		.Result = False,
		.ExceptionMessage = ex.ToString(),
		.ExceptionTypeName = ex?.GetType()?.Name
	})
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	Public Overrides Function ItemCued(request As ItemCuedRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		___BRDebug.EnterMethod2(, String.Format("{0}:{1}", request.PlayerReference, request.InfoJson))
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
				' The payload is the whole serialized ItemCuedEventArgs, rebuilt here and passed
				' on unchanged.
				Dim newItemCueEventArgs As ItemCuedEventArgs = JsonConvert.DeserializeObject(Of ItemCuedEventArgs)(request.InfoJson)
				player.ItemCued(newItemCueEventArgs)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If
		Catch ex As Exception
			Return Task.FromResult(New GBooleanResult With {.Result = False, .ExceptionMessage = ex.ToString(), .ExceptionTypeName = ex?.GetType()?.Name})
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	''' <summary>
	''' Unlike Action, this returns the player's own verdict in Handled, so the remote side learns
	''' whether the preview was taken.
	''' </summary>
	Public Overrides Function PreviewAction(request As ActionRequest, context As ServerCallContext) As Task(Of HandledResult)
		___BRDebug.EnterMethod2(, String.Format("{0}:{1}", request.PlayerReference, request.PlayerEventArgsJson))
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
				Dim cmd As PlayerEventArgs = JsonConvert.DeserializeObject(Of PlayerEventArgs)(request.PlayerEventArgsJson)
				Dim result As Boolean = player.PreviewAction(cmd)
				___BRDebug.Append(String.Format("wasHandled: {0}", result.ToString))
				Return Task.FromResult(New HandledResult With {.Handled = result})
			Else
				' Handled stays False both here and in the Catch below, so a missing player or an
				' error reads as "not handled".
				Return Task.FromResult(New HandledResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If

		Catch ex As Exception
			Return Task.FromResult(New HandledResult With {
	.ExceptionMessage = ex.ToString(),
	.ExceptionTypeName = ex?.GetType()?.Name
})
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	Public Overrides Function Action(request As ActionRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		___BRDebug.EnterMethod2(, String.Format("{0}:{1}", request.PlayerReference, request.PlayerEventArgsJson))
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
				Dim cmd As PlayerEventArgs = JsonConvert.DeserializeObject(Of PlayerEventArgs)(request.PlayerEventArgsJson)
				' For this one action code the same JSON is parsed a second time as
				' PlayerListItemChangedEventArgs, so fields beyond the base PlayerEventArgs reach
				' the player.
				If (CInt(cmd.Action) = 8449) Then
					Try
						Dim listChangedEvent As PlayerListItemChangedEventArgs = JsonConvert.DeserializeObject(Of PlayerListItemChangedEventArgs)(request.PlayerEventArgsJson)
						' If that second parse throws or yields Nothing, the exception is
						' swallowed and the base cmd from the first parse is still sent, so the
						' action is never dropped at this step.
						If (Not listChangedEvent Is Nothing) Then
							cmd = listChangedEvent
						End If
					Catch ex2 As Exception

					End Try
				End If

				' Result is True once the player's Action returns; it does not carry any outcome
				' from the player.
				player.Action(cmd)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If

		Catch ex As Exception
			Return Task.FromResult(New GBooleanResult With {
	.ExceptionMessage = ex.ToString(),
	.ExceptionTypeName = ex?.GetType()?.Name
})
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	''' <summary>
	''' Volume handlers forward NewVolume unchanged and emit no trace, unlike the event handlers
	''' above.
	''' </summary>
	Public Overrides Function CurrentVolumeChanged(request As VolumeRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then

				player.CurrentVolumeChanged(request.NewVolume)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If
		Catch ex As Exception
			Return Task.FromResult(New GBooleanResult With {
					.ExceptionMessage = ex.ToString(),
					.ExceptionTypeName = ex?.GetType()?.Name
	})
		End Try
	End Function
	Public Overrides Function DefaultVolumeChanged(request As VolumeRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then

				player.DefaultVolumeChanged(request.NewVolume)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If
		Catch ex As Exception
			Return Task.FromResult(New GBooleanResult With {
					.ExceptionMessage = ex.ToString(),
					.ExceptionTypeName = ex?.GetType()?.Name
	})
		End Try
	End Function

	Public Overrides Function PositionLevelsChanged(request As PositionLevelsChangedRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
				' Position and levels JSON becomes PositionLevelChangedEventArgs; this handler has
				' no entry or exit trace.
				Dim levels As PositionLevelChangedEventArgs = JsonConvert.DeserializeObject(Of PositionLevelChangedEventArgs)(request.PositionLevelsJson)
				player.PositionLevelsChanged(levels)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If
		Catch ex As Exception
			Return Task.FromResult(New GBooleanResult With {
					.ExceptionMessage = ex.ToString(),
					.ExceptionTypeName = ex?.GetType()?.Name
	})
		End Try
	End Function

	Public Overrides Function PositionNotification(request As PositionNotificationRequest, context As ServerCallContext) As Task(Of GBooleanResult)
		___BRDebug.EnterMethod2(, String.Format("{0}:{1}", request.PlayerReference, request.PositionNotificationJson))
		Try
			Dim player As MyriadMediaEngineCore6.Connections.MediaPlayerRemote = Nothing
			If _Engine?.RemoteMediaEngineClient?.RemoteMediaPlayers.Players.TryGetValue(request.PlayerReference, player) Then
				' The payload type is the nested AudioPlayer.PositionNotifyEventArgs, so the JSON
				' must match that type's shape.
				Dim positionInfo As AudioPlayer.PositionNotifyEventArgs = JsonConvert.DeserializeObject(Of AudioPlayer.PositionNotifyEventArgs)(request.PositionNotificationJson)
				player.PositionNotification(positionInfo)
				Return Task.FromResult(New GBooleanResult With {.Result = True})
			Else
				Return Task.FromResult(New GBooleanResult With {.ExceptionMessage = MyriadMediaEngineCore6.My.Resources.MediaEngineResources.PlayerNotFoundText})
			End If
		Catch ex As Exception
			Return Task.FromResult(New GBooleanResult With {
				.ExceptionMessage = ex.ToString(),
				.ExceptionTypeName = ex?.GetType()?.Name
})
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	Public Overrides Function GetCallbackApplicationVersion(request As NoArgs, context As ServerCallContext) As Task(Of GetVersionResponse)
		___BRDebug.EnterMethod2()
		Try
			' Product and file versions come from the file of the WPF resource assembly, while
			' AssemblyVersion comes from My.Application.Info, so the three values can differ.
			Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Application.ResourceAssembly.Location)
			Dim response As New GetVersionResponse With {
				.AssemblyVersion = My.Application.Info.Version.ToString(),
				.InformationVersion = versionInfo.ProductVersion,
				.FileVersion = versionInfo.FileVersion
 }
			' There is no Finally here, so ExitMethod2 is called on each path by hand, once with
			' "failed" in the Catch.
			___BRDebug.ExitMethod2()
			Return Task.FromResult(response)
		Catch ex As Exception
			___BRDebug.ReportError("failed to return version", ex, True)
			___BRDebug.ExitMethod2(, "failed")
			' This is the only handler that fails the call itself, raising an RpcException with
			' status Internal and the exception text, because GetVersionResponse has no error
			' fields.
			Throw New Grpc.Core.RpcException(New Grpc.Core.Status(StatusCode.Internal, ex.ToString))
		End Try
	End Function
	''' <summary>
	''' Stores the running flag on the client without a Nothing check or Try, so a missing engine or
	''' client raises out of the handler to the gRPC runtime.
	''' </summary>
	Public Overrides Function FallbackListStateChanged(request As FallbackListStateChangedRequest, context As ServerCallContext) As Task(Of GVoidResult)
		___BRDebug.EnterMethod2(, String.Format("{0}", request.IsRunning))
		_Engine.RemoteMediaEngineClient.FallbackMediaListIsRunning = request.IsRunning
		___BRDebug.ExitMethod2()
		Return Task.FromResult(New GVoidResult())
	End Function

	Public Overrides Function ServerTerminating(request As NoArgs, context As ServerCallContext) As Task(Of GVoidResult)
		' Only raises the client's terminating event; whatever handles shutdown runs in that
		' event's subscribers before this reply is sent.
		_Engine.RemoteMediaEngineClient.TriggerServerTerminatingEvent()
		Return Task.FromResult(New GVoidResult())
	End Function

	Public Overrides Function SettingsChanged(request As SettingsChangedRequest, context As ServerCallContext) As Task(Of GVoidResult)
		Try
			' The whole settings object is rebuilt from JSON and handed to the client's event; a
			' parse failure is returned in the reply and no event is raised.
			Dim newSettings As MediaEngineSettings = JsonConvert.DeserializeObject(Of MediaEngineSettings)(request.SettingsJson)
			_Engine.RemoteMediaEngineClient.TriggerSettingsChangedEvent(newSettings)
			Return Task.FromResult(New GVoidResult())
		Catch ex As Exception
			Return Task.FromResult(New GVoidResult With {
			.ExceptionMessage = ex.ToString(),
			.ExceptionTypeName = ex?.GetType()?.Name
	})
		End Try
	End Function

	''' <summary>
	''' NumberPlayLogs is used only in the trace; the logs themselves are fetched by the client.
	''' </summary>
	Public Overrides Async Function NewPlayLogsAvailable(request As NewPlayLogsRequest, context As ServerCallContext) As Task(Of GVoidResult)
		___BRDebug.EnterMethod2(, String.Format("{0}", request.NumberPlayLogs))
		' Task.Yield forces the rest of the method to run as a continuation, so the gRPC call
		' first gets an incomplete task back.
		Await Task.Yield
		' RetrievePlayLogsAsync is started but not awaited, so the reply goes out without waiting
		' for the logs. If _Engine is Nothing, the whole chain is skipped.
		_Engine?.RemoteMediaEngineClient.RetrievePlayLogsAsync()
		___BRDebug.ExitMethod2()
		Return New GVoidResult()
	End Function


End Class
