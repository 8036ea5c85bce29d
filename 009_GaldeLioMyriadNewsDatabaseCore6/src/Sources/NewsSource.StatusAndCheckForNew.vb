' Defines the source's status values and checks for new stories, logging any failure and resetting
' the progress display afterwards.
Imports System.ComponentModel
Imports FluentFTP

Namespace Sources
	Partial Public Class NewsSource
		Implements INotifyPropertyChanged
		Implements IDisposable
		Implements IProgress(Of FluentFTP.FtpProgress)

		Public Enum StatusEnum
			Stopping
			Stopped
			Active
			SourceIsInvalid
			SourceIsUnavailable
			Inactive
		End Enum

		''' <summary>
		''' Check for new stories
		''' </summary>
		Private Async Function CheckForNew() As Task

			Try
				Await CheckForNewStoriesAsync()
			Catch ex As Exception
				' The exception is logged, not rethrown, so callers awaiting CheckForNew never see
				' it.
				Call AddToLog(String.Format(My.Resources.NewsResources.CheckingForNewStoriesErrorText, ex.Message))
			Finally
				' Runs on both success and failure, so progress and caption are always cleared.
				[Progress].CurrentActionProgress = 0
				[Progress].MultiLineCaption = Nothing

			End Try

		End Function

	End Class

End Namespace
