' Stand-in for the Office core types (Microsoft.Office.Core, office.dll) that the add-in names: only
' the ribbon control size. The real assembly is not served by the registry here.
Namespace Microsoft.Office.Core

    Public Enum RibbonControlSize
        RibbonControlSizeRegular = 0
        RibbonControlSizeLarge = 1
    End Enum
End Namespace
