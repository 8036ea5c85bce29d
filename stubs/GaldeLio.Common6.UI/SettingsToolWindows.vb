' Stand-in for the WPF half of the maker's GaldeLio.Common6 library (not served by any registry):
' what part 006 (the settings program) uses from it: the progress window of its first-run setup,
' the input box, the wait cursor's override switch, OK/Cancel tracking of windows, the property
' title converter and theme of its settings window. Plain WPF; nothing here reaches a server.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace GaldeLio.Common6

    Partial Public Class WaitCursor

        ''' <summary>True while a dialog is up and the normal cursor should show.</summary>
        Public Property DisableCursorOverride As Boolean

    End Class

End Namespace

Namespace GaldeLio.Common6.UI

    Partial Public Class WindowWatcher

        Public Sub UserClickedOk()
            TrackEvent("OK")
        End Sub

        Public Sub UserClickedCancel()
            TrackEvent("Cancel")
        End Sub

    End Class

    ''' <summary>A window that shows a progress list.</summary>
    Public Class ProgressBarWindow
        Inherits Window

        Public ReadOnly Property Progress As ProgressClass

        Public Sub New(progress As ProgressClass)
            _Progress = progress
            DataContext = progress
            Title = progress?.Caption
        End Sub

    End Class

    ''' <summary>Which characters an input box accepts.</summary>
    Public Class GoodInputBoxParams

        Public Enum ValidCharsEnum
            AllCharacters = 0
            GuidCharacters = 1
        End Enum

        Public Property ValidChars As ValidCharsEnum

        Public Sub New()
        End Sub

        Public Sub New(validChars As ValidCharsEnum)
            Me.ValidChars = validChars
        End Sub

    End Class

    ''' <summary>A one-line input dialog.</summary>
    Public NotInheritable Class GoodInputbox

        Private Sub New()
        End Sub

        ''' <summary>Asks for a line of text; False when the user cancels. No dialog can be shown here, so it
        ''' answers as a cancelled dialog does: False, with <paramref name="result"/> left as it was.</summary>
        Public Shared Function Show(prompt As String, defaultValue As String, ByRef result As String, title As String, params As GoodInputBoxParams) As Boolean
            Return False
        End Function

    End Class

    ''' <summary>Looks each bound property name up in <see cref="Lookup"/> (a list of key/value pairs or a
    ''' dictionary); a name not found shows as itself.</summary>
    Public Class PropertyLookupConverter
        Implements IValueConverter

        Public Property Lookup As Object

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim dictionary = TryCast(Lookup, IDictionary)
            If dictionary IsNot Nothing AndAlso value IsNot Nothing AndAlso dictionary.Contains(value) Then Return dictionary(value)
            Dim list = TryCast(Lookup, IEnumerable)
            If list IsNot Nothing Then
                For Each item In list
                    If TypeOf item Is DictionaryEntry AndAlso Equals(DirectCast(item, DictionaryEntry).Key, value) Then Return DirectCast(item, DictionaryEntry).Value
                Next
            End If
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return value
        End Function

    End Class

    ''' <summary>The application's theme, set on a window's controls in XAML.</summary>
    Public Class ApplicationTheme
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class HelperWpf

        ''' <summary>Asks every DelegateCommand property of the object to re-query whether it can run.</summary>
        Public Shared Sub RaiseAllDelegateCommandCanExecutes(target As Object)
            If target Is Nothing Then Exit Sub
            For Each prop In target.GetType().GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If prop.GetIndexParameters().Length > 0 Then Continue For
                Dim raise = prop.PropertyType.GetMethod("RaiseCanExecuteChanged", Type.EmptyTypes)
                If raise Is Nothing Then Continue For
                Dim command = prop.GetValue(target)
                If command IsNot Nothing Then raise.Invoke(command, Nothing)
            Next
        End Sub

    End Class

End Namespace
