' Provides a helper that makes sure a directory exists, creating it and any missing parents when
' needed, and returns whether it exists afterwards. Failures are reported through the debug
' logger, shown or not according to silentMode, and become a False result instead of an exception.
Imports GaldeLio.MyriadAutoImporter6d
Namespace Global.GaldeLio
  Public Class SharedMethods
    Public Shared Function CreateDirectory(directory As String, Optional silentMode As Boolean = False) As Boolean
      ___BRDebug.EnterMethod($"Directory='{directory}',SilentMode={silentMode.ToString}")
      ' Only one trailing backslash is removed: "C:\Data\" becomes "C:\Data", while "\" becomes ""
      ' and so returns False.
      If directory.EndsWith("\") Then directory = directory.Substring(0, directory.Length - 1)
      If directory = "" Then
        ___BRDebug.ExitMethod("No Directory specified (post removal of any trailing \)")
        Return False
      End If

      Try
        If System.IO.Directory.Exists(directory) Then
          ___BRDebug.ExitMethod("Directory already exists")
          Return True
        End If

      Catch ex As Exception
        ___BRDebug.ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode, False)
        ___BRDebug.ExitMethod()
        Return False
      End Try

      Try
        ___BRDebug.Append("Need to create folder", DebugMode.Info, DebugIndent.None)
        Dim di As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(directory)
        If di Is Nothing Then
          ___BRDebug.ExitMethod("Really not sure what happened then, somehow a nothing was returned from CreateDirectory")
          Return False
        End If
        ___BRDebug.ExitMethod("Success")
        Return True

      Catch ex As Exception
        ___BRDebug.ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode, False)
        ___BRDebug.ExitMethod()
        Return False
      End Try
    End Function
  End Class
End Namespace
