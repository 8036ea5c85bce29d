Imports System.Reflection

''' <summary>
''' Declares no members, so Version adds nothing at run time.
''' </summary>
Module Version
    ' Please also see "Properties" --> "Assembly Information..." for changing the version numbres.
End Module
