' Holds the small state-carrying classes MediaController uses as callbacks and background-task
' bodies when it exports transport files and reports conversion or transfer progress. Each class
' captures a connection, transfer state or export parameters, so that an event handler or task can
' later report back through RemoteConnection. Progress handlers send a new percentage only when it
' differs from the stored one. Completion handlers mark the transfer completed, wait five seconds,
' then remove it. The conversion handler also drops the ConversionManager entry keyed by the
' request GUID.
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.FileHelper
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Connections
Imports GaldeLio.MyriadRemote6.Core.Models.Media
Imports GaldeLio.MyriadRemote6.Core.Models.Responses
Imports GaldeLio.MyriadRemote6.Serverd.Connections.Api
Imports GaldeLio.MyriadRemote6.Serverd.Connections.Common
Imports Swashbuckle.Swagger.Annotations
Imports System.Web.Http.Controllers
Imports System.Net.Http
Imports GaldeLio.Common6.IFile
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports System.Threading.Tasks

Namespace Connections.Api
Partial Public Class MediaController
    Inherits System.Web.Http.ApiController

#Region "Export Transport File"
    Friend NotInheritable Class ExportClosure
        Public MediaId As Integer
        Public Connection As RemoteConnection
        Public ExportParams As GaldeLio.MyriadDatabaseCore6.MyriadMedia.ExportTransportFileParams
        Public RequestTime As DateTime
        Public Controller As MediaController

        ''' <summary>
        ''' Compares the pair's key with the key ConversionManager builds for this MediaId with the
        ''' transport-file part and format. This lets the method serve as a predicate over
        ''' key/progress pairs.
        ''' </summary>
        Friend Function IsMatchingConversion(i As KeyValuePair(Of String, GaldeLio.MyriadCore6.ConversionProgress)) As Boolean
            Return i.Key = ConversionManager.GetConversionKey(MediaId, FilePartFlags.TransportFile, TransferFormatEnum.TransportFile)
        End Function
    End Class

    Friend NotInheritable Class ExportTaskClosure
        Public RequestGuid As Guid
        Public Export As ExportClosure

        ''' <summary>
        ''' Forwards every captured export field plus RequestGuid. Export must be assigned before
        ''' this runs, or dereferencing it throws.
        ''' </summary>
        Friend Async Function CreateTransportFileAsync() As Task
            Await Export.Controller.CreateTransportFileInternalAsync(Export.Connection, Export.MediaId, Export.ExportParams, RequestGuid, Export.RequestTime)
        End Function
    End Class
#End Region

#Region "Export Transport File For Upload"

#Region "Conversion Progress"
    Friend NotInheritable Class ConversionProgressClosure
        Public Progress As GaldeLio.MyriadCore6.ConversionProgress

        Friend Sub OnProgressChanged(sender As GaldeLio.Common6.ProgressClass, e As ProgressClass.ProgressChangedEventArgs)
            ' If NewValue is fractional, CInt rounds it to the nearest integer with halves going
            ' to even, so 42.5 becomes 42 and 43.5 becomes 44.
            Progress.Progress = CInt(e.NewValue)
        End Sub
    End Class
#End Region

#Region "Events"

    Partial Friend NotInheritable Class UploadProgressClosure
        Friend Async Sub OnProgressChanged(sender As Object, args As System.ComponentModel.ProgressChangedEventArgs)
            ' With a stored progress of 40, a report of 40 returns here and a report of 41 is
            ' sent. Because this is an Async Sub, the event raiser gets control back at the first
            ' Await and cannot observe failures.
            If args.ProgressPercentage = TransferState.Progress Then
                ' Don't process message if the progress has not been increased by more than 1%
                Return
            End If

            Await Upload.Connection.SetTransferProgressAsync(TransferState, args.ProgressPercentage)
        End Sub
    End Class

    Friend NotInheritable Class UploadStreamClosure
        Public Connection As RemoteConnection
        Public ProgressStream As GaldeLio.Common6.ReadWriteProgressStream
        ''' <summary>
        ''' Keeping the delegate reference makes it possible to unsubscribe the same handler
        ''' instance from ProgressStream.
        ''' </summary>
        Public DisposedHandler As GaldeLio.Common6.ReadWriteProgressStream.DisposedEventHandler
    End Class

    Friend NotInheritable Class TransferClosure
        Public TransferState As RemoteFileTransferState
        Public Connection As RemoteConnection

        Friend Sub OnTransferCompleted(sender As Object, e As EventArgs)
            ' Running on Task.Run returns to the event raiser at once instead of holding it
            ' through the five-second delay.
            Task.Run(Async Function()
                         ' Only a transfer still marked Transferring is switched to Completed, so
                         ' any other status is left as it is. The transfer is removed regardless.
                         If TransferState.Status = RemoteFileTransferState.StatusEnum.Transferring Then
                             Await Connection.SetTransferStatusAsync(TransferState, RemoteFileTransferState.StatusEnum.Completed)
                         End If

                         ' Keeps the finished entry visible for five seconds before it is removed.
                         Await Task.Delay(TimeSpan.FromSeconds(5))
                         Await Connection.RemoveFileTransferAsync(TransferState)
                     End Function)
        End Sub

        Friend Async Sub OnTransferProgressChanged(sender As Object, args As System.ComponentModel.ProgressChangedEventArgs)
            If args.ProgressPercentage = TransferState.Progress Then
                ' Don't process message if the progress has not been increased by more than 1%
                Return
            End If

            Await Connection.SetTransferProgressAsync(TransferState, args.ProgressPercentage)
        End Sub
    End Class

    Friend NotInheritable Class ConversionTransferClosure
        Public TransferState As RemoteFileTransferState
        Public Connection As RemoteConnection

        Friend Async Sub OnProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
            If TransferState.Progress = e.ProgressPercentage Then
                ' Don't process message if the progress has not been increased by more than 1%
                Return
            End If

            Await Connection.SetTransferProgressAsync(TransferState, e.ProgressPercentage)
        End Sub

        ''' <summary>
        ''' Unlike OnTransferCompleted, this sets progress to 100 and Completed unconditionally. It
        ''' removes the conversion entry only after the delay and the transfer removal, using the
        ''' RequestGuid text as its key.
        ''' </summary>
        Friend Async Sub OnConversionCompleted(sender As Object, e As EventArgs)
            Await Connection.SetTransferProgressAsync(TransferState, 100)
            Await Connection.SetTransferStatusAsync(TransferState, RemoteFileTransferState.StatusEnum.Completed)
            Await Task.Delay(TimeSpan.FromSeconds(5))
            Await Connection.RemoveFileTransferAsync(TransferState)
            ConversionManager.Remove(TransferState.RequestGuid.ToString())
        End Sub
    End Class

#End Region

#End Region

End Class
End Namespace
