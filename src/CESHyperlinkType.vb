''' <summary>
''' Hyperlink anchor kinds numbered 0 to 2; the default value 0 is a range.
''' </summary>
Public Enum CESHyperlinkType
CESHyperlinkRange = 0
CESHyperlinkShape = 1
CESHyperlinkInlineShape = 2
End Enum
