Imports System.IO
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Covers saving and opening workbooks, ordering the calculation list, calculating, marking cells
''' dirty, cloning and compacting Deps.
''' </summary>
Public Class WorkbookTests

    Public Sub New()
        ' Pooling is shared state that UtilsTests also sets, so every test here starts with it
        ' off.
        CApplication.EnablePooling = False
    End Sub

    ''' <summary>
    ''' Every format must round-trip Build's model. The list holds only the formulas, with R1C3
    ''' before R1C4, which reads it, and R1C4 = (2 + 3) × 2 = 10.
    ''' </summary>
    <Theory>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatXML)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatBinary)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatXMLZipped)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatBinaryZipped)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatASBinary)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatASBinaryZipped)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatFSBinary)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatFSBinaryZipped)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatCustom)>
    <InlineData(enVBWorkbookFileFormat.enVBWBFileFormatCustomZipped)>
    Public Sub EveryFormatSavesAndOpens(ByVal intFormat As enVBWorkbookFileFormat)
        Dim objBook As CWorkbook = CApplication.OpenWorkbook(Save(Build(), intFormat), intFormat)
        Calculated(objBook)
        Assert.Equal("R1C3,R1C4", ListNames(objBook))
        Assert.Equal(2.0, Cell(objBook, "R1C1").Value)
        Assert.Equal(10.0, Cell(objBook, "R1C4").Value)
    End Sub

    <Fact>
    Public Sub RefusesABookWithUnknownFunctionsOrTypes()
        Dim objBook As CWorkbook = Build()
        ' Build already lists SUM, so only NOSUCH and OTHER are unknown; the message must end with
        ' them in order, joined by ", ".
        objBook.FunctionsUsed.AddRange({"NOSUCH", "SUM", "OTHER"})
        Dim objEx As Exception = Assert.ThrowsAny(Of Exception)(Sub() CApplication.OpenWorkbook(Save(objBook, enVBWorkbookFileFormat.enVBWBFileFormatCustom), enVBWorkbookFileFormat.enVBWBFileFormatCustom))
        Assert.EndsWith("NOSUCH, OTHER", objEx.Message)

        objBook = Build()
        ' A Version object as a stored value must make each of the three binary formats throw
        ' SerializationException, whether on save or on open.
        Cell(objBook, "R1C1").StoredValue.ValueObject = New Version(1, 0)
        For Each intFormat As enVBWorkbookFileFormat In {enVBWorkbookFileFormat.enVBWBFileFormatBinary, enVBWorkbookFileFormat.enVBWBFileFormatASBinary, enVBWorkbookFileFormat.enVBWBFileFormatFSBinary}
            Assert.Throws(Of Runtime.Serialization.SerializationException)(Sub() CApplication.OpenWorkbook(Save(objBook, intFormat), intFormat))
        Next
    End Sub

    ''' <summary>
    ''' Reverse column order: R2C10 reads only the constant R2C11, so it comes first, and each later
    ''' cell reads the one placed before it.
    ''' </summary>
    Private Const ChainOrder As String = "R2C10,R2C9,R2C8,R2C7,R2C6,R2C5,R2C4,R2C3,R2C2,R2C1"

    ''' <summary>
    ''' R2C1 = R2C2 + 1, ..., R2C10 = R2C11 + 1, R2C11 = 1: each formula comes before the one it
    ''' references until the list is ordered.
    ''' </summary>
    Private Function BuildChain() As CWorkbook
        ' Cells are added in column order, so a fresh list starts as R2C1..R2C10, each formula
        ' ahead of the one it reads: the order furthest from correct.
        Dim objBook As CWorkbook = NewBook()
        For intCol As Short = 1 To 10
            AddCell(objBook, 2, intCol, 0.0, 0, 0, RangeToken(2, intCol + 1S, 2, intCol + 1S), Token(ExcelTokenType.ettValue, "1"), Token(ExcelTokenType.ettInfixFunction, "+", 2))
        Next
        ' R2C11 is the constant 1 with no tokens, so it is not a formula and never enters the
        ' list; tracing back, R2C10 = 2 and R2C1 = 11.
        AddCell(objBook, 2, 11, 1.0, 0, 0)
        Return CWorkbook.InitWorkbook(objBook, True, False, False)
    End Function

    <Fact>
    Public Sub AForcedRebuildOfASavedListEndsAtItsLastCell()
        ' The book is saved after its list was ordered, and reopening keeps that saved order.
        Dim strPath As String = Save(Calculated(BuildChain()), enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        Dim objBook As CWorkbook = CApplication.OpenWorkbook(strPath, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        Assert.Equal(ChainOrder, ListNames(objBook))
        ' A forced rebuild discards the saved order and returns to creation order, still ending at
        ' R2C10.
        CApplication.InitCalculationList(objBook, True)
        Assert.Equal("R2C1,R2C2,R2C3,R2C4,R2C5,R2C6,R2C7,R2C8,R2C9,R2C10", ListNames(objBook))
        ' A full adjust restores the dependency order.
        CApplication.AdjustCalculateListFull(objBook, Nothing)
        Assert.Equal(ChainOrder, ListNames(objBook))
    End Sub

    <Fact>
    Public Sub TheListPutsEveryFormulaAfterItsReferences()
        Dim objBook As CWorkbook = BuildChain()
        Dim lstProgress As New List(Of String)

        CApplication.InitCalculationList(objBook, False)
        ' The callback reports cell, formula and placed counts; the first report is 11 cells, 10
        ' formulas and 10 placed.
        CApplication.AdjustCalculateListFull(objBook, Sub(lngCells, lngFormulas, lngPlaced) lstProgress.Add(lngCells & "/" & lngFormulas & "/" & lngPlaced))
        CApplication.Calcualte(objBook, True)

        Assert.Equal(ChainOrder, ListNames(objBook))
        Assert.Equal("11/10/10", lstProgress(0))
        Assert.Equal(11.0, Cell(objBook, "R2C1").Value)

        ' R2C11 = R2C1 closes a circle, which has no order.
        objBook = BuildChain()
        ' Making R2C11 read R2C1 closes a ten-step circle.
        Cell(objBook, "R2C11").Type = enExcelTypes.xlTypeCalculated
        Cell(objBook, "R2C11").ExcelTokens.Add(RangeToken(2, 1, 2, 1))
        CApplication.InitCalculationList(objBook, True)
        Dim objRun As Task = Task.Run(Sub() CApplication.AdjustCalculateListFull(objBook, Nothing))
        ' Wait(10000) returns False on a timeout without throwing, so this passes only if the
        ' adjustment fails with an exception within 10 s rather than running on.
        Assert.Throws(Of AggregateException)(Function() objRun.Wait(10000))
    End Sub

    <Fact>
    Public Sub CalculatesThroughEachEntryPoint()
        ' After opening and calculating, R1C3 = 2 + 3 = 5 and R1C4 = 5 × 2 = 10.
        Dim objBook As CWorkbook = Calculated(CApplication.OpenWorkbook(Save(Build(), enVBWorkbookFileFormat.enVBWBFileFormatCustom), enVBWorkbookFileFormat.enVBWBFileFormatCustom))
        Dim objC3 As CCell = Cell(objBook, "R1C3")
        Assert.Equal(5.0, objC3.StoredValue.ValueObject)
        Assert.Equal(10.0, Cell(objBook, "R1C4").StoredValue.ValueObject)

        ' The cached evaluation reads the inputs' current values.
        Cell(objBook, "R1C1").StoredValue.ValueObject = 4.0
        ' Writing StoredValue directly marks nothing dirty; evaluating R1C3 still reads 4 + 3 = 7
        ' but stores nothing.
        Assert.Equal(7.0, CApplication.EvaluateExpression(objBook, objC3).Values(0).ValueObject)
        ' Unforced, CalculateCell leaves the stored 5; forced, it stores 7.
        CApplication.CalculateCell(objBook, objC3, False)
        Assert.Equal(5.0, objC3.StoredValue.ValueObject)
        CApplication.CalculateCell(objBook, objC3, True)
        Assert.Equal(7.0, objC3.StoredValue.ValueObject)

        ' Calcualte evaluates only dirty cells unless forced.
        CApplication.Calcualte(objBook)
        ' R1C4 was never marked dirty, so an unforced pass keeps 10; the forced pass gives 7 × 2 =
        ' 14.
        Assert.Equal(10.0, Cell(objBook, "R1C4").StoredValue.ValueObject)
        CApplication.Calcualte(objBook, True)
        Assert.Equal(14.0, Cell(objBook, "R1C4").StoredValue.ValueObject)

        ' A function may hand back a cell: its value is taken, and the cell is left as it was.
        objBook = Build()
        Dim objSum As CExcelToken = Cell(objBook, "R1C3").ExcelTokens(1)
        ' The first evaluation, with no cached result, hands back R1C1 (2); the second, with a
        ' cached result, hands back R1C2 (3).
        objSum.FunctionDelegate = Function(objP, objC) Cell(objBook, If(objSum.CalcTreeCacheResult Is Nothing, "R1C1", "R1C2"))
        Assert.Equal(2.0, CApplication.EvaluateExpression(objBook, Cell(objBook, "R1C3")).Values(0).ValueObject)
        Assert.Equal(3.0, CApplication.EvaluateExpression(objBook, Cell(objBook, "R1C3")).Values(0).ValueObject)
        ' The returned cell's value is used without writing anything back into that cell.
        Assert.Equal(2.0, Cell(objBook, "R1C1").StoredValue.ValueObject)
    End Sub

    <Fact>
    Public Sub AChangedInputRecalculatesEveryDependent()
        Dim objBook As CWorkbook = Calculated(CApplication.OpenWorkbook(Save(Build(), enVBWorkbookFileFormat.enVBWBFileFormatCustom), enVBWorkbookFileFormat.enVBWBFileFormatCustom))
        Assert.Equal(10.0, Cell(objBook, "R1C4").Value)

        ' With calculation enabled, setting Value recalculates the dependents: R1C3 = 10 + 3 = 13
        ' and R1C4 = 26.
        Cell(objBook, "R1C1").Value = 10.0
        Assert.Equal(13.0, Cell(objBook, "R1C3").Value)
        Assert.Equal(26.0, Cell(objBook, "R1C4").Value)

        ' With calculation disabled, setting Value only marks R1C4 dirty; the unforced Calcualte
        ' then gives (20 + 3) × 2 = 46.
        CApplication.DisableCalculation = True
        Try
            Cell(objBook, "R1C1").Value = 20.0
            Assert.True(Cell(objBook, "R1C4").IsDirty)
            Assert.Equal(26.0, Cell(objBook, "R1C4").StoredValue.ValueObject)
            CApplication.Calcualte(objBook)
            Assert.Equal(46.0, Cell(objBook, "R1C4").StoredValue.ValueObject)

            ' A formula that throws leaves both flags as they were.
            Dim objSum As CExcelToken = Cell(objBook, "R1C3").ExcelTokens(1)
            Dim objSumFunction As CApplication.FunctionDelegate = objSum.FunctionDelegate
            ' CDbl("x") throws, so the forced pass fails and DisableCalculation keeps its True
            ' value.
            objSum.FunctionDelegate = Function(objP, objC) CDbl("x")
            Assert.ThrowsAny(Of Exception)(Sub() CApplication.Calcualte(objBook, True))
            Assert.True(CApplication.DisableCalculation)
            CApplication.DisableCalculation = False
            ' Once calculation is enabled again, setting Value calculates at once and the throwing
            ' delegate fails it.
            Assert.ThrowsAny(Of Exception)(Sub() Cell(objBook, "R1C1").Value = 30.0)
            objSum.FunctionDelegate = objSumFunction
            ' With the original delegate back, (40 + 3) × 2 = 86.
            Cell(objBook, "R1C1").Value = 40.0
            Assert.Equal(86.0, Cell(objBook, "R1C4").StoredValue.ValueObject)
        Finally
            ' DisableCalculation is shared, so it is reset even if an assertion fails.
            CApplication.DisableCalculation = False
        End Try
    End Sub

    ''' <summary>
    ''' R1C1=2, R1C2=3; R2C1=INDEX(R1C1:R1C2, 1), volatile, since no Deps lead to it; R2C2=R2C1*2.
    ''' </summary>
    Private Function BuildVolatile() As CWorkbook
        Dim objBook As CWorkbook = NewBook("INDEX")
        AddCell(objBook, 1, 1, 2.0, 0, 0)
        AddCell(objBook, 1, 2, 3.0, 0, 0)
        ' This cell evaluates to R1C2's value: R2C2 = 3 × 2 = 6 after the first calculation. Only
        ' R2C1 carries Deps, pointing at R2C2.
        AddCell(objBook, 2, 1, 0.0, 2, 2, RangeToken(1, 1, 1, 2), Token(ExcelTokenType.ettValue, "1"), Token(ExcelTokenType.ettFunction, "INDEX", 2)).IsVolatile = True
        AddCell(objBook, 2, 2, 0.0, 0, 0, RangeToken(2, 1, 2, 1), Token(ExcelTokenType.ettValue, "2"), Token(ExcelTokenType.ettInfixFunction, "*", 2))
        Return Calculated(CWorkbook.InitWorkbook(objBook, True, False, False))
    End Function

    <Fact>
    Public Sub VolatileCellsAndTheirDependentsRecalculate()
        Dim objBook As CWorkbook = BuildVolatile()
        Assert.Equal(6.0, Cell(objBook, "R2C2").Value)

        ' R1C2 has no Deps, so setting it leaves R2C1 alone until R2C1 is calculated directly,
        ' which gives 7.
        Cell(objBook, "R1C2").Value = 7.0
        CApplication.CalculateCell(objBook, Cell(objBook, "R2C1"), False)
        Assert.Equal(7.0, Cell(objBook, "R2C1").Value)
        ' Without the True argument, the mark and list pass leave R2C2 at 6; with it, R2C2 is
        ' recalculated to 7 × 2 = 14.
        CApplication.MarkCellAndDepsAsDirty(objBook, Cell(objBook, "R1C2"))
        CApplication.CalculateList(objBook)
        Assert.Equal(6.0, Cell(objBook, "R2C2").Value)
        CApplication.MarkCellAndDepsAsDirty(objBook, Cell(objBook, "R1C2"), True)
        CApplication.CalculateList(objBook)
        Assert.Equal(14.0, Cell(objBook, "R2C2").Value)
    End Sub

    <Fact>
    Public Sub ACloneIsIndependentAndKeepsItsListAndVolatileCells()
        Dim objBook As CWorkbook = BuildVolatile()
        ' The clone must carry the same ordered calculation list.
        Dim objClone As CWorkbook = CType(objBook.Clone, CWorkbook)
        Assert.Equal(ListNames(objBook), ListNames(objClone))

        ' Changing the clone's R1C2 and recalculating its R2C1 gives 7 there, while the original
        ' keeps R1C2 = 3.
        Cell(objClone, "R1C2").Value = 7.0
        CApplication.CalculateCell(objClone, Cell(objClone, "R2C1"), False)
        Assert.Equal(7.0, Cell(objClone, "R2C1").Value)
        Assert.Equal(3.0, Cell(objBook, "R1C2").Value)
        ' Recalculating the original's volatile cell still gives 3, so the clone shares no cell
        ' values with it.
        CApplication.CalculateCell(objBook, Cell(objBook, "R2C1"), False)
        Assert.Equal(3.0, Cell(objBook, "R2C1").Value)
    End Sub

    <Fact>
    Public Sub CompactMergesAdjacentDeps()
        Dim objBook As CWorkbook = Build()
        ' Build already gave R1C1 a Deps entry for R1C3.
        Dim objDeps As CCellRefs = Cell(objBook, "R1C1").Deps
        objDeps.Add(New CCellRef("Sheet1", 1, 4, 1, 4))
        objDeps.Add(New CCellRef("Sheet1", 2, 3, 2, 4))
        ' R1C3, R1C4 and R2C3:R2C4 together fill the rectangle R1C3:R2C4, so Compact merges them
        ' into one sheet-qualified reference.
        objBook.Compact()
        Assert.Equal({"Sheet1!R1C3:R2C4"}, objDeps.Select(Function(objRef) objRef.ObjectName))
    End Sub

End Class
