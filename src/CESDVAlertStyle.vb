''' <summary>
''' Severity of the alert shown when validation fails; values start at 1.
''' </summary>
Public Enum CESDVAlertStyle
    CESValidAlertStop = 1
    CESValidAlertWarning = 2
    CESValidAlertInformation = 3
End Enum
