' Runs AI voice link generation from the command line, either for one log item or for a range of
' hours, and reports the outcome in coloured console text as a BooleanResult. Both functions
' follow the same order: confirm the station has a shared playout log, build the task parameters,
' prepare the task, expose its Progress through the shared _Progress field, start it, then await
' its workload and cast its result. Only the single-item path then sends topic messages so that
' connected clients refresh the affected log items. Each failure prints in red and returns a
' failing result, and exceptions are passed to ReportError instead of propagating.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI.CommonUiMethods
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadPlayoutCore6.My.Resources

Namespace MyriadUtilityCL6

Module AiActions

	''' <summary>
	''' Generates a voice link for the log item named by the /logReference command-line argument on
	''' the given station.
	''' </summary>
	Friend Async Function GenerateAiVoiceLinkAsync(stationId As Integer) As Task(Of BooleanResult)

		Const Method_Name = NameOf(GenerateAiVoiceLinkAsync)

		BRDebug.EnterMethod("", Method_Name)

		Dim task = New GenerateAiVoiceLinksMyriadTask(Nothing, _MyriadDatabase, _DirectoryDatabase)

		Try

			' The station check comes before argument parsing, so an unknown station is reported
			' even when /logReference is also missing.
			If _MyriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent) Is Nothing Then
				Console.ForegroundColor = ConsoleColor.Red
				Console.WriteLine(String.Format(PlayoutStringResources.CouldNotFindStationValueText, stationId))
				Console.ResetColor()
				Return New BooleanResult With {.FailMessage = PlayoutStringResources.CouldNotFindStationText}
			End If

			' Val returns 0 for a missing or non-numeric argument, so that case is rejected by the
			' check below. Val reads leading digits only, so "12abc" gives 12, and CLng rounds, so
			' "3.7" gives 4.
			' A log reference is an item sequence (yyyyMMddHH * 10000 + index), beyond Integer.
			Dim logReference = CLng(Val(GetArgStringSection(Environment.GetCommandLineArgs(), "/logReference")))
			If logReference <= 0 Then
				Console.ForegroundColor = ConsoleColor.Red
				Console.WriteLine(PlayoutStringResources.NoCmdLineLogReferenceSuppliedText)
				Console.ResetColor()
				Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoLogReferenceSuppliedText}
			End If
			' LogItem mode reads only LogReference; StartDateUtc and EndDateUtc stay at their
			' defaults.
			Dim taskParams As New GenerateAiVoiceLinksMyriadTask.GenerateAiVoiceLinksTaskParams With {.StationId = stationId, .GenerateMode = GenerateAiVoiceLinksMyriadTask.GenerateAiVoiceLinksTaskParams.GenerateModeEnum.LogItem, .LogReference = logReference}

			' The task must be prepared before StartTask; a failed preparation result is returned
			' unchanged to the caller.
			Dim result = Await task.PrepareTaskAsync(taskParams, Nothing)

			If Not result.IsSuccess() Then
				Console.ForegroundColor = ConsoleColor.Red
				Console.WriteLine(result?.FailOrExceptionMessage())
				Console.ResetColor()
				BRDebug.Append($"Failed to prepare: {result?.FailOrExceptionMessage()}")
				Return result
			End If

			' _Progress is pointed at this task before it starts, so whatever reads the shared
			' field follows this run from its first update.
			_Progress = task.Progress
			' The task counts as started only if StartTask succeeds and a workload exists;
			' otherwise control falls through to the failed-to-start report below.
			If task.StartTask().IsSuccess() AndAlso Not task.GetTaskWorkload Is Nothing Then
				Await task.GetTaskWorkload
				Console.WriteLine()
				' The cast expects an AiVoiceLinkResult in this mode; any other type raises
				' InvalidCastException, which the Catch turns into a failing result.
				Dim AiVoiceLinkResult = CType(task.TaskResult, MyriadLog.AiVoiceLinkResult)

				If AiVoiceLinkResult.IsSuccess Then

					'Send a message to tell the connected clients that the AI voice link was generated...

					' The provider is made only on the /AzureStation path; from a local profile there
					' are no connected clients to tell.
					If AzureMessagingProvider IsNot Nothing Then
					Select Case taskParams.GenerateMode

						Case GenerateAiVoiceLinksMyriadTask.GenerateAiVoiceLinksTaskParams.GenerateModeEnum.LogItem
							' Messages go to the station's log topic, keyed by the station id as
							' an invariant string, so station 12 always gives "12" whatever the
							' culture.
							Dim TopicOut As New TopicStructure(TopicStructure.TopicEnum.log, ToInvariantString(taskParams.StationId))
							If Not AiVoiceLinkResult.LogItem Is Nothing Then
								' One AiVoiceLinkChanged message is sent for the generated item
								' itself, then one for each item in ChangedItems, each awaited in
								' turn.
								Dim cMsg As New LogItemChangedMessage With {.e = New ILog.LogItemChangedEventArgs(AiVoiceLinkResult.LogItem.ItemSequence, ILog.ItemChangeTypeEnum.AiVoiceLinkChanged, Nothing)}
								Await AzureMessagingProvider.SendTopicMessageAsync(TopicOut, cMsg)
							End If
							If Not AiVoiceLinkResult.ChangedItems Is Nothing AndAlso AiVoiceLinkResult.ChangedItems.Any() Then
								'Some log items could have been changed (ducking etc)
								For Each LogItem In AiVoiceLinkResult.ChangedItems
									Dim cMsg As New LogItemChangedMessage With {.e = New ILog.LogItemChangedEventArgs(LogItem.ItemSequence, ILog.ItemChangeTypeEnum.AiVoiceLinkChanged, Nothing)}
									Await AzureMessagingProvider.SendTopicMessageAsync(TopicOut, cMsg)
								Next
							End If

						Case GenerateAiVoiceLinksMyriadTask.GenerateAiVoiceLinksTaskParams.GenerateModeEnum.LogHours
							Dim TopicOut As New TopicStructure(TopicStructure.TopicEnum.log, ToInvariantString(taskParams.StationId))
							' The hours message carries the UTC range from the parameters rather
							' than individual item sequences.
							Dim cMsg As New LogHoursChangedMessage With {.LogHoursChangedEventArgs = New ILog.LogHoursChangedEventArgs(taskParams.StartDateUtc, taskParams.EndDateUtc, ILog.HoursChangeTypeEnum.AiVoiceLinkChanged)}
							Await AzureMessagingProvider.SendTopicMessageAsync(TopicOut, cMsg)

					End Select
					End If
					Console.ForegroundColor = ConsoleColor.Green
					Console.WriteLine(PlayoutStringResources.AIVoiceLinkGenerationCompleteText)
					Console.ResetColor()

				Else

					Console.ForegroundColor = ConsoleColor.Red
					' If() turns a null result message into an empty line instead of passing
					' Nothing to WriteLine.
					Console.WriteLine(If(AiVoiceLinkResult?.FailOrExceptionMessage(), ""))
					Console.ResetColor()

				End If
				' The task's own result is returned on both success and failure, so the caller
				' sees its message and not a generic one.
				Return AiVoiceLinkResult
			End If
			Dim failedToStartMessage = PlayoutStringResources.AIGenerationTaskFailedToStartText
			Console.ForegroundColor = ConsoleColor.Red
			Console.WriteLine(failedToStartMessage)
			Console.ResetColor()
			Return New BooleanResult(False) With {.FailMessage = failedToStartMessage}

		Catch ex As Exception
			' ReportError builds the message that is both printed and stored in the returned
			' result alongside the exception.
			Dim failMessage = ReportError("generating an AI Voice Link", ex, True)
			Console.ForegroundColor = ConsoleColor.Red
			Console.WriteLine(failMessage)
			Console.ResetColor()
			Return New BooleanResult(failMessage, ex)
		Finally
			' The Finally pairs ExitMethod with EnterMethod on every return path, including the
			' early returns and the Catch.
			BRDebug.ExitMethod("", Method_Name)
		End Try

	End Function

	''' <summary>
	''' Generates voice links for every log hour between two local times on the given station.
	''' </summary>
	Friend Async Function GenerateAiVoiceLinksForHoursAsync(stationId As Integer, startDateLocal As Date, endDateLocal As Date) As Task(Of BooleanResult)

		Const Method_Name = NameOf(GenerateAiVoiceLinksForHoursAsync)

		BRDebug.EnterMethod("", Method_Name)

		' The "g" format uses the current culture's short date and time pattern.
		Console.WriteLine(String.Format(PlayoutStringResources.GeneratingAILinksFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g")))

		Dim task = New GenerateAiVoiceLinksMyriadTask(Nothing, _MyriadDatabase, _DirectoryDatabase)

		Try

			If _MyriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent) Is Nothing Then
				Console.ForegroundColor = ConsoleColor.Red
				Console.WriteLine(String.Format(PlayoutStringResources.CouldNotFindStationValueText, stationId))
				Console.ResetColor()
				Return New BooleanResult With {.FailMessage = PlayoutStringResources.CouldNotFindStationText}
			End If

			' Both ends are converted to UTC here; a Date with Unspecified kind is treated as
			' local, so 10:00 on a UTC+1 machine is stored as 09:00.
			Dim taskParams As New GenerateAiVoiceLinksMyriadTask.GenerateAiVoiceLinksTaskParams With {.StationId = stationId, .GenerateMode = GenerateAiVoiceLinksMyriadTask.GenerateAiVoiceLinksTaskParams.GenerateModeEnum.LogHours, .StartDateUtc = startDateLocal.ToUniversalTime, .EndDateUtc = endDateLocal.ToUniversalTime}

			Dim result = Await task.PrepareTaskAsync(taskParams, Nothing)

			If Not result.IsSuccess() Then
				Console.ForegroundColor = ConsoleColor.Red
				Console.WriteLine(result?.FailOrExceptionMessage())
				Console.ResetColor()
				BRDebug.Append($"Failed to prepare: {result?.FailOrExceptionMessage()}")
				Return result
			End If

			_Progress = task.Progress
			If task.StartTask().IsSuccess() AndAlso Not task.GetTaskWorkload Is Nothing Then
				Await task.GetTaskWorkload
				Console.WriteLine()
				' Hours mode yields a plain BooleanResult, and this path sends no client messages
				' after generation.
				Dim Res = CType(task.TaskResult, BooleanResult)

				If Res.IsSuccess Then

					Console.ForegroundColor = ConsoleColor.Green
					Console.WriteLine(PlayoutStringResources.AIVoiceLinkGenerationCompleteText)
					Console.ResetColor()

				Else

					Console.ForegroundColor = ConsoleColor.Red
					Console.WriteLine(If(Res?.FailOrExceptionMessage(), ""))
					Console.ResetColor()

				End If
				Return Res
			End If
			Dim failedToStartMessage = PlayoutStringResources.AIGenerationTaskFailedToStartText
			Console.ForegroundColor = ConsoleColor.Red
			Console.WriteLine(failedToStartMessage)
			Console.ResetColor()
			Return New BooleanResult(False) With {.FailMessage = failedToStartMessage}

		Catch ex As Exception
			Dim failMessage = ReportError("generating AI Voice Links for hours", ex, True)
			Console.ForegroundColor = ConsoleColor.Red
			Console.WriteLine(failMessage)
			Console.ResetColor()
			Return New BooleanResult(failMessage, ex)
		Finally
			BRDebug.ExitMethod("", Method_Name)
		End Try

	End Function

End Module

End Namespace
