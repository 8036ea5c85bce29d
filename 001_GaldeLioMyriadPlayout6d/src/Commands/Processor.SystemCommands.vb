' Carries out the "system" family of script commands: each call turns a verb into a
' SystemCommandTypeEnum member and runs one branch of a single Select Case. Each branch checks its
' own parameters, records how it ended through the DebugLogger, and returns a PerformResult that
' holds a result code, a message and, for queries, a value. The dialog, login and machine-name
' branches refuse to run when AzureStorage reports a connection. Dialogs are shown through
' DispatchService so they run on the UI thread, not on the thread that runs the command. Any verb
' that matches no Case falls through to a BadVerb result at the end.
Imports System.Drawing
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.Multimedia6.ResultSets
Imports PropertyTools
Imports Size = System.Drawing.Size

Namespace Commands

  Partial Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Takes the verb and a positional string array whose meaning depends on the verb. Every path
    ''' returns a PerformResult; exceptions are caught only inside the branches that wrap their work
    ''' in Try. The return value is the third constructor argument, which may be a String, Boolean
    ''' or Integer depending on the branch.
    ''' </summary>
    Public Overrides Function HandleSystemCommand(objectVerb As String, parametersArray() As String) As PerformResult
      ' Every return is preceded by an ExitMethod call, so the log always records why the method
      ' finished.
      Dim methodDebug As New DebugLogger With {.DebugMode = DebugMode.Commands}

      ' A null, empty or whitespace verb is rejected before parsing so that it gets NoVerb rather
      ' than BadVerb.
      If String.IsNullOrWhiteSpace(objectVerb) Then
        methodDebug.ExitMethod("failed, no Verb")
        Return New PerformResult(PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
      End If
      ' Enum.TryParse ignores case, so "popupmessage" matches PopUpMessage, and it also accepts
      ' numeric strings. Its Boolean result is not checked: a failed parse leaves the enum's
      ' default value, which is then dispatched like any other value.
      Dim systemCommandType As SystemCommandTypeEnum = Nothing
      [Enum].TryParse(objectVerb, True, systemCommandType)
      ' Captured once and used by the running and logged-in checks below. The later name branches
      ' read My.Application directly with null-conditional access instead.
      Dim theApp = My.Application
      Select Case systemCommandType
        Case SystemCommandTypeEnum.PopUpMessage
          ' This same guard opens the dialog, login and PC-name branches and returns WrongContext
          ' before any parameter is looked at.
          If AzureStorage.IsConnected Then
            methodDebug.ExitMethod("failed, command not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.WrongContext, My.Resources.CommandResources.ThisCommandNotSupportedInMyriadCloudText)
          End If

          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            methodDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.NoParametersRequireMessagetextText)
          End If

          Dim messageText = parametersArray(0)
          ' InvokeAsync does not wait for the dialog, so Success is returned while the message may
          ' still be open. Only the first parameter is shown and any extra parameters are ignored.
          DispatchService.InvokeAsync(
            Sub()
              ModernDialog.ShowMessage(messageText, My.Application.Name, MessageBoxButton.OK)
            End Sub)
          methodDebug.ExitMethod($"showing {messageText}")
          Return New PerformResult(PerformResult.ResultEnum.Success)

        Case SystemCommandTypeEnum.PopUpQuestion
          If AzureStorage.IsConnected Then
            methodDebug.ExitMethod("failed, command not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.WrongContext, My.Resources.CommandResources.ThisCommandNotSupportedInMyriadCloudText)
          End If

          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            methodDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.NoParametersRequireMessagetextText)
          End If

          Dim messageText = parametersArray(0)
          ' The closure below writes the user's choice into this local variable.
          Dim result As MessageBoxResult = Nothing
          Try
            ' Invoke is synchronous, so the command blocks until the user closes the dialog, and
            ' only then is the result read. Any exception raised while showing the dialog comes
            ' back here and is caught below.
            DispatchService.Invoke(
            Sub()
              result = ModernDialog.ShowMessage(messageText, My.Application.Name, MessageBoxButton.YesNo)
            End Sub)
            ' The button name, for example "Yes" or "No", is passed back as the value. The result
            ' code is then set so a script can branch on it directly.
            Dim questionResult = New PerformResult(PerformResult.ResultEnum.Success, "", result.ToString)
            Select Case result
              ' OK cannot come from a YesNo dialog, but it is mapped to Success along with Yes.
              ' No, or a dialog closed any other way, gives Failed.
              Case MessageBoxResult.OK, MessageBoxResult.Yes
                questionResult.Result = PerformResult.ResultEnum.Success
              Case Else
                questionResult.Result = PerformResult.ResultEnum.Failed
            End Select
            methodDebug.ExitMethod($"message box result {questionResult.ToString}")
            Return questionResult
          Catch e As Exception
            methodDebug.ExitMethod($"Exception {e.Message}")
            Return New PerformResult(PerformResult.ResultEnum.Exception, e.Message)
          End Try


        Case SystemCommandTypeEnum.IsMyriadRunning
          If AzureStorage.IsConnected Then
            methodDebug.ExitMethod("failed, command not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.WrongContext, My.Resources.CommandResources.ThisCommandNotSupportedInMyriadCloudText)
          End If

          ' Reports True whenever My.Application is non-null at the time of the call.
          Dim result As Boolean = theApp IsNot Nothing
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.IsMyriadLoggedIn
          If AzureStorage.IsConnected Then
            methodDebug.ExitMethod("failed, command not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.WrongContext, My.Resources.CommandResources.ThisCommandNotSupportedInMyriadCloudText)
          End If

          ' Logged in means CurrentUser is set; the user's identity is not checked here.
          Dim result As Boolean = theApp.CurrentUser IsNot Nothing
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.IsMyriadLoggedInAs
          If AzureStorage.IsConnected Then
            methodDebug.ExitMethod("failed, command not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.WrongContext, My.Resources.CommandResources.ThisCommandNotSupportedInMyriadCloudText)
          End If

          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            methodDebug.ExitMethod("failed, missing LoginName")
            Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.SystemParametersRequiredLoginNameText)
          End If
          Dim loginName = parametersArray(0)
          ' A blank login name is reported with MyriadDbRecordNotFound, a different code from the
          ' missing-parameter case above.
          If String.IsNullOrWhiteSpace(loginName) Then
            methodDebug.ExitMethod("failed, invalid loginName")
            Return New PerformResult(PerformResult.ResultEnum.MyriadDbRecordNotFound, My.Resources.CommandResources.SystemInvalidLoginNameText)
          End If
          Dim result As Boolean = False
          If theApp.CurrentUser IsNot Nothing Then
            ' The comparison ignores case, so "ADMIN" matches a stored "admin". When no one is
            ' logged in the result stays False and the code is still Success.
            If loginName.Equals(CType(theApp.CurrentUser, Contact).LoginName, StringComparison.InvariantCultureIgnoreCase) Then
              result = True
            End If
          End If
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetLoginName
          ' The null-conditional chain turns a missing application or user into Nothing, which is
          ' then normalised to "". The caller therefore always receives a string.
          Dim result As String = My.Application?.CurrentUser?.LoginName
          If String.IsNullOrEmpty(result) Then result = ""
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetContactName
          Dim result As String = My.Application?.CurrentUser?.Name
          If String.IsNullOrEmpty(result) Then result = ""
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetFirstName
          Dim result As String = My.Application?.CurrentUser?.Name
          If String.IsNullOrEmpty(result) Then result = ""
          ' For a non-empty string this comparison is always true, so the split runs only when
          ' there is a name.
          If result > "" Then
            ' Splits on single spaces: "Jane Ann Smith" gives "Jane". A leading space gives an
            ' empty first token, so " Jane" returns "".
            result = result.Split(" ").FirstOrDefault
            If result Is Nothing Then result = ""
          End If
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetLastName
          Dim result As String = My.Application?.CurrentUser?.Name
          If String.IsNullOrEmpty(result) Then result = ""
          If result > "" Then
            ' Takes the last token: "Jane Ann Smith" gives "Smith". A single-word name such as
            ' "Cher" is returned by both the first-name and last-name branches.
            result = result.Split(" ").LastOrDefault
            If result Is Nothing Then result = ""
          End If
          methodDebug.ExitMethod($"result: {result.ToString}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.SendNotification
          ' Needs three parameters in this order: custom message number, title and long text.
          If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
            methodDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.MissingParametersRequiresCustommessagenumberTitleLongtextText)
          End If
          ' Val reads only the leading numeric part: "5" gives 5, "12abc" gives 12, and "abc"
          ' gives 0.
          Dim messageNumber = Val(parametersArray(0))
          Dim notificationParams As New NotificationParams
          notificationParams.Title = parametersArray(1)
          notificationParams.LongText = parametersArray(2)

          If My.Application?.MyriadDatabase?.NotificationManager IsNot Nothing Then
            ' Custom notification types are offset from 99100, so message number 5 becomes 99105.
            ' CInt rounds the Double from Val using banker's rounding, so 2.5 becomes 2. The Async
            ' call is not awaited, and Success is returned even when no NotificationManager
            ' exists.
            My.Application.MyriadDatabase.NotificationManager.TriggerNotificationAsync(CType(CInt(99100 + messageNumber), NotificationTypeEnum), Nothing, notificationParams)
          End If

          methodDebug.ExitMethod($"sent ""{notificationParams.Title}")
          Return New PerformResult(PerformResult.ResultEnum.Success)

        Case SystemCommandTypeEnum.FileExists
          Try
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
              methodDebug.ExitMethod("failed, no parameters")
              Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.MissingParametersRequiresFilenameText)
            End If
            ' File.Exists returns False rather than throwing for a null, empty or invalid path, or
            ' when the caller lacks permission. So a False here does not prove the file is absent.
            Dim result = IO.File.Exists(parametersArray(0))
            methodDebug.ExitMethod($"returning {result}")
            Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
          Catch e As Exception
            methodDebug.ExitMethod($"Exception {e.Message}")
            Return New PerformResult(PerformResult.ResultEnum.Exception, e.Message)
          End Try


        Case SystemCommandTypeEnum.GetPCName
          If AzureStorage.IsConnected Then
            methodDebug.ExitMethod("failed, command not supported in Myriad Cloud")
            Return New PerformResult(PerformResult.ResultEnum.WrongContext, My.Resources.CommandResources.ThisCommandNotSupportedInMyriadCloudText)
          End If

          ' The NetBIOS name of the machine running this process.
          Dim result = Environment.MachineName
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetLocationIdentifier
          ' CStr converts whatever type LocationId has into the string value returned to the
          ' script.
          Dim result = CStr(My.Application.SharedSettings.LocationId)
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetLocationDate, SystemCommandTypeEnum.GetUTCDate
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            methodDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.NoParametersRequireDateformatText)
          End If
          Dim DateFormat = parametersArray(0)
          ' The same branch serves both verbs; only the clock differs, local time for the Location
          ' verb and UTC for the UTC verb.
          Dim dte = If(systemCommandType = SystemCommandTypeEnum.GetLocationDate, Date.Now, Date.UtcNow)
          methodDebug.Append($"Getting Date in format '{DateFormat}'")
          Try
            ' The first parameter is a .NET date format string, so "HH:mm" returns something like
            ' "14:05". An invalid pattern throws FormatException, which the Catch reports as
            ' Exception.
            Dim result = dte.ToString(DateFormat)
            methodDebug.ExitMethod($"returning {result}")
            Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
          Catch e As Exception
            methodDebug.ExitMethod($"Exception {e.Message}")
            Return New PerformResult(PerformResult.ResultEnum.Exception, e.Message)
          End Try


        Case SystemCommandTypeEnum.GetLocationDateWithOffset, SystemCommandTypeEnum.GetUTCDateWithOffset
          If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
            methodDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.InvalidParameterValues, My.Resources.CommandResources.NoParametersRequireIntervalNumberDateformatText)
          End If
          ' The parameter order is interval, number, then format. The format is read before the
          ' other two are validated.
          Dim DateFormat = parametersArray(2)
          Dim dte = If(systemCommandType = SystemCommandTypeEnum.GetLocationDateWithOffset, Date.Now, Date.UtcNow)
          Try
            Dim Interval As DateInterval
            ' The interval must name a Visual Basic DateInterval member such as Day, Hour or
            ' Minute, in any case. Numeric strings are also accepted by TryParse.
            Dim intervalOK = [Enum].TryParse(Of DateInterval)(parametersArray(0), True, Interval)
            If Not intervalOK Then
              methodDebug.ExitMethod("failed, interval is not a valid value ")
              ' An unparseable interval is reported with MyriadDbRecordNotFound. The message lists
              ' the accepted names from GetValidDateIntervalString.
              Return New PerformResult(PerformResult.ResultEnum.MyriadDbRecordNotFound, String.Format(My.Resources.CommandResources.IntervalWasNotValidValueColonText, GetValidDateIntervalString()))
            End If
            Dim Number As Double
            ' Double.TryParse uses the current culture, so the decimal separator depends on the
            ' machine's regional settings.
            Dim numberOK = Double.TryParse(parametersArray(1), Number)
            If Not numberOK Then
              methodDebug.ExitMethod("failed, number is not a valid value ")
              Return New PerformResult(PerformResult.ResultEnum.MyriadDbRecordNotFound, My.Resources.CommandResources.NumberWasNotValidValueText)
            End If
            methodDebug.Append($"Getting Date with Offset {Interval},{Number} in format '{DateFormat}'")
            ' Negative numbers move backwards in time: Hour with -2 gives the time two hours
            ' earlier. That time is then formatted like the plain date verbs above.
            Dim res = DateAdd(Interval, Number, dte)
            Dim result = res.ToString(DateFormat)
            methodDebug.ExitMethod($"returning {result}")
            Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
          Catch e As Exception
            methodDebug.ExitMethod($"Exception {e.Message}")
            Return New PerformResult(PerformResult.ResultEnum.Exception, e.Message)
          End Try


        ' Each component verb below reads the clock afresh in its own call. A script that combines
        ' several of them may see a rollover between calls, for example an hour taken just before
        ' midnight and a day taken just after.
        Case SystemCommandTypeEnum.GetLocationHour
          Dim result = Date.Now.Hour
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetUTCHour
          Dim result = Date.UtcNow.Hour
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetLocationMinute
          Dim result = Date.Now.Minute
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetUTCMinute
          Dim result = Date.UtcNow.Minute
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetLocationSecond
          Dim result = Date.Now.Second
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetUTCSecond
          Dim result = Date.UtcNow.Second
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetLocationYear
          Dim result = Date.Now.Year
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetUTCYear
          Dim result = Date.UtcNow.Year

          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetLocationMonth
          Dim result = Date.Now.Month
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetUTCMonth
          Dim result = Date.UtcNow.Month
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetLocationDayOfMonth
          Dim result = Date.Now.Day
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetUTCDayOfMonth
          Dim result = Date.UtcNow.Day
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetLocationDayOfWeekName
          ' DayOfWeek.ToString gives the English member name, such as "Monday", whatever the
          ' machine's culture.
          Dim result = Date.Now.DayOfWeek.ToString
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetUTCDayOfWeekName
          Dim result = Date.UtcNow.DayOfWeek.ToString
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

        Case SystemCommandTypeEnum.GetLocationDayOfWeekNumber
          ' DayOfWeek numbers Sunday as 0 through Saturday as 6.
          Dim result = Convert.ToInt32(Date.Now.DayOfWeek)
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)
        Case SystemCommandTypeEnum.GetUTCDayOfWeekNumber
          Dim result = Convert.ToInt32(Date.UtcNow.DayOfWeek)
          methodDebug.ExitMethod($"returning {result}")
          Return New PerformResult(PerformResult.ResultEnum.Success, "", result)

      End Select
      ' Reached by any enum value that no Case handles, including the default left by a failed
      ' parse. The original verb text is echoed in the message.
      methodDebug.ExitMethod("failed, unknown command")
      Return New PerformResult(PerformResult.ResultEnum.BadVerb, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

    End Function


  End Class
End Namespace
