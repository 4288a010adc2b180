Imports Xunit

Public Class BuildTests

    <Fact>
    Public Sub OpensASavedModelAndCalculatesIt()
        ' Pooling is turned off, and the model is saved and reopened in the custom format, so the
        ' checks run on the reloaded and calculated copy.
        CApplication.EnablePooling = False
        Dim objBook As CWorkbook = CApplication.OpenWorkbook(Save(Build(), enVBWorkbookFileFormat.enVBWBFileFormatCustom), enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        Calculated(objBook)
        Assert.Equal(5.0, Cell(objBook, "R1C3").Value)
        Assert.Equal(10.0, Cell(objBook, "R1C4").Value)
    End Sub

End Class
