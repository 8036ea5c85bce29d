' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' Myriad database client, user, shared settings, send-to settings and event-args types that part
' 009 (the news library) is handed by its callers or reads. The database client is a plain
' in-memory stand-in; the INI reader does its small work for real.
Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadUser
        Inherits GaldeLio.Directory6.Contact

        Public Property Reference As Integer
        Public Property Name As String = ""
        Public Property IsSystemAccount As Boolean
    End Class

    Partial Public Class MyriadDatabase
    End Class

    Partial Public Class MyriadMedia
    End Class

    ''' <summary>A file a capture source fetches (text or audio) and where it was put locally.</summary>
    Partial Public Class RemoteAttachment
        Public Property RemoteLocation As String = ""
        Public Property LocalTempLocation As String = ""
        Public Property MimeType As String = ""
        Public Property UniqueReference As String = ""
        Public Property ExternalReference As String = ""
        Public Property MediaId As Integer
        Public Property StoryReference As Integer
    End Class

    Partial Public Class SharedSettings

        Partial Public Class FileLocationsClass
            ''' <summary>The News folder (Sources, StoryFiles, Icons, HtmlDocs, CMSPublish.ini).</summary>
            Public Property News As String = ""
            ''' <summary>The folder where story scripts (category .txt files) are written.</summary>
            Public Property Scripts As String = ""
            Public Property ProfileName As String = ""
        End Class

    End Class

    Public Class UnitaryEventArgs(Of T)
        Inherits EventArgs

        Public Sub New(item As T)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As T
    End Class

    Partial Public Class DbCoreShared
        ''' <summary>Whether files are deleted the way DFS shares need (a plain delete here).</summary>
        Public Shared Property UseDFSCompatibility As Boolean
    End Class

    Public Class DbCoreMethods
        ''' <summary>How long a schema script may run: longer for a large database.</summary>
        Public Shared Function GetSqlScriptTimeoutSeconds(largeDatabase As Boolean) As Integer
            Return If(largeDatabase, 600, 120)
        End Function
    End Class

End Namespace


Namespace GaldeLio.MyriadDatabaseCore6.News.SendTo

    ''' <summary>The settings a CMS send-to location publishes with (from News\CMSPublish.ini).</summary>
    Public Class CMSSettings
        ''' <summary>Names the publisher: News\CMSApp\MyriadNewsPost&lt;Name&gt;.exe.</summary>
        Public Property Name As String = ""
        Public Property Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Public NotInheritable Class SendToShared

        ''' <summary>
        ''' The settings in an INI file: every key=value line (sections ignored); Name is the
        ''' value of the Name key. A missing file gives empty settings.
        ''' </summary>
        Public Shared Function ReadFromIni(fileName As String) As CMSSettings
            Dim settings As New CMSSettings
            If Not IO.File.Exists(fileName) Then Return settings
            For Each raw In IO.File.ReadAllLines(fileName)
                Dim line = raw.Trim
                If line.Length = 0 OrElse line.StartsWith(";") OrElse line.StartsWith("[") Then Continue For
                Dim eq = line.IndexOf("="c)
                If eq <= 0 Then Continue For
                settings.Values(line.Substring(0, eq).Trim) = line.Substring(eq + 1).Trim
            Next
            Dim name As String = Nothing
            If settings.Values.TryGetValue("Name", name) Then settings.Name = name
            Return settings
        End Function

    End Class

End Namespace
