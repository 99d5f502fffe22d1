Imports Xunit
Imports ESClient10

''' <summary>
''' The strings and images the jobs read from the embedded resources.
''' </summary>
Public Class ResourceTests

    <Fact>
    Public Sub ResourceNumbersAndDefaults()
        Assert.Equal(ResourceExternal.LoadResString("R40721"), ResourceExternal.LoadResString("40721", "default"))
        Assert.Equal("年", ResourceExternal.LoadResString("R600"))
        Assert.Equal("fallback", Localizer.chj("R99999", "fallback"))
        Assert.Throws(Of Resources.MissingManifestResourceException)(Function() LocalizedText.GetText("99999"))
    End Sub

    <Fact>
    Public Sub RibbonImagesAreBitmapsOfTheirSize()
        Dim img As Drawing.Bitmap = LocalizedResources.Manager.GetObject("TableDesign_24")
        Assert.Equal(24, img.Width)
    End Sub

End Class
