''' <summary>
''' Values follow Office's MsoShapeType as noted beside each, running 1 to 24 plus -2 for mixed; 0
''' is not a member.
''' </summary>
Public Enum CESShapeType
CESShapeTypeMixed = -2 ' msoShapeTypeMixed
CESAutoShape = 1 ' msoAutoShape
CESCallout = 2 ' msoCallout
CESChart = 3 ' msoChart
CESComment = 4 ' msoComment
CESFreeform = 5 ' msoFreeform
CESGroup = 6 ' msoGroup
CESEmbeddedOLEObject = 7 ' msoEmbeddedOLEObject
CESFormControl = 8 ' msoFormControl
CESLine = 9 ' msoLine
CESLinkedOLEObject = 10 ' msoLinkedOLEObject
CESLinkedPicture = 11 ' msoLinkedPicture
CESOLEControlObject = 12 ' msoOLEControlObject
CESPicture = 13 ' msoPicture
CESPlaceholder = 14 ' msoPlaceholder
CESTextEffect = 15 ' msoTextEffect
CESMedia = 16 ' msoMedia
CESTextBox = 17 ' msoTextBox
CESScriptAnchor = 18 ' msoScriptAnchor
CESTable = 19 ' msoTable
CESCanvas = 20 ' msoCanvas
CESDiagram = 21 ' msoDiagram
CESInk = 22 ' msoInk
CESInkComment = 23 ' msoInkComment
CESIndependentControl = 24 'msoIndependentControl
End Enum
