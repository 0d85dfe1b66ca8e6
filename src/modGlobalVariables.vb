' Shared references used across modules; modMessage needs MainLanguage and PWPOUiKernel set before
' it builds or shows messages.
Imports PWUtil5
Imports PWID.Interfaces

Friend Module modGlobalVariables
    Public PACTware As IPACTwareSystemInformation
    Public MainLanguage As clsLanguage
    Public PWPOUiKernel As IPACTwareUIKernel
    Public PWBO As IPACTwareKernel
    Public PWBOInt As PWID.Intern.Interfaces.IPACTwareKernelInt

End Module
