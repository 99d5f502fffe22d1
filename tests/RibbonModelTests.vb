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
    Public Sub ModelAnswersLabelsAndVisibility()
        Assert.Equal("帮助", CustomUIState.Label(CESEnum_MenuPara.Help))
        Assert.True(CustomUIState.Visible(CESEnum_MenuPara.Login))
        Assert.False(CustomUIState.Visible(CESEnum_MenuPara.FillPrint))
        CustomUIState.Label(CESEnum_MenuPara.FillPrint) = "Print"
        CustomUIState.Visible(CESEnum_MenuPara.FillPrint) = True
        Assert.True(CustomUIState.Visible("Menu_53"))
        Assert.Equal("Print", CustomUIState.Label("Menu_53"))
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

    <Fact>
    Public Sub RibbonHoldsEveryControlOfTheModel()
        ExcelHost.ata = True
        Dim ribbon As New Xml.XmlDocument
        ribbon.LoadXml(CustomUIBuilder.BuildCustomUIXml())
        Dim ids As New List(Of String)
        For Each xml As String In {ribbon.OuterXml, CustomUIBuilder.GetDesignMenuXml(), CustomUIBuilder.GetReportsMenuXml()}
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(xml)
            For Each a As Xml.XmlAttribute In doc.SelectNodes("//@id")
                ids.Add(a.Value)
            Next
        Next
        Dim model As New Xml.XmlDocument
        model.LoadXml(CustomUIState.readFile("CustomUIState"))
        For Each a As Xml.XmlAttribute In model.SelectNodes("//*[@id != 'Tool']/@id")
            Assert.Contains(a.Value, ids)
        Next
        Dim shapeButton As Xml.XmlElement = ribbon.SelectSingleNode("//*[@id='Menu_Shape_70']")
        Assert.Equal(ResourceExternal.LoadResString("R28878"), shapeButton.GetAttribute("label"))
    End Sub

End Class
