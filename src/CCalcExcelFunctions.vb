''' <summary>
''' Maps spreadsheet function names and infix operators to handlers that share the
''' CApplication.FunctionDelegate shape, each taking an array of CCalcParam plus the calling cell
''' and returning a plain Object. Callers can test a name with IsFunctionAvailable or
''' IsVolatileFunction, then get a handler from GetFunctionDelegate for prefix and unary use or from
''' GetInfixFunctionDelegate for binary operators. Scalar handlers read only the first value of each
''' param, while SUM, AVERAGE, MAX and OR walk every value, and the lookup and INDEX handlers index
''' into a range's flat value list. Many handlers answer a wrong param count or out-of-range input
''' with a fallback such as 0, "" or "#N/A" rather than an exception. Apart from the name
''' collections filled in the constructor, the only state is the Random generator behind RAND.
''' </summary>
Public NotInheritable Class CCalcExcelFunctions
    ''' <summary>
    ''' Each name is stored as its own key, so the checks below go through Contains on the key; only
    ''' the constructor fills these collections.
    ''' </summary>
    Private m_objSupportedFunctions As New Collection
    ''' <summary>
    ''' Read only by IsVolatileFunction; INDIRECT appears here but not in the supported list, so it
    ''' reports volatile while IsFunctionAvailable says False.
    ''' </summary>
    Private m_objVolatileFunctions As New Collection

    'random number generator used for RAND() function
    Private m_randomGenerator As New Random

    Public Sub New()
        'initialize supported functions
        Dim strSupported As String() = Split("MAX,SUM,AVERAGE,IF,ROUND,OR,SQRT,MYDISCOUNT,ISNA,LN,EXP,BETAINV,LOGINV,NORMINV,INDEX,RAND,LOOKUP,VLOOKUP,-,+,%,<>", ",")
        Dim strVal As String
        For Each strVal In strSupported
            ' Add with a key throws when that key is already present, so a name listed twice here
            ' or in the volatile list would make construction fail.
            m_objSupportedFunctions.Add(strVal, strVal)
        Next

        'initialize volatile functions
        Dim strVolatile As String() = Split("INDIRECT,INDEX,RAND", ",")
        For Each strVal In strVolatile
            m_objVolatileFunctions.Add(strVal, strVal)
        Next

    End Sub


    ''' <summary>
    ''' The name is checked as given, while GetFunctionDelegate upper-cases it before matching.
    ''' </summary>
    Public Function IsFunctionAvailable(ByVal strFuncName As String) As Boolean
        Return (m_objSupportedFunctions.Contains(strFuncName))
    End Function

    Public Function IsVolatileFunction(ByVal strFuncName As String) As Boolean
        If m_objVolatileFunctions.Contains(strFuncName) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Any name without a case here, known or not, gets Excel_Identity, which returns the first
    ''' param's first value as a number, so an unknown name passes its argument through instead of
    ''' failing.
    ''' </summary>
    Public Function GetFunctionDelegate(ByVal strFuncName As String) As CApplication.FunctionDelegate
        Select Case UCase(strFuncName)
            Case "MAX" : Return AddressOf Excel_Max
            Case "SUM" : Return AddressOf Excel_Sum
            Case "AVERAGE" : Return AddressOf Excel_Average
            Case "IF" : Return AddressOf Excel_If
            Case "ROUND" : Return AddressOf Excel_Round
            Case "OR" : Return AddressOf Excel_Or
            Case "SQRT" : Return AddressOf Excel_Sqrt
            Case "MYDISCOUNT" : Return AddressOf Excel_Discount
            Case "ISNA" : Return AddressOf Excel_IsNA
            Case "LN" : Return AddressOf Excel_Ln
            Case "EXP" : Return AddressOf Excel_Exp
            Case "BETAINV" : Return AddressOf Excel_BetaInv
            Case "LOGINV" : Return AddressOf Excel_LogNormInv
            Case "NORMINV" : Return AddressOf Excel_NormInv
            Case "INDEX" : Return AddressOf Excel_Index
            Case "RAND" : Return AddressOf Excel_Random
            Case "LOOKUP" : Return AddressOf Excel_Lookup
            Case "VLOOKUP" : Return AddressOf Excel_VLookup
            ' In prefix position "-" and "+" are the unary forms; the binary forms come from
            ' GetInfixFunctionDelegate.
            Case "-" : Return AddressOf Excel_Negation
            Case "+" : Return AddressOf Excel_Identity
            Case "%" : Return AddressOf Excel_Percent
            Case Else : Return AddressOf Excel_Identity
        End Select
    End Function

    ''' <summary>
    ''' Matching is exact with no upper-casing, which suits symbol names; unlike the prefix lookup,
    ''' an unknown operator throws instead of falling back.
    ''' </summary>
    Public Function GetInfixFunctionDelegate(ByVal strFuncName As String) As CApplication.FunctionDelegate
        Select Case strFuncName
            Case "+" : Return AddressOf Excel_Add
            Case "-" : Return AddressOf Excel_Subtract
            Case "*" : Return AddressOf Excel_Multiply
            Case "/" : Return AddressOf Excel_Divide
            Case "=" : Return AddressOf Excel_Equality
            Case "&" : Return AddressOf Excel_Concat
            Case "<" : Return AddressOf Excel_LessThan
            Case ">" : Return AddressOf Excel_GreaterThan
            Case "^" : Return AddressOf Excel_Power
            Case "<>" : Return AddressOf Excel_NotEqual
            Case Else : Throw New Exception("Infix function " & strFuncName & " is not implemented in the calculation engine.")
        End Select
    End Function

#Region "Utility functions"

    ''' <summary>
    ''' Booleans pass through and numbers give True when non-zero, so 0 gives False and 2.5 gives
    ''' True; text also goes through CBool, so "True" or "false" parse, while text CBool rejects,
    ''' such as "abc", yields DefaultValue.
    ''' </summary>
    Private Function ForceBool(ByVal obj As Object, ByVal DefaultValue As Boolean) As Boolean
        If TypeOf obj Is Boolean Then
            Return CBool(obj)
        ElseIf IsNumeric(obj) Then
            Return CBool(obj)
        Else
            Try
                Return CBool(obj)
            Catch ex As Exception
                Return DefaultValue
            End Try
        End If
    End Function


    ''' <summary>
    ''' The range check before CInt avoids an OverflowException for numbers such as 3E10 by
    ''' returning DefaultValue; CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Private Function ForceInt(ByVal obj As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        If TypeOf obj Is Integer Then
            Return CInt(obj)
        ElseIf IsNumeric(obj) Then
            If CDbl(obj) <= Integer.MaxValue AndAlso CDbl(obj) >= Integer.MinValue Then
                Return CInt(obj)
            Else
                Return DefaultValue
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' Like the other binary handlers here, only the first value of each param is read, so a range
    ''' operand contributes just its first cell; the comparison uses ValueDouble, whereas
    ''' Excel_Equality compares text.
    ''' </summary>
    Public Function Excel_NotEqual(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        Return objFirstParam.Values(0).ValueDouble <> objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_Power(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        ' VB ^ on doubles does not throw: 0 ^ -1 gives Infinity and a negative base with a
        ' fractional exponent gives NaN.
        Return objFirstParam.Values(0).ValueDouble ^ objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_GreaterThan(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        Return objFirstParam.Values(0).ValueDouble > objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_LessThan(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        Return objFirstParam.Values(0).ValueDouble < objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_Concat(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        ' Each side becomes text with "" as the fallback, so the result is a string even when both
        ' operands are numbers.
        Return CUtils.ForceString(objFirstParam.Values(0).ValueObject, "") & CUtils.ForceString(objSecondParam.Values(0).ValueObject, "")
    End Function

    Public Function Excel_Equality(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        ' Comparing lower-cased text makes "ABC" equal "abc"; numbers are compared by their text
        ' forms here, not by ValueDouble.
        Return CUtils.ForceString(objFirstParam.Values(0).ValueObject, "").ToLower = CUtils.ForceString(objSecondParam.Values(0).ValueObject, "").ToLower
    End Function

    Public Function Excel_Multiply(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        Return objFirstParam.Values(0).ValueDouble * objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_Divide(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        ' A zero divisor does not throw: 1 / 0 gives Infinity and 0 / 0 gives NaN.
        Return objFirstParam.Values(0).ValueDouble / objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_Add(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        Return objFirstParam.Values(0).ValueDouble + objSecondParam.Values(0).ValueDouble
    End Function

    Public Function Excel_Subtract(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        Dim objSecondParam As CCalcParam = objParams(1)
        Return objFirstParam.Values(0).ValueDouble - objSecondParam.Values(0).ValueDouble
    End Function

#End Region

#Region "Excel functions"

    ''' <summary>
    ''' One generator lives with the instance and is reused, so successive calls continue a single
    ''' sequence of values in [0, 1); objParams is ignored.
    ''' </summary>
    Public Function Excel_Random(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Return m_randomGenerator.NextDouble
    End Function

    Public Function Excel_Percent(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        ' For example, 50 gives 0.5.
        Return objParams(0).Values(0).ValueDouble / 100.0
    End Function

    Public Function Excel_Identity(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        ' Serves as unary plus and as the fallback for unmatched names, returning the number form
        ' even when the value was text.
        Return objParams(0).Values(0).ValueDouble
    End Function

    Public Function Excel_Negation(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objFirstParam As CCalcParam = objParams(0)
        ' For example, 3 gives -3; only the first value is read.
        Return (-1.0 * objFirstParam.Values(0).ValueDouble)
    End Function

    ''' <summary>
    ''' The largest of every value of every param, so a range contributes all of its cells. With no
    ''' values the result is 0.
    ''' </summary>
    Public Function Excel_Max(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        ' Starting at negative infinity lets the first value win, and the final check turns an
        ' untouched start into the documented 0.
        Dim dblMax As Double = Double.NegativeInfinity
        For Each objParam As CCalcParam In objParams
            For Each objValue As CValue In objParam.Values
                dblMax = Math.Max(dblMax, objValue.ValueDouble)
            Next
        Next
        Return If(Double.IsNegativeInfinity(dblMax), 0.0, dblMax)
    End Function

    ''' <summary>
    ''' Needs exactly three params, else "#N/A". An exact text match ends the search at once;
    ''' otherwise the result comes from the largest numeric entry strictly between 0 and the sought
    ''' value. Seeking 25 in 10, 20, 30 takes 10, then 20, rejects 30, and returns the return
    ''' array's second value.
    ''' </summary>
    Public Function Excel_Lookup(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim LookupValue As CCalcParam
        Dim LookupArray As CCalcParam
        Dim ReturnArray As CCalcParam
        Dim intEndIndex As Integer
        Dim blnIsLookupRows As Boolean
        Dim intIndex As Integer
        Dim i As Integer
        ' "#N/A" is both the not-found result that Excel_IsNA tests for and the marker the final
        ' check reads.
        Dim objReturnValue As Object = "#N/A"
        Dim dblNumericLookupValue As Double
        ' With 0 as the starting best, entries at or below 0 can never become approximate matches.
        Dim dblPreviousNumericLookup As Double = 0.0
        Dim blnFoundPartialNumericMatch As Boolean = False
        Dim dblReturnValue As Double = 0.0

        If objParams.Length = 3 Then
            LookupValue = objParams(0)
            LookupArray = objParams(1)
            ReturnArray = objParams(2)

            'determine end index, direction based on lookup array dimensions
            If LookupArray.NumRows > 1 Then
                intEndIndex = LookupArray.NumRows
                blnIsLookupRows = True
            Else
                intEndIndex = LookupArray.NumCols
                blnIsLookupRows = False
            End If

            For i = 0 To intEndIndex - 1
                ' Values run row by row, so the first cell of row i sits at i * NumCols, for
                ' example row index 2 of a three-column range at 6; with zero columns it falls
                ' back to i.
                If blnIsLookupRows And LookupArray.NumCols > 0 Then
                    intIndex = i * LookupArray.NumCols
                Else
                    intIndex = i
                End If
                ' The exact test compares text forms, so a number and the same digits stored as
                ' text match each other.
                If CStr(LookupArray.Values(intIndex).ValueObject) = CStr(LookupValue.Values(0).ValueObject) Then
                    ' Clearing the flag stops an earlier approximate hit from replacing this exact
                    ' result in the final check, even when the matched cell itself holds "#N/A".
                    blnFoundPartialNumericMatch = False
                    ' i indexes ReturnArray's flat value list directly, whatever that range's
                    ' shape.
                    objReturnValue = ReturnArray.Values(i).ValueObject
                    Exit For
                ElseIf IsNumeric(LookupArray.Values(intIndex).ValueObject) AndAlso _
                       IsNumeric(LookupValue.Values(0).ValueObject) Then
                    dblNumericLookupValue = LookupArray.Values(intIndex).ValueDouble
                    ' Each candidate must beat the best so far, so the result is the largest
                    ' qualifying entry whatever the order; 20 still wins over a later 15.
                    If dblNumericLookupValue > dblPreviousNumericLookup AndAlso _
                       dblNumericLookupValue < LookupValue.Values(0).ValueDouble Then
                        dblPreviousNumericLookup = dblNumericLookupValue
                        dblReturnValue = ReturnArray.Values(i).ValueDouble
                        blnFoundPartialNumericMatch = True
                    End If
                End If
            Next
        End If

        'check for numeric match
        If blnFoundPartialNumericMatch AndAlso CStr(objReturnValue) = "#N/A" Then
            objReturnValue = dblReturnValue
        End If

        Return objReturnValue
    End Function

    ''' <summary>
    ''' Takes a value, a table range, a 1-based column index and an optional range_lookup, and
    ''' gives "#N/A" for any other param count or a column outside the table. The table's first
    ''' column is searched: an exact string match wins at once. Otherwise, unless range_lookup is
    ''' False, the row of the largest numeric entry strictly between 0 and the sought value is
    ''' taken, as in LOOKUP. The table's values run row by row.
    ''' </summary>
    Public Function Excel_VLookup(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim LookupValue As CCalcParam
        Dim TableArray As CCalcParam
        Dim intCol As Integer
        Dim blnRangeLookup As Boolean = True
        Dim intIndex As Integer
        Dim objReturnValue As Object = "#N/A"
        Dim dblNumericLookupValue As Double
        Dim dblPreviousNumericLookup As Double = 0.0

        If objParams.Length = 3 OrElse objParams.Length = 4 Then
            LookupValue = objParams(0)
            TableArray = objParams(1)
            ' A column number that cannot be read becomes 0 and is then rejected by the column
            ' check as "#N/A".
            intCol = CUtils.ForceInt(objParams(2).Values(0).ValueDouble, 0)
            ' range_lookup defaults to True, and a value ForceBool cannot read also keeps it True.
            If objParams.Length = 4 Then blnRangeLookup = ForceBool(objParams(3).Values(0).ValueObject, True)
            ' The column is checked before any row is read, so an out-of-range column returns
            ' "#N/A" without searching.
            If intCol < 1 OrElse intCol > TableArray.NumCols Then Return objReturnValue

            For i As Integer = 0 To TableArray.NumRows - 1
                ' Adding intCol - 1 to the row start picks the requested column; row index 1 of a
                ' three-column table, column 2, is index 4.
                intIndex = i * TableArray.NumCols
                If CStr(TableArray.Values(intIndex).ValueObject) = CStr(LookupValue.Values(0).ValueObject) Then
                    ' An exact match returns at once, so it beats any approximate candidate found
                    ' earlier in the scan.
                    Return TableArray.Values(intIndex + intCol - 1).ValueObject
                ElseIf blnRangeLookup AndAlso IsNumeric(TableArray.Values(intIndex).ValueObject) AndAlso _
                       IsNumeric(LookupValue.Values(0).ValueObject) Then
                    dblNumericLookupValue = TableArray.Values(intIndex).ValueDouble
                    ' Same largest-below rule as in Excel_Lookup with 0 as the floor; when
                    ' range_lookup is False this branch is skipped and only exact matches count.
                    If dblNumericLookupValue > dblPreviousNumericLookup AndAlso _
                       dblNumericLookupValue < LookupValue.Values(0).ValueDouble Then
                        dblPreviousNumericLookup = dblNumericLookupValue
                        objReturnValue = TableArray.Values(intIndex + intCol - 1).ValueObject
                    End If
                End If
            Next
        End If

        Return objReturnValue
    End Function

    ''' <summary>
    ''' Every value of every param is added, so a three-cell range plus 5 adds four values; no
    ''' params give 0.
    ''' </summary>
    Public Function Excel_Sum(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim ThisParam As CCalcParam
        Dim dblSum As Double = 0

        For Each ThisParam In objParams
            For Each objValue As CValue In ThisParam.Values
                dblSum += objValue.ValueDouble
            Next

        Next

        Return dblSum

    End Function

    ''' <summary>
    ''' The divisor counts every value read, so 2, 4 and 6 give 12 / 3 = 4; with no values the count
    ''' guard returns 0 instead of the NaN from 0 / 0.
    ''' </summary>
    Public Function Excel_Average(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim ThisParam As CCalcParam
        Dim dblSum As Double = 0
        Dim dblAvg As Double = 0
        Dim intValueCount As Integer = 0

        For Each ThisParam In objParams
            For Each objValue As CValue In ThisParam.Values
                dblSum += objValue.ValueDouble
                intValueCount += 1
            Next

        Next

        If intValueCount > 0 Then
            dblAvg = dblSum / intValueCount
        End If

        Return dblAvg

    End Function

    ''' <summary>
    ''' The condition goes through ForceBool with False as fallback, so unreadable text such as
    ''' "abc" picks the false branch; with two params a false condition yields the text "FALSE".
    ''' </summary>
    Public Function Excel_If(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object

        Dim objConditionParam As CCalcParam
        Dim objTrueParam As CCalcParam
        Dim objFalseParam As CCalcParam
        ' This "" is the result for any param count other than two or three.
        Dim obj As Object = ""

        If objParams.Length = 3 Then
            objConditionParam = objParams(0)
            objTrueParam = objParams(1)
            objFalseParam = objParams(2)
            If ForceBool(objConditionParam.Values(0).ValueObject, False) Then
                obj = objTrueParam.Values(0).ValueObject
            Else
                obj = objFalseParam.Values(0).ValueObject
            End If
        ElseIf objParams.Length = 2 Then
            objConditionParam = objParams(0)
            objTrueParam = objParams(1)
            If ForceBool(objConditionParam.Values(0).ValueObject, False) Then
                obj = objTrueParam.Values(0).ValueObject
            Else
                obj = "FALSE"
            End If
        End If

        Return obj

    End Function

    Public Function Excel_Round(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim dblNumber As Double
        Dim objNumDigits As CCalcParam
        Dim intNumDigits As Integer
        Dim dblResult As Double = 0


        ' Only the two-param form computes; any other count returns 0.
        If objParams.Length = 2 Then
            dblNumber = objParams(0).Values(0).ValueDouble
            objNumDigits = objParams(1)
            ' Digits go through the private ForceInt, so 1.5 digits become 2 and an unreadable
            ' count becomes 0.
            intNumDigits = ForceInt(objNumDigits.Values(0).ValueDouble)
            ' Math.Round accepts only 0 to 15 digits and throws outside that range, so such counts
            ' return 0; negative digits are not supported.
            If intNumDigits > 15 OrElse intNumDigits < 0 Then
                dblResult = 0
            Else
                ' AwayFromZero sends halves outward, so 2.5 gives 3 and -2.5 gives -3, where
                ' banker's rounding would give 2 and -2.
                dblResult = System.Math.Round(dblNumber, intNumDigits, MidpointRounding.AwayFromZero)
            End If
        End If

        Return dblResult

    End Function

    Public Function Excel_Or(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objParam As CCalcParam
        Dim objValue As CValue
        Dim blnFlag As Boolean = False

        For Each objParam In objParams
            For Each objValue In objParam.Values
                ' Each value is tested as a number, so any non-zero value makes the result True;
                ' no params or all zeros give False.
                If ForceBool(objValue.ValueDouble, False) Then
                    blnFlag = True
                    ' Exit For leaves only the inner loop; the outer loop keeps going but cannot
                    ' undo the True.
                    Exit For
                End If
            Next
        Next

        Return blnFlag

    End Function

    Public Function Excel_Sqrt(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        ' A negative argument gives NaN from Math.Sqrt rather than an error.
        Return Math.Sqrt(objParams(0).Values(0).ValueDouble)
    End Function

    ''' <summary>
    ''' Result is (1/(1+rate))^periods, with periods rounded to an integer. For example, 2 periods
    ''' at 0.1 give 1/1.21 ≈ 0.8264, and a zero rate gives 1. A rate of -1 or a param count other
    ''' than two returns 0.
    ''' </summary>
    Public Function Excel_Discount(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objParamNumPeriods As CCalcParam
        Dim objParamDiscountRate As CCalcParam
        Dim intNumPeriods As Integer
        Dim dblDiscountRate As Double
        Dim dblDiscountFactor As Double = 0
        If objParams.Length = 2 Then
            objParamNumPeriods = objParams(0)
            objParamDiscountRate = objParams(1)
            ' ForceInt rounds halves to even, so 2.5 periods become 2 and 3.5 become 4; negative
            ' periods give factors above 1, so -1 period at 0.1 gives 1.1.
            intNumPeriods = ForceInt(objParamNumPeriods.Values(0).ValueDouble)
            dblDiscountRate = objParamDiscountRate.Values(0).ValueDouble
            ' This guard keeps 1 / (1 + rate) from dividing by zero when the rate is -1.
            If 1 + dblDiscountRate <> 0 Then
                dblDiscountFactor = (1 / (1 + dblDiscountRate)) ^ intNumPeriods
            End If
        End If

        Return dblDiscountFactor
    End Function

    Public Function Excel_IsNA(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim blnFlag As Boolean = False

        ' Matches the exact text "#N/A" that the lookup handlers produce; any other value gives
        ' False.
        If CUtils.ForceString(objParams(0).Values(0).ValueObject, "") = "#N/A" Then
            blnFlag = True
        End If

        Return blnFlag
    End Function


    Public Function Excel_Ln(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim dblValue As Double = 0

        ' Math.Log gives -Infinity for 0 and NaN for a negative argument; the check below turns
        ' the infinity into NaN too, so both invalid cases end as NaN.
        dblValue = Math.Log(objParams(0).Values(0).ValueDouble)

        If Double.IsInfinity(dblValue) Then
            dblValue = Double.NaN
        End If
        Return dblValue
    End Function

    Public Function Excel_Exp(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim dblValue As Double = 0

        ' Arguments above about 709.78 overflow to Infinity, which becomes NaN below; large
        ' negative arguments underflow to 0 and are returned as is.
        dblValue = Math.Exp(objParams(0).Values(0).ValueDouble)

        If Double.IsInfinity(dblValue) Then
            dblValue = Double.NaN
        End If
        Return dblValue
    End Function

    ''' <summary>
    ''' The three-param form takes a 1-based row and column; a range's values run row by row, so
    ''' the stride is NumCols: row 2, column 3 with 3 columns gives index 5. The two-param form
    ''' uses the number directly as a 0-based index. An out-of-range index returns "".
    ''' </summary>
    Public Function Excel_Index(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim objParamArray As CCalcParam
        Dim intRow As Integer
        Dim intCol As Integer
        ' This "" is also the result for any param count other than two or three.
        Dim obj As Object = ""
        Dim intIndex As Integer

        If objParams.Length = 3 Then
            objParamArray = objParams(0)
            ' Row and column go through CUtils.ForceInt with 0 as the fallback.
            intRow = CUtils.ForceInt(objParams(1).Values(0).ValueDouble, 0)
            intCol = CUtils.ForceInt(objParams(2).Values(0).ValueDouble, 0)
            intIndex = (intRow - 1) * objParamArray.NumCols + (intCol - 1)
            ' Bounds are checked against the flat value count, not against NumRows or NumCols.
            If intIndex < 0 OrElse intIndex >= objParamArray.Values.Count Then
                obj = ""
            Else
                obj = objParamArray.Values(intIndex).ValueObject
            End If
        ElseIf objParams.Length = 2 Then
            objParamArray = objParams(0)
            intIndex = CUtils.ForceInt(objParams(1).Values(0).ValueDouble, 0)
            If intIndex < 0 OrElse intIndex >= objParamArray.Values.Count Then
                obj = ""
            Else
                obj = objParamArray.Values(intIndex).ValueObject
            End If
        End If


        Return obj

    End Function

    ''' <summary>
    ''' Returns 0 for alpha or beta at or below 0, or for a probability outside [0, 1]. With more
    ''' than three params, params 3 and 4 are read as the bounds; an upper bound left out is 1.
    ''' </summary>
    Public Function Excel_BetaInv(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim dblProb As Double
        Dim dblAlpha As Double
        Dim dblBeta As Double
        Dim dblA As Double
        Dim dblB As Double
        Dim dblResult As Double = 0

        If objParams.Length >= 3 Then
            dblProb = objParams(0).Values(0).ValueDouble
            dblAlpha = objParams(1).Values(0).ValueDouble
            dblBeta = objParams(2).Values(0).ValueDouble
            ' Both ends of the probability range, 0 and 1, count as valid.
            If Not (dblAlpha <= 0 OrElse dblBeta <= 0 OrElse dblProb < 0 OrElse dblProb > 1) Then
                If objParams.Length > 3 Then
                    dblA = objParams(3).Values(0).ValueDouble
                    ' If() evaluates only the chosen branch, so objParams(4) is read only when it
                    ' exists.
                    dblB = If(objParams.Length > 4, objParams(4).Values(0).ValueDouble, 1)
                    dblResult = CalculationEngine.CStats.InvBeta(dblProb, dblAlpha, dblBeta, dblA, dblB)
                Else
                    ' With exactly three params the overload without bounds is used.
                    dblResult = CalculationEngine.CStats.InvBeta(dblProb, dblAlpha, dblBeta)
                End If
            End If
        End If

        Return dblResult

    End Function

    ''' <summary>
    ''' Needs exactly three params; a probability outside [0, 1] or a standard deviation at or below
    ''' 0 returns 0, while the endpoints 0 and 1 are passed on to InvNorm.
    ''' </summary>
    Public Function Excel_NormInv(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim dblProb As Double
        Dim dblMean As Double
        Dim dblStdDev As Double
        Dim dblResult As Double = 0
        If objParams.Length = 3 Then
            dblProb = objParams(0).Values(0).ValueDouble
            dblMean = objParams(1).Values(0).ValueDouble
            dblStdDev = objParams(2).Values(0).ValueDouble
            ' Or evaluates every operand, which is harmless here since each is a plain comparison.
            If Not (dblProb < 0 Or dblProb > 1 Or dblStdDev <= 0) Then
                dblResult = CalculationEngine.CStats.InvNorm(dblProb, dblMean, dblStdDev)
            End If
        End If

        Return dblResult

    End Function

    ''' <summary>
    ''' Applies the same param-count and range checks as Excel_NormInv and passes mean and standard
    ''' deviation to InvLogNorm unchanged.
    ''' </summary>
    Public Function Excel_LogNormInv(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
        Dim dblProb As Double
        Dim dblMean As Double
        Dim dblStdDev As Double
        Dim dblResult As Double = 0

        If objParams.Length = 3 Then
            dblProb = objParams(0).Values(0).ValueDouble
            dblMean = objParams(1).Values(0).ValueDouble
            dblStdDev = objParams(2).Values(0).ValueDouble
            If Not (dblProb < 0 Or dblProb > 1 Or dblStdDev <= 0) Then
                dblResult = CalculationEngine.CStats.InvLogNorm(dblProb, dblMean, dblStdDev)
            End If
        End If

        Return dblResult

    End Function

#End Region

End Class
