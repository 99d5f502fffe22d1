''' <summary>
''' Values equal Office's MsoButtonStyle numbers; the gaps (4-6, 8-10, 12-13) follow that enum, so
''' don't renumber to close them.
''' </summary>
Public Enum CESButtonStyle
CESButtonAutomatic = 0 ' 'Automatically display as icon or as icon and caption.
CESButtonIcon = 1 ' 'Button is displayed as an icon.
CESButtonCaption = 2 ' 'Button is displayed as a caption.
CESButtonIconAndCaption = 3 ' 'Button is displayed as icon and caption.
CESButtonIconAndWrapCaption = 7 ' 'Button is displayed as icon and wrap caption.
CESButtonIconAndCaptionBelow = 11 ' 'Button is displayed as icon and caption below.
CESButtonWrapCaption = 14 ' 'Button is displayed as a wrap caption.
CESButtonIconAndWrapCaptionBelow = 15 ' 'Button is displayed as icon and wrap caption below.
End Enum
