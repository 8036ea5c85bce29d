Imports System.ComponentModel

''' <summary>
''' Text Match Type Enum
''' </summary>
Public Enum TextMatchTypeEnum
    ''' <summary>
    ''' Whole Field
    ''' </summary>
    <Description("Match the whole field")>
    WholeField

    ''' <summary>
    ''' Start of Field
    ''' </summary>
    <Description("Start of the field")>
    Start

    ''' <summary>
    ''' Anywhere in the Field
    ''' </summary>
    <Description("Anywhere in the field")>
    Anywhere
End Enum
