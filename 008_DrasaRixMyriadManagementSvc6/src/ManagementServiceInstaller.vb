Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Security.Permissions
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' RunInstaller(True) lets installation tools such as InstallUtil find and run this installer.
''' </summary>
<System.ComponentModel.RunInstallerAttribute(True)>
Public Class ManagementServiceInstaller
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' WithEvents is needed so that _InstallProcess_Committed can handle the Committed event.
    ''' </summary>
    Dim WithEvents _InstallProcess As ServiceProcessInstaller
    Dim _ServiceInstaller As ServiceInstaller

    ''' <summary>
    ''' The service runs as LocalSystem and starts automatically. It depends on Audiosrv, so the
    ''' service control manager starts Windows Audio first and will not start this service without
    ''' it.
    ''' </summary>
    Public Sub New()
        _InstallProcess = New ServiceProcessInstaller With {.Account = ServiceAccount.LocalSystem}

        ' Instantiate installers for process and services


        ' Install info
        _ServiceInstaller = New ServiceInstaller With {
            .ServiceName = "MyriadManagementService6",
            .DisplayName = "GaldeLio Myriad Management Service v6",
            .StartType = ServiceStartMode.Automatic,
            .DelayedAutoStart = False,
            .Description = My.Resources.DatabaseResources.ProvidesServicesToMyriadFamilyGaldeLioProductsText,
            .ServicesDependedOn = {"Audiosrv"}
        }


        ' Add installers to collection. Order is not important.
        Installers.Add(_InstallProcess)
        Installers.Add(_ServiceInstaller)
    End Sub


    Private Sub _InstallProcess_Committed(ByVal sender As Object, ByVal e As InstallEventArgs) Handles _InstallProcess.Committed
        ' This name must match the ServiceName set in the constructor, because sc addresses the
        ' service by name.
        SetRecoveryOptions("MyriadManagementService6")
    End Sub

    Private Shared Sub SetRecoveryOptions(ByVal serviceName As String)
        'From http://www.commandlinewizard.com/How-to-set-windows-service-to-restart-on-failure

        Dim exitCode As Integer
        Using process As New Process
            With process.StartInfo
                .FileName = "sc"
                .WindowStyle = ProcessWindowStyle.Hidden
                ' sc needs a space after each "=". With reset= 300 the failure count resets after
                ' 300 seconds without a failure, and each of the first three failures restarts the
                ' service after 60000 ms, which is one minute.
                .Arguments = $"failure ""{serviceName}"" reset= 300 actions= restart/60000/restart/60000/restart/60000"
                'run the command
            End With
            process.Start()
            ' Blocks until sc finishes so that its exit code can be read.
            process.WaitForExit()
            exitCode = process.ExitCode
        End Using
        ' Any nonzero exit code from sc raises an InvalidOperationException with no message.
        If exitCode <> 0 Then
            Throw New System.InvalidOperationException()
        End If
    End Sub

End Class
