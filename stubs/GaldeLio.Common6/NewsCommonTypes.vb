' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): progress,
' HTML, metrics and formatting helpers that part 009 (the news library) uses, doing their plain
' work for real (HTML to text with HtmlAgilityPack; telemetry is not sent).
Imports System.ComponentModel

Namespace GaldeLio.Common6

    ''' <summary>What a long job reports to a window: a caption, an action caption and a percentage.</summary>
    Partial Public Class ProgressClass
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _MultiLineCaption As String = ""
        Private _CurrentActionCaption As String = ""
        Private _CurrentActionProgress As Double

        Public Property MultiLineCaption As String
            Get
                Return _MultiLineCaption
            End Get
            Set(value As String)
                _MultiLineCaption = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MultiLineCaption)))
            End Set
        End Property

        Public Property CurrentActionCaption As String
            Get
                Return _CurrentActionCaption
            End Get
            Set(value As String)
                _CurrentActionCaption = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentActionCaption)))
            End Set
        End Property

        Public Property CurrentActionProgress As Double
            Get
                Return _CurrentActionProgress
            End Get
            Set(value As Double)
                _CurrentActionProgress = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentActionProgress)))
            End Set
        End Property

        Public Sub Clear()
            MultiLineCaption = ""
            CurrentActionCaption = ""
            CurrentActionProgress = 0
        End Sub

    End Class

    ''' <summary>HTML helpers for story text.</summary>
    Partial Public Class HtmlHelper
        Implements IDisposable

        ''' <summary>Nothing to set up here (the real one creates a browser control on the UI thread).</summary>
        Public Sub InitialiseViaDispatcher()
        End Sub

        ''' <summary>The text of the HTML: tags dropped, entities decoded, block ends as line breaks.</summary>
        Public Function HtmlToText(html As String) As String
            If String.IsNullOrEmpty(html) Then Return ""
            Dim doc As New HtmlAgilityPack.HtmlDocument
            doc.LoadHtml(System.Text.RegularExpressions.Regex.Replace(html, "(?i)<br\s*/?>|</p>|</div>|</li>", vbCrLf & "$0"))
            Return Net.WebUtility.HtmlDecode(doc.DocumentNode.InnerText).Trim
        End Function

        ''' <summary>The HTML wrapped in a span that sets the font, its size and colours.</summary>
        Public Function NormaliseFont(html As String, fontName As String, isBold As Boolean, size As Single, isItalic As Boolean,
                                      backColor As Drawing.Color, foreColor As Drawing.Color, wholeDocument As Boolean,
                                      ct As Threading.CancellationToken) As String
            ct.ThrowIfCancellationRequested()
            Dim style = $"font-family:'{fontName}';font-size:{size.ToString(Globalization.CultureInfo.InvariantCulture)}pt;" &
                        $"font-weight:{If(isBold, "bold", "normal")};font-style:{If(isItalic, "italic", "normal")};" &
                        $"color:#{foreColor.R:X2}{foreColor.G:X2}{foreColor.B:X2};background-color:#{backColor.R:X2}{backColor.G:X2}{backColor.B:X2}"
            Return $"<span style=""{style}"">{html}</span>"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Partial Public Class Metrics

        ''' <summary>Telemetry is never initialised here (no service to send to).</summary>
        Public Shared ReadOnly Property IsInitialized As Boolean
            Get
                Return False
            End Get
        End Property

        Partial Public Class ObjectWatcher

            Public Sub TrackException(ex As Exception, name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
                Debug.WriteLine($"{name}: {ex?.Message}")
            End Sub

            Public Sub TrackMetric(name As String, value As Double, properties As Dictionary(Of String, String))
                Debug.WriteLine($"{name}: {value}")
            End Sub

        End Class

    End Class

    Public NotInheritable Class ByteFormatter
        ''' <summary>A byte count as text: 52428800 gives "50 MB".</summary>
        Public Shared Function FormatBytes(bytes As Long) As String
            Dim units = {"bytes", "KB", "MB", "GB", "TB"}
            Dim value As Double = bytes
            Dim unit = 0
            While value >= 1024 AndAlso unit < units.Length - 1
                value /= 1024
                unit += 1
            End While
            Return $"{value.ToString("0.##", Globalization.CultureInfo.InvariantCulture)} {units(unit)}"
        End Function
    End Class

End Namespace
