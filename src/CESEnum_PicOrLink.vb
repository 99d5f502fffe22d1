''' <summary>
''' Numbering starts at 1, so the default value 0 matches no member.
''' </summary>
Public Enum CESEnum_PicOrLink
    EPic = 1
    ELink = 2
    EMultiLink = 3
    EUrl = 4
End Enum
