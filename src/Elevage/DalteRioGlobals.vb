Option Explicit On
Option Strict On
Option Infer Off

Namespace Elevage
    ''' <summary>
    ''' Codes shared by the DalteRio models; editing one changes every model that returns it.
    ''' </summary>
    Public Module DalteRioGlobals
        Public ReadOnly ServiceElevage67 As String = "EDE67"
        Public ReadOnly Gds67 As String = "GDS67"
    End Module
End Namespace
