Imports SpreadsheetGear
Imports Xunit

Public Class ReferenceTests

    ''' <summary>
    ''' Inputs Periods (A1) and Rate (A2), outputs Factor (A3), Scaled (A4) and Broken (A5), and the
    ''' variable Scenario, over a new spreadsheet.
    ''' </summary>
    Private Shared Function NewReferences() As CReferences
        Dim objRefs As New CReferences(WriteSpreadsheet())
        ' The arguments are name, group, sheet, then first row, first column, last row and last
        ' column, all 1-based, so Periods is A1 and Rate A2.
        objRefs.Add(New CReference("Periods", "In", "Sheet1", 1, 1, 1, 1))
        objRefs.Add(New CReference("Rate", "In", "Sheet1", 2, 1, 2, 1))
        objRefs.Add(New CReference("Factor", "Out", "Sheet1", 3, 1, 3, 1, enReferenceType.refOutput))
        objRefs.Add(New CReference("Scaled", "Out", "Sheet1", 4, 1, 4, 1, enReferenceType.refOutput))
        objRefs.Add(New CReference("Broken", "Out", "Sheet1", 5, 1, 5, 1, enReferenceType.refOutput))
        ' A reference with a value and no cells is a variable held only in the references; its
        ' value here is "base".
        objRefs.Add(New CReference("Scenario", "In", "base"))
        Return objRefs
    End Function

    <Fact>
    Public Sub LoadsItsValuesFromTheSpreadsheet()
        Dim objRefs As CReferences = NewReferences()
        ' Loading from the path reads the values without leaving a workbook open, as the Null
        ' check on WorkBook shows.
        objRefs.loadDefault(objRefs.WorkbookPath)
        Assert.Equal(2.0, objRefs("Periods", 0))
        Assert.Equal(0.1, objRefs("Rate", 0))
        ' In this spreadsheet Scaled is ten times Periods: 2 gives 20, and later 5 gives 50 and 3
        ' gives 30.
        Assert.Equal(20.0, objRefs("Scaled", 0))
        Assert.Null(objRefs.WorkBook)

        ' B1 is empty, so its reference loads Nothing, which can then be set.
        objRefs.Add(New CReference("Note", "In", "Sheet1", 1, 2, 1, 2))
        objRefs.loadDefault(objRefs.WorkbookPath)
        Assert.Null(objRefs("Note", 0))
        objRefs("Note", 0) = "x"
        Assert.Equal("x", objRefs("Note", 0))

        ' The custom formula is registered before Calculate, and Cells here is 0-based, so (0, 0)
        ' is A1, the Periods cell.
        Dim objBook As IWorkbook = Factory.GetWorkbook(objRefs.WorkbookPath)
        CReferences.AddedCustomFormula(objBook)
        objBook.Worksheets("Sheet1").Cells(0, 0).Value = 5
        objBook.WorkbookSet.Calculate()
        ' Loading from a workbook this way keeps that same object as WorkBook until CloseWorkbook
        ' clears it.
        objRefs.loadDefault(objBook, True)
        Assert.Equal(5.0, objRefs("Periods", 0))
        Assert.Equal(50.0, objRefs("Scaled", 0))
        Assert.Same(objBook, objRefs.WorkBook)
        objRefs.CloseWorkbook()
        Assert.Null(objRefs.WorkBook)
    End Sub

    <Fact>
    Public Sub AChangedInputRecalculatesTheOutputsThroughTheSpreadsheet()
        Dim objRefs As CReferences = NewReferences()
        objRefs.loadDefault(objRefs.WorkbookPath)
        Assert.Equal(1 / 1.21, CDbl(objRefs("Factor", 0)), 10)

        ' Setting inputs marks the references dirty; reading an output then recalculates through
        ' the spreadsheet, giving 1 / 1.1^3 for three periods at a rate of 0.1, and clears the
        ' flag without leaving a workbook open.
        objRefs("Periods", 0) = 3
        objRefs("Scenario", 0) = "high"
        Assert.True(objRefs.IsDirty)
        Assert.Equal(1 / 1.1 ^ 3, CDbl(objRefs("Factor", 0)), 10)
        Assert.Equal(30.0, objRefs("Scaled", 0))
        Assert.Equal("high", objRefs("Scenario", 0))
        Assert.False(objRefs.IsDirty)
        Assert.Null(objRefs.WorkBook)

        objRefs("Periods", 0) = 4
        ' RefWorkbook returns a workbook whose A1 already holds the newest input, 4; the test
        ' closes it afterwards.
        Assert.Equal(4.0, objRefs.RefWorkbook.Worksheets("Sheet1").Cells(0, 0).Value)
        objRefs.CloseWorkbook()
        Assert.Null(objRefs.WorkBook)
    End Sub

    <Fact>
    Public Sub TheCustomFunctionGivesAReferenceErrorForAWrongArgumentCount()
        Dim objRefs As CReferences = NewReferences()
        objRefs("Periods", 0) = 3
        ' Broken's formula calls the custom function with the wrong number of arguments, and the
        ' Error the function sets on its result is read back as "#REF!".
        Assert.Equal("#REF!", objRefs("Broken", 0))
    End Sub

    <Fact>
    Public Sub CopiesAndUpgradesReferencesByName()
        Dim objSource As CReferences = NewReferences()
        objSource.loadDefault(objSource.WorkbookPath)
        objSource("Periods", 0) = 7
        objSource("Scenario", 0) = "low"

        Dim objTarget As CReferences = NewReferences()
        ' Passing "Out" restricts copying to that group, so the input Periods keeps its unloaded
        ' value "" and Scenario keeps "base".
        objTarget.LoadFromReference(objSource, "Out")
        Assert.Equal("", objTarget("Periods", 0))
        Assert.Equal("base", objTarget("Scenario", 0))
        ' Without a group every reference is copied by name, and the target becomes dirty.
        objTarget.LoadFromReference(objSource)
        Assert.Equal(7, objTarget("Periods", 0))
        Assert.Equal("low", objTarget("Scenario", 0))
        Assert.True(objTarget.IsDirty)

        ' The updated version moves Rate to A6 and adds a cell to Periods.
        Dim objUpdated As CReferences = NewReferences()
        objUpdated.versionNumber = 2
        objUpdated.Remove("Rate")
        objUpdated.Add(New CReference("Rate", "In", "Sheet1", 6, 1, 6, 1))
        ' Adding under the existing key Periods gives that reference a second cell, R7C1.
        objUpdated.Add("Periods", New CReference("Periods", "In", "Sheet1", 7, 1, 7, 1))
        objUpdated.Add("Extra", "Sheet1", "In", 8, 1, 8, 2)
        Dim objUpgraded As New CReferences
        ' The upgraded set takes its version and layout from the updated set and its values by
        ' name from the source: Periods keeps 7 in its first cell and its new cell is empty, Rate
        ' comes back empty after moving, and Extra spans R8C1 and R8C2.
        objUpgraded.CloneUpgradeVersion(objSource, objUpdated)
        Assert.Equal(2, objUpgraded.versionNumber)
        Assert.Equal(2, objUpgraded.Item("Periods").Cells.Count)
        Assert.Equal(7, objUpgraded("Periods", 0))
        Assert.Equal("", objUpgraded("Periods", 1))
        Assert.Equal("", objUpgraded("Rate", 0))
        Assert.Equal({"Sheet1!R8C1", "Sheet1!R8C2"}, objUpgraded.Item("Extra").Cells.GetValues.Select(Function(objCell) objCell.ObjectName))
    End Sub

    <Fact>
    Public Sub SerializesAndClonesReferences()
        Dim objRefs As CReferences = NewReferences()
        objRefs.versionNumber = 3
        objRefs("Periods", 0) = 4.0
        objRefs("Scenario", 0) = "high"

        ' Both the binary string round trip and Clone must keep the path, the dirty flag, the
        ' version, the values and the reference types.
        For Each objCopy As CReferences In {CReferences.FromBinaryString(CReferences.ToBinaryString(objRefs)), CType(objRefs.Clone, CReferences)}
            Assert.Equal(objRefs.WorkbookPath, objCopy.WorkbookPath)
            Assert.True(objCopy.IsDirty)
            Assert.Equal(3, objCopy.versionNumber)
            Assert.Equal(4.0, objCopy("Periods", 0))
            Assert.Equal("high", objCopy("Scenario", 0))
            Assert.Equal(enReferenceType.refOutput, objCopy.Item("Factor").RefType)
        Next
    End Sub

    <Fact>
    Public Sub RoundTripsThroughXml()
        Dim objRefs As CReferences = NewReferences()
        objRefs("Periods", 0) = 4.0
        objRefs("Scenario", 0) = "high"

        ' XML keeps all six references, and a cell's ObjectName reads sheet!RrowCcolumn, so
        ' Factor's cell is Sheet1!R3C1.
        Dim objCopy As CReferences = CReferences.FromXML(CReferences.ToXML(objRefs))
        Assert.Equal(6, objCopy.Count)
        Assert.Equal(4.0, objCopy("Periods", 0))
        Assert.Equal("high", objCopy("Scenario", 0))
        Assert.Equal("Sheet1!R3C1", objCopy.Item("Factor").Cells(0).ObjectName)
        Assert.Equal(enReferenceType.refOutput, objCopy.Item("Factor").RefType)
    End Sub

End Class
