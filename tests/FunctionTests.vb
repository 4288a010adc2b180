Imports Xunit

Public Class FunctionTests

    ''' <summary>
    ''' Packs its values into one parameter of a single row with one column per value, so P(1, 9, 3)
    ''' is a 1x3 range and P(5) a single cell.
    ''' </summary>
    Private Shared Function P(ParamArray objValues() As Object) As CCalcParam
        Dim objParam As New CCalcParam(True) With {.NumRows = 1, .NumCols = objValues.Length}
        For Each objValue As Object In objValues
            objParam.Values.Add(New CValue(objValue))
        Next
        Return objParam
    End Function

    ''' <summary>
    ''' Looks up the named function's delegate and calls it with the parameters and Nothing as the
    ''' second argument; the "sum" call below expects a lowercase name to be found as well.
    ''' </summary>
    Private Shared Function Run(ByVal strName As String, ParamArray objParams() As CCalcParam) As Object
        Return CApplication.ExcelFunctions.GetFunctionDelegate(strName).Invoke(objParams, Nothing)
    End Function

    ''' <summary>
    ''' Infix operators come from a separate lookup and always get exactly two one-value parameters,
    ''' left then right.
    ''' </summary>
    Private Shared Function Infix(ByVal strName As String, ByVal objLeft As Object, ByVal objRight As Object) As Object
        Return CApplication.ExcelFunctions.GetInfixFunctionDelegate(strName).Invoke({P(objLeft), P(objRight)}, Nothing)
    End Function

    <Fact>
    Public Sub EverySupportedFunctionEvaluates()
        Assert.Equal(5.0, Run("MAX", P(1), P(5)))
        Assert.Equal(9.0, Run("MAX", P(1, 9, 3)))
        Assert.Equal(9.0, Run("MAX", P(1), P(5), P(9)))
        Assert.Equal(6.0, Run("sum", P(1, 2), P(3)))
        ' AVERAGE counts every value across all parameters: (2 + 4 + 6) / 3 = 4, not the mean of
        ' the parameter means 3 and 6, which would be 4.5.
        Assert.Equal(4.0, Run("AVERAGE", P(2, 4), P(6)))
        ' IF treats 0 as false and returns its third parameter.
        Assert.Equal("b", Run("IF", P(0), P("a"), P("b")))
        ' ROUND(2.5, 0) is expected to give 3, so a half rounds away from zero rather than to even
        ' as .NET's Math.Round does by default.
        Assert.Equal(3.0, Run("ROUND", P(2.5), P(0)))
        Assert.Equal(True, Run("OR", P(0, 0), P(1)))
        Assert.Equal(3.0, Run("SQRT", P(9)))
        ' MYDISCOUNT(2, 0.1) is expected to be 1 / 1.1^2 = 1 / 1.21, about 0.8264, compared to 10
        ' decimal places; a zero rate gives exactly 1.
        Assert.Equal(1 / 1.21, CDbl(Run("MYDISCOUNT", P(2), P(0.1))), 10)
        Assert.Equal(1.0, Run("MYDISCOUNT", P(2), P(0)))
        Assert.Equal(True, Run("ISNA", P("#N/A")))
        Assert.Equal(1.0, CDbl(Run("LN", P(Math.E))), 10)
        Assert.Equal(1.0, Run("EXP", P(0)))
        ' A beta distribution with both shapes 2 is symmetric, so its median lies midway between
        ' the bounds 2 and 6, at 4.
        Assert.Equal(4.0, CDbl(Run("BETAINV", P(0.5), P(2), P(2), P(2), P(6))), 3)
        ' At probability 0.5 LOGINV gives the median exp(mean), which is e for mean 1, and NORMINV
        ' gives the mean itself, 10.
        Assert.Equal(Math.E, CDbl(Run("LOGINV", P(0.5), P(1), P(1))), 6)
        Assert.Equal(10.0, CDbl(Run("NORMINV", P(0.5), P(10), P(2))), 6)
        Assert.Equal("c", Run("INDEX", P("a", "b", "c"), P(2)))
        ' RAND takes no parameters and must give a value between 0 and 1.
        Assert.InRange(CDbl(Run("RAND")), 0.0, 1.0)
        ' The largest of 1, 3, 5 not above 4 is 3, at the second position, so the second of 10,
        ' 30, 50 is returned; the lookup vector is shaped as three rows and one column.
        Assert.Equal(30.0, Run("LOOKUP", P(4), New CCalcParam(True) With {.NumRows = 3, .NumCols = 1, .Values = P(1, 3, 5).Values}, P(10, 30, 50)))
        ' The 2x2 table is filled row by row as (1, a) and (2, b); the row whose first column
        ' matches 2 gives "b" from column 2.
        Assert.Equal("b", Run("VLOOKUP", P(2), New CCalcParam(True) With {.NumRows = 2, .NumCols = 2, .Values = P(1, "a", 2, "b").Values}, P(2)))
        ' With one parameter, "-", "+" and "%" act as prefix or postfix operators: negation,
        ' identity and division by 100.
        Assert.Equal(-3.0, Run("-", P(3)))
        Assert.Equal(3.0, Run("+", P(3)))
        Assert.Equal(0.5, Run("%", P(50)))

        Assert.Equal(5.0, Infix("+", 2, 3))
        Assert.Equal(-1.0, Infix("-", 2, 3))
        Assert.Equal(6.0, Infix("*", 2, 3))
        Assert.Equal(0.5, Infix("/", 1, 2))
        ' = compares text without regard to case.
        Assert.Equal(True, Infix("=", "A", "a"))
        Assert.Equal("ab", Infix("&", "a", "b"))
        Assert.Equal(True, Infix("<", 2, 3))
        Assert.Equal(False, Infix(">", 2, 3))
        Assert.Equal(8.0, Infix("^", 2, 3))
        Assert.Equal(True, Infix("<>", 2, 3))
        ' An unknown operator throws a plain Exception when its delegate is looked up, before any
        ' call.
        Assert.Throws(Of Exception)(Function() CApplication.ExcelFunctions.GetInfixFunctionDelegate("?"))
    End Sub

    ''' <summary>
    ''' Evaluates a formula over the table R1C1:R2C3 of 11, 12, 13 / 21, 22, 23: two rows, three
    ''' columns.
    ''' </summary>
    Private Shared Function OverTable(ByVal strFunction As String, ParamArray objArgs() As CExcelToken) As Object
        Dim objBook As CWorkbook = NewBook(strFunction)
        For intRow As Integer = 1 To 2
            For intCol As Short = 1 To 3
                ' Each table cell holds row * 10 + column, so R2C3 is 23.
                AddCell(objBook, intRow, intCol, CDbl(intRow * 10 + intCol), 0, 0)
            Next
        Next
        Dim objTokens As New List(Of CExcelToken)
        objTokens.AddRange(objArgs)
        ' The argument tokens come first and the function token last, carrying the argument count,
        ' in postfix order.
        objTokens.Add(Token(ExcelTokenType.ettFunction, strFunction, objArgs.Length))
        ' The formula sits in R5C1, outside the table, with 0.0 as its stored value.
        Dim objCell As CCell = AddCell(objBook, 5, 1, 0.0, 0, 0, objTokens.ToArray)
        CWorkbook.InitWorkbook(objBook, True, False, False)
        ' The formula's result is read as the first value of what EvaluateExpression returns.
        Return CApplication.EvaluateExpression(objBook, objCell).Values(0).ValueObject
    End Function

    <Fact>
    Public Sub IndexAndLookupsReadATableThatIsNotSquare()
        Dim objTable As CExcelToken = RangeToken(1, 1, 2, 3)
        ' Row 2, column 3 gives 23, so both indexes start at 1 and rows are three columns wide.
        Assert.Equal(23.0, OverTable("INDEX", objTable, Token(ExcelTokenType.ettValue, "2"), Token(ExcelTokenType.ettValue, "3")))
        Assert.Equal(13.0, OverTable("INDEX", objTable, Token(ExcelTokenType.ettValue, "1"), Token(ExcelTokenType.ettValue, "3")))

        Assert.Equal(23.0, OverTable("VLOOKUP", Token(ExcelTokenType.ettValue, "21"), objTable, Token(ExcelTokenType.ettValue, "3")))
        ' Without a fourth argument the match is approximate: 25 falls back to 21, the last
        ' first-column key not above it, and column 2 of that row gives 22.
        Assert.Equal(22.0, OverTable("VLOOKUP", Token(ExcelTokenType.ettValue, "25"), objTable, Token(ExcelTokenType.ettValue, "2")))
        ' FALSE asks for an exact match, and no first-column key equals 25.
        Assert.Equal("#N/A", OverTable("VLOOKUP", Token(ExcelTokenType.ettValue, "25"), objTable, Token(ExcelTokenType.ettValue, "2"), Token(ExcelTokenType.ettValue, "FALSE")))
        ' 5 is below the first key, 11, so no row qualifies.
        Assert.Equal("#N/A", OverTable("VLOOKUP", Token(ExcelTokenType.ettValue, "5"), objTable, Token(ExcelTokenType.ettValue, "2")))
        ' Column 4 lies past the table's three columns.
        Assert.Equal("#N/A", OverTable("VLOOKUP", Token(ExcelTokenType.ettValue, "21"), objTable, Token(ExcelTokenType.ettValue, "4")))

        ' LOOKUP over a one-row range walks across its columns.
        Assert.Equal(22.0, OverTable("LOOKUP", Token(ExcelTokenType.ettValue, "12"), RangeToken(1, 1, 1, 3), RangeToken(2, 1, 2, 3)))
    End Sub

End Class
