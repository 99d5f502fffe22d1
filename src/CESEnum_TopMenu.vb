''' <summary>
''' Implicit values 0 to 3 follow declaration order, so reordering the members changes their
''' numbers.
''' </summary>
Public Enum CESEnum_TopMenu
    CommandBar
    Main
    Design
    Reports
End Enum
