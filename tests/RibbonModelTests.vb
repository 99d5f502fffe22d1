Imports Xunit
Imports ESClient10

''' <summary>
''' The menu model (CustomUIState) and the ribbon built from the embedded resources.
''' </summary>
Public Class RibbonModelTests

    Public Sub New()
        CustomUIState.getUIState()
    End Sub

    <Fact>
    Public Sub ShortcutSlotsShowTheListAndHideTheRest()
        CustomUIState.createShortCut("7,9|Order,Invoice")
        Assert.True(CustomUIState.ShtVisible)
        Assert.Equal("Invoice", CustomUIState.ShtLabel("ShortCut_1"))
        Assert.Equal("9", CustomUIState.rtId("ShortCut_1"))
        Assert.Equal("", CustomUIState.rtId("ShortCut_2"))
        Assert.Equal(CustomUIState.Label("Bar_2"), CustomUIState.ShtLabel("ShortCut_2"))
        CustomUIState.createShortCut("|")
        Assert.False(CustomUIState.ShtVisible)
    End Sub

End Class
