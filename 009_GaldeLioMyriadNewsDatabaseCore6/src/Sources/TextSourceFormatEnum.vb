Imports System.ComponentModel

Namespace Sources
    ''' <summary>
    ''' Text Source Format Enum
    ''' </summary>
    Public Enum TextSourceFormatEnum
        ''' <summary>
        ''' Plain Text
        ''' </summary> 
        <Description("Plain text or HTML formatted")>
        Plain

        ''' <summary>
        ''' NewsML
        ''' </summary>
        <Description("NewsML v1.2/G2")>
        NewsML

        ''' <summary>
        ''' IPTC Ninjs
        ''' </summary>
        <Description("IPTC Ninjs")>
        IptcNinjs

        <Description("Text file cut into fields")>
        TextFile
    End Enum
End Namespace
