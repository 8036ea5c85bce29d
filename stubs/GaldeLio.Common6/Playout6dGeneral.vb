' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): general helpers
' part 001 (the playout engine daemon) calls. Each does its plain work for real (folders, file
' attributes, culture); telemetry has no service to send to, so those calls send nothing.
Imports System.Globalization
Imports System.IO

Namespace GaldeLio.Common6

    Partial Public Module ___BRGeneral

        ''' <summary>Creates the folder (and its parents) when missing; False when it cannot be created.</summary>
        Public Function CreateDirectory(folder As String, silentMode As Boolean) As Boolean
            Return SharedMethods.CreateDirectory(folder, silentMode)
        End Function

        ''' <summary>Clears the Temporary attribute of a file (a recording kept for good); a missing file is left alone.</summary>
        Public Sub ClearTemporaryFileAttribute(fileName As String)
            Try
                If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) Then Return
                Dim attributes = File.GetAttributes(fileName)
                If (attributes And FileAttributes.Temporary) <> 0 Then File.SetAttributes(fileName, attributes And Not FileAttributes.Temporary)
            Catch ex As Exception
                ReportError($"clearing the temporary attribute of {fileName}", ex, True)
            End Try
        End Sub

        ''' <summary>Makes the culture named (such as "en-GB") the default of every thread; an unknown name changes nothing.</summary>
        Public Sub SetApplicationDefaultCulture(cultureCode As String)
            If String.IsNullOrWhiteSpace(cultureCode) Then Return
            Try
                Dim culture = CultureInfo.GetCultureInfo(cultureCode)
                CultureInfo.DefaultThreadCurrentCulture = culture
                CultureInfo.DefaultThreadCurrentUICulture = culture
            Catch ex As CultureNotFoundException
            End Try
        End Sub

    End Module

    Partial Public Class ResultBase

        ''' <summary>The failure text and the exception's message, on separate lines when both are there.</summary>
        Public ReadOnly Property FailAndExceptionMessage As String
            Get
                Dim parts = {ErrorMessage, Exception?.Message}.Where(Function(p) Not String.IsNullOrEmpty(p)).Distinct
                Return String.Join(Environment.NewLine, parts)
            End Get
        End Property

    End Class

    Partial Public Class Metrics

        Public Shared Sub AddRaygunTag(tag As String)
        End Sub

        Public Sub TrackMetric(name As String, value As Double, properties As Dictionary(Of String, String))
        End Sub

    End Class

    Partial Public Class SqlConnectionSettings

        ''' <summary>Tests the SQL Server connection. No SQL Server is reached here; like the database stand-ins, connecting succeeds.</summary>
        Public Function TestServerConnectionAsync(timeoutSeconds As Integer, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

    End Class

    Partial Public Module DatabaseMethods

        ''' <summary>Writes a database's description into it; no SQL Server is reached here, so nothing is written.</summary>
        Public Function SetDatabaseDescriptionAsync(connection As Data.Common.DbConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, version As Integer, description As String) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ''' <summary>The date and time the text gives (invariant culture, else the current one); Date.MinValue when it gives none.</summary>
        Public Function ParseDate(text As String) As Date
            Dim value As Date
            If Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, value) Then Return value
            If Date.TryParse(text, value) Then Return value
            Return Date.MinValue
        End Function

        ''' <summary>The larger of two whole numbers.</summary>
        Public Function Max(first As Integer, second As Integer) As Integer
            Return Math.Max(first, second)
        End Function

    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class Profiles

        ''' <summary>The profile's description; no profile store is kept here, so just its name.</summary>
        Public Shared Function ReadProfile(profileName As String) As ProfileDescription
            Return New ProfileDescription With {.ProfileName = If(profileName, ""), .Caption = If(profileName, "")}
        End Function

    End Class

End Namespace
