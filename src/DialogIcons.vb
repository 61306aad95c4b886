''' <summary>
''' TaskDialog's stock icon ids, as the 16-bit resource ids that MAKEINTRESOURCE makes of them.
''' </summary>
Enum DialogIcons As Integer
    TracingOK = 65528
    TracingError = 65534
End Enum
