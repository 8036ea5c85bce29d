Imports System.ComponentModel

Namespace Sources
    ''' <summary>
    ''' Text Field Search Order Enum
    ''' </summary>
    Public Enum TextFieldSearchOrderEnum
        ''' <summary>
        ''' Use Default
        ''' </summary>
        <Description("Just move it to the Priority specified below")>
        UseDefault

        ''' <summary>
        ''' Title in Start
        ''' </summary>
        <Description("Check the beginning of the Title for the codes above")>
        CheckTitleStart

        ''' <summary>
        ''' Title in Start Cut Number
        ''' </summary>
        <Description("Check the start of the Title, then the Cut Number")>
        CheckTitleStartCut

        ''' <summary>
        ''' Title
        ''' </summary>
        <Description("Check the whole Title for the codes above")>
        CheckTitle

        ''' <summary>
        ''' Title Cut Number
        ''' </summary>
        <Description("Check the whole Title, then the Cut Number")>
        CheckTitleCut

        ''' <summary>
        ''' Cut Number
        ''' </summary>
        <Description("Check the Cut Number for the codes above")>
        CheckCut
    End Enum
End Namespace
