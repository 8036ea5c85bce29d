Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Config.My.Resources
Imports System.Security.AccessControl
Imports System.Security.Cryptography

Module modMain

    Private _SilentMode As Boolean
    Private _UseHttp As Boolean

    ''' <summary>
    ''' Exit code is 0 on success, -1 when the certificate cannot be imported, netsh's exit code
    ''' when a required netsh step fails, otherwise the exception's HResult.
    ''' </summary>
    Function Main() As Int32
        ' Switches match the whole argument, ignoring case; /silent skips every key-press wait so
        ' the tool can run unattended.
        _SilentMode = Environment.GetCommandLineArgs.ToList.Contains("/silent", StringComparer.OrdinalIgnoreCase)
        _UseHttp = Environment.GetCommandLineArgs.ToList.Contains("/UseHttp", StringComparer.OrdinalIgnoreCase)

        Dim RESCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        Try
            ' With /UseHttp the certificate stores are left alone and only the http reservation
            ' and firewall steps run.
            If Not _UseHttp Then
                Console.WriteLine(RESStringResources.ImportingStandardRESCertificateEllipsisText)

                Dim StoresList As New List(Of System.Security.Cryptography.X509Certificates.X509Store) From {
                    New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser),
                    New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine),
                    New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.Root, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine),
                    New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.CertificateAuthority, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
                }

                ' Earlier copies are removed from all four stores by friendly name and by subject,
                ' so only the fresh import remains.
                RESX509Certificate.PurgePreviousByFriendlyName(StoresList, MyriadRemoteShared.RESX509Identity6)
                RESX509Certificate.PurgePreviousBySubject(StoresList, MyriadRemoteShared.RESX509Identity6)

                RESCert = ImportCertificateFromResources()

                If RESCert Is Nothing Then
                    Console.WriteLine(RESStringResources.CouldNotImportTheRESCertificateText)
                    If Not _SilentMode Then
                        Console.WriteLine(GeneralResources.PressAnyKeyEllipsisText)
                        Console.ReadKey()
                    End If

                    ' Returning here means no port or firewall step runs without a certificate.
                    Return -1
                End If

                Console.ForegroundColor = ConsoleColor.Green
                Console.WriteLine(GeneralResources.CertificateImportSucceededText)
                Console.ForegroundColor = ConsoleColor.Gray
            End If

            Dim intPortsResult As Int32 = ConfigurePorts()

            Console.WriteLine()
            Console.WriteLine()
            If Not _SilentMode Then
                Console.WriteLine(GeneralResources.PressAnyKeyEllipsisText)
                Console.ReadKey()
            End If

            Return intPortsResult

        Catch ex As AggregateException
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine(String.Format(RESStringResources.ValueErrorsOccurredAttemptingToCreateRESCertificateText, ex.InnerExceptions.Count))
            Console.WriteLine()
            Console.ForegroundColor = ConsoleColor.Red

            For Each innerEx As Exception In ex.InnerExceptions
                Console.WriteLine(innerEx.Message)
            Next

            Console.ForegroundColor = ConsoleColor.White

            If Not _SilentMode Then
                Console.WriteLine(GeneralResources.PressAnyKeyEllipsisText)
                Console.ReadKey()
            End If

            Dim intResult As Int32 = ex.HResult
            ' An HResult of zero would read as success to the caller, so it is forced to -1.
            If intResult = 0 Then intResult = -1

            Return intResult
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine(RESStringResources.ErrorOccurredAttemptingToCreateRESCertificateText)
            Console.WriteLine()
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine(ex.Message)
            Console.ForegroundColor = ConsoleColor.White

            If Not _SilentMode Then
                Console.WriteLine(GeneralResources.PressAnyKeyEllipsisText)
                Console.ReadKey()
            End If

            Dim intResult As Int32 = ex.HResult
            If intResult = 0 Then intResult = -1

            Return intResult
        Finally
            ' The key was imported with PersistKeySet, so disposing this object does not remove
            ' the key or the stored certificate.
            If Not RESCert Is Nothing Then RESCert.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Imports the bundled certificate into the local machine store with a persisted machine key
    ''' and gives local users read access to that key; any failure reaches Main.
    ''' </summary>
    Private Function ImportCertificateFromResources() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim Result As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        Try
            Using Store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
                ' OpenExistingOnly makes a missing store fail instead of being created; ReadWrite
                ' is needed for Add.
                Store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite Or System.Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

                Result = New System.Security.Cryptography.X509Certificates.X509Certificate2(My.Resources.X509Resources.Certificate, "12345", System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.MachineKeySet Or System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable Or System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.PersistKeySet)

                ' The cast requires the key to be held by a CryptoAPI RSA provider; any other kind
                ' of key makes it throw.
                Using RSA As System.Security.Cryptography.RSACryptoServiceProvider = DirectCast(Result.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
                    ' UseExistingKey reopens the container just imported instead of creating a new
                    ' one, and copying its current security keeps the existing entries when the
                    ' rule is added.
                    Dim CSP As New CspParameters(RSA.CspKeyContainerInfo.ProviderType, RSA.CspKeyContainerInfo.ProviderName, RSA.CspKeyContainerInfo.KeyContainerName) With {
                        .Flags = CspProviderFlags.UseMachineKeyStore Or CspProviderFlags.UseExistingKey,
                        .CryptoKeySecurity = RSA.CspKeyContainerInfo.CryptoKeySecurity,
                        .KeyNumber = RSA.CspKeyContainerInfo.KeyNumber
                    }

                    Dim sid As New Security.Principal.SecurityIdentifier("S-1-5-32-545") ' Need to pass the service an SID because its name won't necessarily be the same in all languages.  545 is Group Users which should generally work...
                    Dim ACR As New System.Security.AccessControl.CryptoKeyAccessRule(sid, CryptoKeyRights.GenericRead, AccessControlType.Allow)
                    CSP.CryptoKeySecurity.AddAccessRule(ACR)

                    ' Building a provider from these parameters writes their CryptoKeySecurity to
                    ' the key container; the object itself is not used.
                    Using dummyKey As New System.Security.Cryptography.RSACryptoServiceProvider(CSP)
                        'This is a workaround to allow the service user (normal user) to access the HKEY_LOCAL_MACHINE/SOFTWARE/Microsoft/Cryptography/RSA/MachineKeys folder (non-admin)
                        'HKEY_LOCAL_MACHINE/SOFTWARE/Microsoft/Cryptography/RSA/MachineKeys holds the RSA key for the certificate
                        'In reality the original RSA is created and an ACR added to the CryptoKeySecurity of the CSP, without the dummy usage.  However, this code then failed with the dummy.  The Dummy var needed to be created using the original CSP as a passed parameter, then this code worked
                        'The use of the dummy code clears the Registry CSP values and seems to allow the code to work without any errors
                    End Using
                End Using

                ' Anything failing above throws before this, so the certificate is not added to
                ' the store.
                Store.Add(Result)
            End Using
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace.
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Steps run in list order; Item1 True marks a step whose failure is ignored, False a required
    ''' step whose failure stops all remaining steps. Returns 0, or the failed required step's exit code.
    ''' </summary>
    Private Function ConfigurePorts() As Int32
        Dim ArgumentsList As List(Of String) = Environment.GetCommandLineArgs.ToList
        Dim ArgumentsArray() As String = ArgumentsList.ToArray
        ' Val gives 0 for a missing or non-numeric value, which turns the test port steps off.
        Dim intTestWebControlPort As Int32 = Val(ModGeneral.GetArgStringSection(ArgumentsArray, "/addtestwebcontrolport"))
        Dim intAppWebControlPort As Int32
        Dim intWebControlPortToDelete As Int32
        For Each strArgument As String In ArgumentsList
            If strArgument.ToLower.StartsWith("/addwebcontrolport=") Then
                ' TryParse sets 0 on failure and a later occurrence overwrites an earlier one; 0
                ' turns the app port steps off.
                Int32.TryParse(strArgument.Substring(strArgument.IndexOf("=") + 1), intAppWebControlPort)
            ElseIf strArgument.ToLower.StartsWith("/deletewebcontrolport=") Then
                Int32.TryParse(strArgument.Substring(strArgument.IndexOf("=") + 1), intWebControlPortToDelete)
            End If
        Next

        Dim PortsToOpenList As New List(Of Tuple(Of Boolean, String))
        Dim strNetworkServiceSecurityGroup As String = ___TorvaBex.GetEveryoneSecurityGroupName()

        ' Any nonzero value, including a negative one, counts as set.
        If intAppWebControlPort Then
            If Not _UseHttp Then
                ' Remove shared SSL, using parameters available in Windows XP SP3
                PortsToOpenList.Add(New Tuple(Of Boolean, String)(True, "http delete sslcert ipport=0.0.0.0:" & ToInvariantString(intAppWebControlPort))) 'Old Name (XP)
                PortsToOpenList.Add(New Tuple(Of Boolean, String)(False, "http add sslcert ipport=0.0.0.0:" & ToInvariantString(intAppWebControlPort) & " appid={12345678-db90-4b66-8b01-88f7af2e36bf} certhash=40E7E4B38EA31E5DB58282BD1CB830D938BADE47")) 'Create reference to our SSL cert which is bound to specified port, but we should not add a URL ACL for the SSL reference
            End If

            ' Both schemes are deleted in either mode, so switching between http and https leaves
            ' no stale reservation.
            PortsToOpenList.Add(New Tuple(Of Boolean, String)(True, String.Format("http delete urlacl url=http://+:{0}/", ToInvariantString(intAppWebControlPort)))) 'This is the trailing / test version only for backwards compatibility with earlier installers, which could have added URL Reservations with trailing / (this was a bug not a feature)
            PortsToOpenList.Add(New Tuple(Of Boolean, String)(True, String.Format("http delete urlacl url=https://+:{0}/", ToInvariantString(intAppWebControlPort))))

            If _UseHttp Then
                PortsToOpenList.Add(New Tuple(Of Boolean, String)(False, String.Format("http add urlacl url=http://+:{0}/ user=""{1}""", ToInvariantString(intAppWebControlPort), strNetworkServiceSecurityGroup)))
            Else
                PortsToOpenList.Add(New Tuple(Of Boolean, String)(False, String.Format("http add urlacl url=https://+:{0}/ user=""{1}""", ToInvariantString(intAppWebControlPort), strNetworkServiceSecurityGroup)))
            End If
        End If

        If intTestWebControlPort Then
            PortsToOpenList.Add(New Tuple(Of Boolean, String)(True, String.Format("http delete urlacl url=http://+:{0}/", ToInvariantString(intTestWebControlPort)))) 'This is the trailing / test version only for backwards compatibility with earlier installers, which could have added URL Reservations with trailing / (this was a bug not a feature)

            PortsToOpenList.Add(New Tuple(Of Boolean, String)(False, String.Format("http add urlacl url=http://+:{0}/ user=""{1}""", ToInvariantString(intTestWebControlPort), strNetworkServiceSecurityGroup)))
        End If

        If intAppWebControlPort Then
            ' Firewall rules under the same name can be added more than once, so old and current
            ' names are deleted first to keep reruns from duplicating the rule.
            PortsToOpenList.Add(New Tuple(Of Boolean, String)(True, String.Format("advfirewall firewall delete rule name=""Myriad Remote Edit v5 Anywhere Data Connection"" dir=in protocol=TCP localport={0}", ToInvariantString(intAppWebControlPort))))
            PortsToOpenList.Add(New Tuple(Of Boolean, String)(True, String.Format("advfirewall firewall delete rule name=""Myriad Remote Edit Anywhere Data Connection"" dir=in protocol=TCP localport={0}", ToInvariantString(intAppWebControlPort))))
            PortsToOpenList.Add(New Tuple(Of Boolean, String)(False, String.Format("advfirewall firewall add rule name=""Myriad Remote Edit Anywhere Data Connection"" dir=in action=allow protocol=TCP localport={0}", ToInvariantString(intAppWebControlPort))))
        End If

        Console.WriteLine(My.Resources.OpeningFirewallPortsForMyriadRESEllipsisText)

        Dim intExitCode As Int32
        Using manualResetEvent As New Threading.ManualResetEvent(initialState:=False)
            For Each PortToOpen As Tuple(Of Boolean, String) In PortsToOpenList
                Console.WriteLine()
                Console.WriteLine(String.Format(GeneralResources.LaunchingNetshValueText, PortToOpen.Item2))

                Using NetshProcess As New Process()
                    NetshProcess.StartInfo.FileName = "netsh"
                    NetshProcess.StartInfo.Arguments = PortToOpen.Item2

                    NetshProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    ' CreateNoWindow only takes effect when UseShellExecute is False.
                    NetshProcess.StartInfo.UseShellExecute = False
                    NetshProcess.StartInfo.CreateNoWindow = True
                    NetshProcess.Start()

                    NetshProcess.WaitForExit()

                    ' Any nonzero exit code fails a required step; optional steps are reported as
                    ' succeeded whatever netsh returns.
                    If PortToOpen.Item1 = False AndAlso NetshProcess.ExitCode Then
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(GeneralResources.FailedText)
                        intExitCode = NetshProcess.ExitCode
                        Exit For
                    End If

                    Console.ForegroundColor = ConsoleColor.Green
                    Console.WriteLine(GeneralResources.SucceededText)
                    Console.ForegroundColor = ConsoleColor.Gray
                    manualResetEvent.Reset()

                    ' Nothing sets the event, so this is only a 500 ms pause between netsh runs.
                    manualResetEvent.WaitOne(500)
                End Using
            Next
            Console.ForegroundColor = ConsoleColor.Gray
        End Using
        Return intExitCode
    End Function

End Module
