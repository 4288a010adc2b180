Imports System.IO
Imports NPOI.XSSF.UserModel
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the models of the tests in code, on one sheet, Sheet1, with cells keyed "R&lt;row&gt;C&lt;col&gt;".
''' </summary>
Friend Module TestModel

    Function Token(ByVal intType As ExcelTokenType, ByVal strName As String, Optional ByVal intParams As Integer = 0) As CExcelToken
        Return New CExcelToken With {.Type = intType, .Name = strName, .Value = strName, .NumParams = intParams}
    End Function

    Function RangeToken(ByVal intRow1 As Integer, ByVal intCol1 As Short, ByVal intRow2 As Integer, ByVal intCol2 As Short) As CExcelToken
        Return New CExcelToken With {.Type = ExcelTokenType.ettRange, .CellRef = New CCellRef("Sheet1", intRow1, intCol1, intRow2, intCol2)}
    End Function

    Function NewBook(ParamArray strFunctions() As String) As CWorkbook
        Dim objBook As New CWorkbook
        objBook.Sheets.Add(New CSheet With {.Name = "Sheet1"})
        objBook.FunctionsUsed.AddRange(strFunctions)
        Return objBook
    End Function

    ''' <summary>
    ''' A cell with tokens is a formula; intDepRow and intDepCol name the one cell that depends on
    ''' it, if any.
    ''' </summary>
    Function AddCell(ByVal objBook As CWorkbook, ByVal intRow As Integer, ByVal intCol As Short, ByVal objValue As Object, ByVal intDepRow As Integer, ByVal intDepCol As Short, ParamArray objTokens() As CExcelToken) As CCell
        Dim objCell As New CCell With {.Name = "R" & intRow & "C" & intCol, .Row = intRow, .Column = intCol}
        objCell.StoredValue.ValueObject = objValue
        If objTokens.Length > 0 Then objCell.Type = enExcelTypes.xlTypeCalculated
        objCell.ExcelTokens.AddRange(objTokens)
        If intDepRow > 0 Then objCell.Deps.Add(New CCellRef("Sheet1", intDepRow, intDepCol, intDepRow, intDepCol))
        objBook.Sheets("Sheet1").Cells.Add(objCell)
        Return objCell
    End Function

    ''' <summary>
    ''' R1C1=2, R1C2=3, R1C3=SUM(R1C1:R1C2), R1C4=R1C3*2, initialised as an opened book is.
    ''' </summary>
    Function Build() As CWorkbook
        Dim objBook As CWorkbook = NewBook("SUM")
        AddCell(objBook, 1, 1, 2.0, 1, 3)
        AddCell(objBook, 1, 2, 3.0, 1, 3)
        AddCell(objBook, 1, 3, 0.0, 1, 4, RangeToken(1, 1, 1, 2), Token(ExcelTokenType.ettFunction, "SUM", 1))
        AddCell(objBook, 1, 4, 0.0, 0, 0, RangeToken(1, 3, 1, 3), Token(ExcelTokenType.ettValue, "2"), Token(ExcelTokenType.ettInfixFunction, "*", 2))
        Return CWorkbook.InitWorkbook(objBook, True, False, False)
    End Function

    ''' <summary>
    ''' Saves the book to a new temporary file and returns its path.
    ''' </summary>
    Function Save(ByVal objBook As CWorkbook, ByVal intFormat As enVBWorkbookFileFormat) As String
        Dim strPath As String = Path.GetTempFileName
        Using objStream As New FileStream(strPath, FileMode.Create)
            CWorkbook.ToStream(objBook, objStream, intFormat)
        End Using
        Return strPath
    End Function

    ''' <summary>
    ''' Builds the calculation list and calculates every formula.
    ''' </summary>
    Function Calculated(ByVal objBook As CWorkbook) As CWorkbook
        CApplication.InitCalculationList(objBook, False)
        CApplication.AdjustCalculateListFull(objBook, Nothing)
        CApplication.Calcualte(objBook, True)
        Return objBook
    End Function

    ''' <summary>
    ''' Writes a new .xlsx, Sheet1: A1=2, A2=0.1, A3=mydiscount(A1,A2), A4=A1*10 and
    ''' A5=mydiscount(A1), with the values a spreadsheet program would have saved, and returns its
    ''' path.
    ''' </summary>
    Function WriteSpreadsheet() As String
        Dim objBook As New XSSFWorkbook
        Dim objSheet As NPOI.SS.UserModel.ISheet = objBook.CreateSheet("Sheet1")
        Dim strFormulas() As String = {Nothing, Nothing, "mydiscount(A1,A2)", "A1*10", "mydiscount(A1)"}
        Dim dblValues() As Double = {2, 0.1, 1 / 1.21, 20, 0}
        For intRow As Integer = 0 To 4
            Dim objCell As NPOI.SS.UserModel.ICell = objSheet.CreateRow(intRow).CreateCell(0)
            If strFormulas(intRow) IsNot Nothing Then objCell.SetCellFormula(strFormulas(intRow))
            objCell.SetCellValue(dblValues(intRow))
        Next
        Dim strPath As String = Path.GetTempFileName & ".xlsx"
        Using objStream As New FileStream(strPath, FileMode.Create)
            objBook.Write(objStream)
        End Using
        Return strPath
    End Function

    Function Cell(ByVal objBook As CWorkbook, ByVal strName As String) As CCell
        Return objBook.Sheets("Sheet1").Cells(strName)
    End Function

    ''' <summary>
    ''' The names of the calculation list, in order; a list that does not end within 100 cells
    ''' gives the text "cycle".
    ''' </summary>
    Function ListNames(ByVal objBook As CWorkbook) As String
        Dim strNames As String = ""
        Dim objCell As CCell = objBook.FirstCalcListCell.NextCalcListCell
        For intI As Integer = 1 To 100
            If objCell Is Nothing Then Return strNames
            strNames = CUtils.AppendArg(strNames, objCell.Name, ",")
            objCell = objCell.NextCalcListCell
        Next
        Return "cycle"
    End Function

End Module
