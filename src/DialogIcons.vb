''' <summary>
''' TaskDialog's stock icon ids, as the 16-bit resource ids that MAKEINTRESOURCE makes of them.
''' </summary>
Enum DialogIcons As Integer
    Success = 65528
    [Error] = 65534
End Enum
