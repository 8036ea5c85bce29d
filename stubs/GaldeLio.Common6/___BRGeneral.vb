' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the general
' helpers modules that the parts call by these names (GetStringSection2 in ModGeneral, as part 001
' names it); each helper does its plain work for real.
Imports System.IO
Imports System.Reflection

Namespace GaldeLio.Common6

    Partial Public Module ___BRGeneral

        ''' <summary>True when the file exists; False for an empty name or one that cannot be checked.</summary>
        Public Function CheckFileExists(fileName As String) As Boolean
            If String.IsNullOrEmpty(fileName) Then Return False
            Try
                Return File.Exists(fileName)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The running program's title: its assembly's title attribute, else its name.</summary>
        Public Function GetApplicationTitle() As String
            Dim asm = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Dim title = asm.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
            Return If(String.IsNullOrEmpty(title), asm.GetName().Name, title)
        End Function

    End Module

    Partial Public Module ModGeneral

        ''' <summary>
        ''' The text that follows <paramref name="key"/> and <paramref name="separator"/> in
        ''' <paramref name="source"/>, up to <paramref name="terminator"/> or the end; "" when the key
        ''' is absent. A value in double quotes may hold the terminator.
        ''' </summary>
        Public Function GetStringSection2(source As String, key As String, Optional separator As String = "=",
                                          Optional caseSensitive As Boolean = False, Optional terminator As String = " ",
                                          Optional trim As Boolean = True) As String
            If String.IsNullOrEmpty(source) OrElse String.IsNullOrEmpty(key) Then Return ""
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim marker = key & separator
            Dim start = source.IndexOf(marker, comparison)
            If start < 0 Then Return ""
            start += marker.Length
            Dim value As String
            If start < source.Length AndAlso source(start) = """"c Then
                Dim closing = source.IndexOf(""""c, start + 1)
                value = If(closing < 0, source.Substring(start + 1), source.Substring(start + 1, closing - start - 1))
            Else
                Dim [end] = If(String.IsNullOrEmpty(terminator), -1, source.IndexOf(terminator, start, comparison))
                value = If([end] < 0, source.Substring(start), source.Substring(start, [end] - start))
            End If
            Return If(trim, value.Trim(), value)
        End Function

    End Module

End Namespace
