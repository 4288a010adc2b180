Imports System.IO
Imports CalculationEngine

''' <summary>
''' Builds a small model in code, saves it in the custom format, opens it, builds the calculation
''' list, calculates, changes an input and prints the values before and after.
''' </summary>
Module Program

    Sub Main()
        Dim objSheet As New CSheet With {.Name = "Sheet1"}
        Dim objModel As New CWorkbook
        objModel.Sheets.Add(objSheet)
        objModel.FunctionsUsed.Add("SUM")

        ' R1C1 = 2 and R1C2 = 3 feed R1C3 = SUM(R1C1:R1C2), which feeds R1C4 = R1C3 * 2.
        AddCell(objSheet, 1, 1, 2.0, 3)
        AddCell(objSheet, 1, 2, 3.0, 3)
        AddCell(objSheet, 1, 3, Nothing, 4,
                New CExcelToken With {.Type = ExcelTokenType.ettRange, .CellRef = New CCellRef("Sheet1", 1, 1, 1, 2)},
                New CExcelToken With {.Type = ExcelTokenType.ettFunction, .Name = "SUM", .NumParams = 1})
        AddCell(objSheet, 1, 4, Nothing, 0,
                New CExcelToken With {.Type = ExcelTokenType.ettRange, .CellRef = New CCellRef("Sheet1", 1, 3, 1, 3)},
                New CExcelToken With {.Type = ExcelTokenType.ettValue, .Value = "2"},
                New CExcelToken With {.Type = ExcelTokenType.ettInfixFunction, .Name = "*", .NumParams = 2})

        Dim strPath As String = Path.Combine(Path.GetTempPath, "example.model")
        Using objStream As New FileStream(strPath, FileMode.Create)
            CWorkbook.ToStream(objModel, objStream, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        End Using

        CApplication.EnablePooling = False
        Dim objBook As CWorkbook = CApplication.OpenWorkbook(strPath, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        CApplication.InitCalculationList(objBook, False)
        CApplication.AdjustCalculateListFull(objBook, Nothing)
        CApplication.Calcualte(objBook, True)
        Dim objCells As CCells = objBook.Sheets("Sheet1").Cells
        Console.WriteLine("Before: R1C1={0} R1C3={1} R1C4={2}", objCells("R1C1").Value, objCells("R1C3").Value, objCells("R1C4").Value)

        objCells("R1C1").Value = 10.0
        Console.WriteLine("After:  R1C1={0} R1C3={1} R1C4={2}", objCells("R1C1").Value, objCells("R1C3").Value, objCells("R1C4").Value)
    End Sub

    ''' <summary>
    ''' Adds cell R&lt;row&gt;C&lt;col&gt;; a cell with tokens is a formula, and intDepCol names the
    ''' cell on row 1 that depends on it (0 for none).
    ''' </summary>
    Private Sub AddCell(ByVal objSheet As CSheet, ByVal intRow As Integer, ByVal intCol As Short, ByVal objValue As Object, ByVal intDepCol As Short, ParamArray objTokens() As CExcelToken)
        Dim objCell As New CCell With {.Name = "R" & intRow & "C" & intCol, .Row = intRow, .Column = intCol}
        objCell.StoredValue.ValueObject = objValue
        objCell.ExcelTokens.AddRange(objTokens)
        If objTokens.Length > 0 Then objCell.Type = enExcelTypes.xlTypeCalculated
        If intDepCol > 0 Then objCell.Deps.Add(New CCellRef("Sheet1", 1, intDepCol, 1, intDepCol))
        objSheet.Cells.Add(objCell)
    End Sub

End Module
