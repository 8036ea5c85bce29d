Imports System.ComponentModel

Namespace Processing
    ''' <summary>
    ''' Text Field Member Type
    ''' </summary>
    Public Enum TextFieldMemberEnum
        ''' <summary>
        ''' Header
        ''' </summary>
        <Description("Header")>
        Header

        ''' <summary>
        ''' Title
        ''' </summary>
        <Description("Title")>
        Title

        ''' <summary>
        ''' Author
        ''' </summary>
        <Description("Author")>
        Author

        ''' <summary>
        ''' Destination
        ''' </summary>
        <Description("Destination")>
        Destination

        ''' <summary>
        ''' Category Code
        ''' </summary>
        <Description("Category Code")>
        CategoryCode

        ''' <summary>
        ''' Priority Code
        ''' </summary>
        <Description("Priority Code")>
        PriorityCode

        ''' <summary>
        ''' Cut Number
        ''' </summary>
        <Description("Cut")>
        Cut

        ''' <summary>
        ''' Media ID
        ''' </summary>
        <Description("Media ID")>
        MediaId

        ''' <summary>
        ''' Audio File
        ''' </summary>
        <Description("Audio File")>
        AudioFile

        ''' <summary>
        ''' Out Cue
        ''' </summary>
        <Description("Out Cue")>
        OutCue

        ''' <summary>
        ''' Body
        ''' </summary>
        <Description("Body")>
        Body

        ''' <summary>
        ''' Date
        ''' </summary>
        <Description("Date")>
        [Date]

        ''' <summary>
        ''' Time
        ''' </summary>
        <Description("Time")>
        Time

        ''' <summary>
        ''' Remove1
        ''' </summary>
        <Description("Remove 1")>
        Remove1

        ''' <summary>
        ''' Remove2
        ''' </summary>
        <Description("Remove 2")>
        Remove2

        ''' <summary>
        ''' Remove3
        ''' </summary>
        <Description("Remove 3")>
        Remove3

        ''' <summary>
        ''' Remove4
        ''' </summary>
        <Description("Remove 4")>
        Remove4

        ''' <summary>
        ''' Remove5
        ''' </summary>
        <Description("Remove 5")>
        Remove5
    End Enum
End Namespace
