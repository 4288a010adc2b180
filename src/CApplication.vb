Imports Microsoft.VisualBasic
Imports SpreadsheetGear
Imports System.Math
Imports System.Text
Imports System.Threading
Imports System.Reflection

''' <summary>
''' Static entry points of the engine: opening workbooks, maintaining each workbook's calculation
''' list and recalculating dirty cells in list order. The list is linked through
''' NextCalcListCell/PrevCalcListCell and starts at the FirstCalcListCell head node, which holds no
''' formula.
''' </summary>
<Serializable()>
Public NotInheritable Class CApplication

    'Flags
    Public Shared EnablePooling As Boolean = True
    ''' <summary>
    ''' When True, CellChanged only marks cells dirty and does not recalculate. Calcualte ignores it
    ''' for its own run and restores it afterwards.
    ''' </summary>
    Public Shared DisableCalculation As Boolean = False
    ''' <summary>
    ''' While set, CellChanged returns without marking or calculating anything, so calls made during
    ''' a calculation are dropped, not queued.
    ''' </summary>
    Public Shared DisableCellChangeEvents As Boolean = False
    
    'Delegates
    Public Delegate Function FunctionDelegate(ByVal objParams() As CCalcParam, ByVal objCell As CCell) As Object
    ''' <summary>
    ''' Receives the total cell count, the formula cell count and the number of formula cells placed
    ''' so far.
    ''' </summary>
    Public Delegate Sub CalcListBuildProgress(ByVal lngNumCells As Long, ByVal lngNumInputs As Long, ByVal lngNumCalcList As Long)

    ''' <summary>
    ''' When workbook is loaded for calculation and contains more than this many cells thread calculation is used.
    ''' Smaller books are calculated using a single thread.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Thread_DirtyCellsLimit As Integer = 4000

    ''' <summary>
    ''' Maximum number of dirty cells to delegate to thread calculation.
    ''' When more than 'Thread_DirtyCellsLimit' cells are marked as dirty  
    ''' then only 'Thread_DirtyCellsParentLimit' cells are delegated to thread calculation
    ''' immediately. Rest is calculated single-threaded in parent thread. 
    ''' If there are no new cells marked as dirty by thread calculation, parent thread calculates rest of dirty cells.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Thread_DirtyCellsParentLimit As Integer = 4000

    ''' <summary>
    ''' Limit calc dependests at once, results in efficiency issue fixed. 
    ''' (dependsts of a hude number of cells mark it as dirty and there is a delay in calculation)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Thread_CalcCellsLimit As Integer = 100

    'ExcelFunctions available in Excel
    Private Shared m_objExcelFunctions As New CCalcExcelFunctions
    ''' <summary>
    ''' Times OpenWorkbook, Calcualte and CellChanged.
    ''' </summary>
    Private Shared m_objTimer As New cCodeTimer
    ''' <summary>
    ''' One registry shared by every workbook; OpenWorkbook checks each book's functions against it.
    ''' </summary>
    Public Shared ReadOnly Property ExcelFunctions() As CCalcExcelFunctions
        Get
            Return m_objExcelFunctions
        End Get
    End Property

    ''' <summary>
    ''' Initialize Timers
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ResetTimers()
        m_objTimer.Reset()
    End Sub

    ''' <summary>
    ''' Returns string representation of current timers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TimerString() As String
        Return m_objTimer.ToString
    End Function

    Public Workbook As CWorkbook

    ''' <summary>
    ''' Opens through the pool unless EnablePooling is off, then rejects the book if any function it
    ''' uses is not registered. The exception lists every missing function, comma-separated, so one
    ''' failed open reports all of them.
    ''' </summary>
    Public Shared Function OpenWorkbook(ByVal strPath As String, Optional ByVal intFormat As enVBWorkbookFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatXML) As CWorkbook
        'Open specified workbook first time
        Dim objBook As CWorkbook
        Dim strFunctions As String = ""

        m_objTimer.StartTimer("OpenWorkbook")
        Try
            If EnablePooling Then
                objBook = CWorkbookPoolManager.OpenWorkbookPooled(strPath, intFormat)
            Else
                objBook = CWorkbookPoolManager.OpenWorkbook(strPath, intFormat)
            End If
        Catch ex As Exception
            ' MSG_LVL.ERR also e-mails IT when debug logging is on; the exception still reaches the
            ' caller.
            CUtils.LogMessage("CApplication: OpenWorkbook: Error: " & ex.Message, MSG_LVL.ERR)
            Throw ex
        End Try
        m_objTimer.EndTimer("OpenWorkbook")
        ' The pool hands out nothing when it could not register a path it did not know yet.
        If objBook Is Nothing Then Return Nothing

        'Test if we can run all functions in workbook
        For Each strFunction As String In objBook.FunctionsUsed
            If Not ExcelFunctions.IsFunctionAvailable(strFunction) Then
                strFunctions = CUtils.AppendArg(strFunctions, strFunction, ", ")
            End If
        Next

        If strFunctions <> "" Then
            Throw New Exception("Some functions are not implemented by the calcualtion engine. " & strFunctions)
        End If

        Return objBook
    End Function

    ''' <summary>
    ''' A formula cell is re-evaluated only when forced, dirty or volatile; otherwise its stored
    ''' value is kept. IsDirty is cleared for every cell, formula or not.
    ''' </summary>
    Public Shared Sub CalculateCell(ByVal objbook As CWorkbook, ByVal objCell As CCell, ByVal blnForceCalculate As Boolean)

        Dim objVal As CValue
        Dim blnCalculate As Boolean = False

        If objCell.Type = enExcelTypes.xlTypeCalculated Then 'formula
            If blnForceCalculate Then
                blnCalculate = True
            ElseIf objCell.IsDirty Then
                blnCalculate = True
            ElseIf objCell.IsVolatile Then
                blnCalculate = True
            End If

            If blnCalculate = True Then
                objVal = EvaluateExpression(objbook, objCell).Values.Item(0)
            Else
                objVal = objCell.StoredValue
            End If
        Else
            'no formula
            objVal = objCell.StoredValue
        End If

        objCell.StoredValue.CopyFrom(objVal)

        objCell.IsDirty = False
    End Sub

    ''' <summary>
    ''' Evaluates the token list as postfix with an operand stack. The first call builds a tree of
    ''' CCalcParam objects and caches it on the cell and its function tokens. Later calls reuse that
    ''' tree and only re-invoke function tokens.
    ''' </summary>
    Public Shared Function EvaluateExpression(ByVal objBook As CWorkbook, ByVal objCell As CCell) As CCalcParam
        If objCell.CalcTreeCache Is Nothing Then
            Dim objStack As New Stack(Of CCalcParam)

            For Each objToken In objCell.ExcelTokens
                Dim objResult As CValue
                Dim objResultCalcParam As CCalcParam = Nothing
                Dim objCalcParams As CCalcParams = Nothing

                If objToken.Type = ExcelTokenType.ettRange Then
                    objResultCalcParam = New CCalcParam(True)
                    ' Bounds are inclusive: A1:B3 gives 3 - 1 + 1 = 3 rows and 2 columns.
                    objResultCalcParam.NumRows = objToken.CellRef.RowEnd - objToken.CellRef.RowStart + 1
                    objResultCalcParam.NumCols = objToken.CellRef.ColEnd - objToken.CellRef.ColStart + 1

                    ' Values is a flat list of the cells' StoredValue objects, with NumRows and
                    ' NumCols giving its shape. The cached path never rebuilds range params, so it
                    ' reads the values these objects hold at the time.
                    Dim objCells As System.Collections.Generic.List(Of CCell) = objToken.CellRef.GetCells(objBook)
                    For Each objC As CCell In objCells
                        objResultCalcParam.Values.Add(objC.StoredValue)
                    Next
                ElseIf objToken.Type = ExcelTokenType.ettFunction OrElse objToken.Type = ExcelTokenType.ettInfixFunction Then
                    ' Pops exactly NumParams operands; a token list with too few operands fails
                    ' with an empty-stack exception.
                    Dim intNumParams As Integer = objToken.NumParams

                    objCalcParams = New CCalcParams
                    For intI As Integer = 1 To intNumParams
                        objCalcParams.Push(objStack.Pop) 'move calc params from stack to temp object
                    Next

                    ' Kept on the token so later evaluations pass the same parameter objects to
                    ' the function.
                    objToken.CalcTreeCache = objCalcParams.ToArray()

                    objResult = New CValue(objToken.FunctionDelegate.Invoke(objToken.CalcTreeCache, objCell)) 'call function

                    ' A function may return a cell instead of a value. The chain is followed,
                    ' calculating each cell if dirty or volatile, until a non-cell value remains.
                    ' The value is copied, so the cached path later overwrites the copy and not the
                    ' cell.
                    If TypeOf (objResult.ValueObject) Is CCell Then
                        While TypeOf (objResult.ValueObject) Is CCell
                            CalculateCell(objBook, CType(objResult.ValueObject, CCell), False)
                            objResult = New CValue((CType(objResult.ValueObject, CCell)).StoredValue.ValueObject)
                        End While
                    End If

                    objResultCalcParam = New CCalcParam(True)
                    ' Kept on the token so the cached path can overwrite this result in place. The
                    ' parent's parameters hold this same object.
                    objToken.CalcTreeCacheResult = objResultCalcParam
                    objResultCalcParam.Values.Add(objResult)
                ElseIf objToken.Type = ExcelTokenType.ettValue OrElse objToken.Type = ExcelTokenType.ettString Then
                    objResultCalcParam = New CCalcParam(True)
                    objResultCalcParam.Values.Add(New CValue(objToken.Value))
                ElseIf objToken.Type = ExcelTokenType.ettNull Then
                    ' Null tokens cannot be evaluated; the token's Value is included in the
                    ' message.
                    Throw New Exception("Error in calculation structure. " & objToken.Value)
                Else
                    Throw New Exception("Unexpected token type")
                End If
                objStack.Push(objResultCalcParam)
            Next

            ' After a well-formed formula exactly one operand remains: the formula's result.
            objCell.CalcTreeCache = objStack.Pop
            Return objCell.CalcTreeCache
        Else
            ' Postfix order makes each function run after the functions that feed it. Ranges and
            ' constants need no work here.
            For Each objToken In objCell.ExcelTokens
                If objToken.Type = ExcelTokenType.ettFunction OrElse objToken.Type = ExcelTokenType.ettInfixFunction Then
                    Dim objResult As Object
                    objResult = objToken.FunctionDelegate.Invoke(objToken.CalcTreeCache, objCell)
                    If TypeOf (objResult) Is CCell Then
                        While TypeOf (objResult) Is CCell
                            CalculateCell(objBook, CType(objResult, CCell), False)
                            objResult = (CType(objResult, CCell)).StoredValue.ValueObject
                        End While
                    End If
                    ' Writes into the object the parent's parameters already reference, so the
                    ' next function sees the new value.
                    objToken.CalcTreeCacheResult.Values(0).ValueObject = objResult
                End If
            Next

            Return objCell.CalcTreeCache 'since the formula stack should not change, we can return the parent object
        End If
    End Function

    ''' <summary>
    ''' Appends every formula cell after the head node, in sheet and cell enumeration order. Runs
    ''' only when the list is empty or blnForce is set. Dependency order is established later by
    ''' AdjustCalculateListFull.
    ''' </summary>
    Public Shared Sub InitCalculationList(ByVal objBook As CWorkbook, ByVal blnForce As Boolean)
        'Adds all cells with formulas to list so they are ready for calculation when Calculate is run

        If objBook.FirstCalcListCell.NextCalcListCell Is Nothing Or blnForce Then
            Dim objLastCell As CCell = Nothing
            Dim intNumCells As Integer = 0

            For Each objSheet In objBook.Sheets.GetValues
                For Each objC As CCell In objSheet.Cells.GetCells
                    If objC.HasFormula Then
                        objC.NextCalcListCell = Nothing
                        If objLastCell Is Nothing Then
                            objLastCell = objC
                            objC.PrevCalcListCell = objBook.FirstCalcListCell
                            objBook.FirstCalcListCell.NextCalcListCell = objLastCell
                        Else
                            objC.PrevCalcListCell = objLastCell
                            objLastCell.NextCalcListCell = objC
                            objLastCell = objC
                        End If
                    End If

                    intNumCells = intNumCells + 1

                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reorders the list so each formula cell comes after every formula cell it references. Each
    ''' reference found out of place is moved directly before the referencing cell. Full passes
    ''' repeat until one pass moves nothing. A formula that reaches itself through its references
    ''' has no such order, and throws.
    ''' </summary>
    Public Shared Sub AdjustCalculateListFull(ByVal objbook As CWorkbook, ByVal objProg As CalcListBuildProgress)
        Dim objCell As CCell = Nothing
        Dim objToken As CExcelToken
        Dim objCellRef As CCell
        Dim objNextCell As CCell
        Dim blnInit As Boolean
        ' Starts at 1 so the outer loop runs at least once.
        Dim lngNumNotInit As Long = 1
        Dim lngNumCells As Long = 0
        Dim lngNumInputs As Long = 0
        Dim lngNumCalcList As Long = 0
        ' Cells that have moved a reference ahead and wait to be placed; only their own references
        ' are scanned until they are, so meeting one of them again means a circular reference.
        Dim objWaiting As New System.Collections.Generic.HashSet(Of CCell)

        'Move all input cells to beginning of the list, so they are evaluated first
        'minimize formula tests
        For Each objSheet In objbook.Sheets.GetValues
            For Each objC As CCell In objSheet.Cells.GetCells
                ' lngNumInputs counts formula cells; it is passed to objProg as the second
                ' argument.
                If objC.HasFormula Then lngNumInputs = lngNumInputs + 1
            Next
            lngNumCells = lngNumCells + objSheet.Cells.Count
        Next

        'Loop until there are no more cells to be moved
        While lngNumNotInit > 0
            lngNumNotInit = 0

            '## Initialize list
            'Set all cells to CalcListInit=False, set all input cells CalcListInit=True
            objCell = objbook.FirstCalcListCell.NextCalcListCell
            While Not objCell Is Nothing
                ' Every pass restarts from scratch. Only formula cells can be unplaced; anything
                ' else on the list counts as placed.
                If objCell.HasFormula Then
                    objCell.CalcListInit = False
                Else
                    objCell.CalcListInit = True
                End If
                objCell = objCell.NextCalcListCell
            End While

            objCell = objbook.FirstCalcListCell.NextCalcListCell
            While Not objCell Is Nothing
                objNextCell = objCell.NextCalcListCell

                blnInit = False

                If objCell.CalcListInit = False Then
                    blnInit = True
                    objWaiting.Add(objCell)

                    For Each objToken In objCell.ExcelTokens
                        If objToken.Type = ExcelTokenType.ettRange Then
                            'Set all input cells referenced in this formula which are not CalcListInit
                            For Each objCellRef In objToken.CellRef.GetCells(objbook)
                                ' A referenced formula cell is moved only while it is unplaced in
                                ' this pass. Cells already placed keep their position.
                                If Not objCellRef.CalcListInit And objCellRef.HasFormula Then
                                    If objWaiting.Contains(objCellRef) Then Throw New Exception("Circular reference in " & objCellRef.Worksheet.Name & "!" & objCellRef.Name)
                                    'Reorder
                                    Dim objCellPrev As CCell
                                    Dim objCellNext As CCell

                                    'remove parent
                                    objCellPrev = objCellRef.PrevCalcListCell
                                    objCellNext = objCellRef.NextCalcListCell
                                    ' objCellPrev is never Nothing because the head node precedes
                                    ' every cell in the list.
                                    objCellPrev.NextCalcListCell = objCellNext
                                    If Not objCellNext Is Nothing Then objCellNext.PrevCalcListCell = objCellPrev

                                    'add parent before first child
                                    Dim objCellPrevFirstChild As CCell = objCell.PrevCalcListCell
                                    objCell.PrevCalcListCell = objCellRef
                                    objCellRef.NextCalcListCell = objCell
                                    objCellPrevFirstChild.NextCalcListCell = objCellRef
                                    objCellRef.PrevCalcListCell = objCellPrevFirstChild

                                    'count
                                    objNextCell = objCellRef
                                    ' The scan resumes at the moved cell, which then has its own
                                    ' references checked. The current cell stays unplaced and is
                                    ' reached again right after it.
                                    blnInit = False
                                    lngNumNotInit = lngNumNotInit + 1
                                End If
                            Next
                        End If
                    Next
                End If

                If blnInit Then
                    objCell.CalcListInit = True
                    objWaiting.Remove(objCell)

                    If Not objProg Is Nothing Then
                        If objCell.HasFormula Then
                            lngNumCalcList = lngNumCalcList + 1
                        End If
                        ' Fires when the count is a multiple of 10, for example after the 10th and
                        ' 20th placed formula cell.
                        If lngNumCalcList Mod 10 = 0 Then
                            objProg.Invoke(lngNumCells, lngNumInputs, lngNumCalcList)
                        End If
                    End If
                End If

                ' This is the saved successor, or the last cell moved before this one.
                objCell = objNextCell
            End While
        End While
    End Sub

    ''' <summary>
    ''' One forward pass; results are correct only when the list is in dependency order, because a
    ''' dirty cell reads its referenced cells' current StoredValue.
    ''' </summary>
    Public Shared Sub CalculateList(ByVal objbook As CWorkbook)
        'Calculate all cells flagged as dirty in the formula dependency order
        Dim objCell As CCell = Nothing
        Dim objCalcResult As CCalcParam

        objCell = objbook.FirstCalcListCell.NextCalcListCell 'begin right with first cell in the list - first cell is just pointer and never has a formula
        While Not objCell Is Nothing
            If objCell.IsDirty Then
                objCalcResult = EvaluateExpression(objbook, objCell)
                objCell.StoredValue.ValueObject = objCalcResult.Values.Item(0).ValueObject 'the first returned result is the computed value
                objCell.IsDirty = False
            End If

            objCell = objCell.NextCalcListCell
        End While
    End Sub

    ''' <summary>
    ''' Debug text in R1C1 form, e.g. Sheet1!R2C3. A line break follows every 21 entries, since the
    ''' counter resets once it exceeds 20.
    ''' </summary>
    Private Shared Function GetCalculationListString(ByVal objBook As CWorkbook) As String
        'Returns list of cells that are in the calculation list in the current order
        Dim objCell As CCell
        Dim objSB As New StringBuilder
        Dim intCnt As Integer = 0

        objCell = objBook.FirstCalcListCell.NextCalcListCell
        While Not objCell Is Nothing
            objSB.Append(objCell.Worksheet.Name & "!R" & objCell.Row & "C" & objCell.Column & ", ")
            intCnt = intCnt + 1
            If intCnt > 20 Then
                objSB.Append(vbCrLf)
                intCnt = 0
            End If
            objCell = objCell.NextCalcListCell
        End While

        Return objSB.ToString
    End Function

    ''' <summary>
    ''' Collects the dependency sets to mark: the changed cell's Deps, plus the Deps of every
    ''' volatile cell on the list when blnReCalcVolatile is set. Only cells reached through these
    ''' Deps are marked.
    ''' </summary>
    Public Shared Sub MarkCellAndDepsAsDirty(ByVal objBook As CWorkbook, ByVal objCell As CCell, Optional ByVal blnReCalcVolatile As Boolean = False)
        'Adds cell and its dependents to the structure of cells to be calculated

        'Can have a huge number of dirty cells, create dynamic structure that will grow as needed
        Dim objArrDeps As New System.Collections.Generic.List(Of CCellRefs)
        objArrDeps.Add(objCell.Deps)

        If blnReCalcVolatile Then
            Dim objC As CCell = objBook.FirstCalcListCell.NextCalcListCell
            While Not objC Is Nothing
                If objC.IsVolatile Then objArrDeps.Add(objC.Deps) 'since there is no limit on the number of CCellRef in CCellRefs this list can become huge
                objC = objC.NextCalcListCell
            End While
        End If

        MarkCellAndDepsAsDirty_Helper(objBook, objArrDeps)

    End Sub

    ''' <summary>
    ''' Marks every formula cell dirty, so the next CalculateList re-evaluates the whole book.
    ''' </summary>
    Public Shared Sub MarkCellsForRecalculation(ByVal objBook As CWorkbook)
        Dim objCell As CCell
        For Each objSheet In objBook.Sheets.GetValues
            For Each objCell In objSheet.Cells.GetCells
                If objCell.HasFormula Then
                    objCell.IsDirty = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' For each dependent formula cell not yet dirty, marks it and every following list cell until
    ''' an already-dirty cell is met. Because the list is in dependency order, no recursive walk of
    ''' Deps is needed. Later cells are marked whether or not they depend on the change.
    ''' </summary>
    Private Shared Sub MarkCellAndDepsAsDirty_Helper(ByVal objBook As CWorkbook, ByVal objArrDeps As System.Collections.Generic.List(Of CCellRefs))

        Dim objArrCells As System.Collections.Generic.List(Of CCell)
        Dim objCell As CCell
        Dim objDeps As CCellRefs

        For Each objDeps In objArrDeps
            For Each objCellRef In objDeps
                'Find all dependents and mark all formulas as dirty
                objArrCells = objCellRef.GetCells(objBook)
                For Each objCell In objArrCells
                    'Since dependent cell can only be marked as dirty after all of its dependents have been marked, we do not have to do it again
                    If Not objCell.IsDirty AndAlso objCell.HasFormula Then
                        While Not objCell Is Nothing
                            If objCell.IsDirty Then Exit While 'short circuit if dependent already dirty
                            objCell.IsDirty = True 'mark cell as dirty
                            objCell = objCell.NextCalcListCell 'next cell in the calc list
                        End While
                    End If
                Next

            Next
        Next
    End Sub

    ''' <summary>
    ''' Marks dependents level by level, following each newly dirty cell's Deps. The IsDirty check
    ''' stops revisits, and the loop ends once a level adds nothing.
    ''' </summary>
    Private Shared Sub MarkCellAndDepsAsDirty_Helper2(ByVal objBook As CWorkbook, ByVal objArrDeps As System.Collections.Generic.List(Of CCellRefs))
        Dim objArrCells As System.Collections.Generic.List(Of CCell)
        Dim objCell As CCell
        Dim objDeps As CCellRefs
        Dim objArrDepsCur As System.Collections.Generic.List(Of CCellRefs)
        Dim objArrDeps2 As New System.Collections.Generic.List(Of CCellRefs)

        objArrDepsCur = objArrDeps

        Do
            For Each objDeps In objArrDepsCur
                For Each objCellRef In objDeps
                    'Find all dependents and mark all formulas as dirty
                    objArrCells = objCellRef.GetCells(objBook)
                    For Each objCell In objArrCells
                        'Since dependent cell can only be marked as dirty after all of its dependents have been marked, we do not have to do it again
                        If Not objCell.IsDirty AndAlso objCell.HasFormula Then
                            objCell.IsDirty = True 'mark cell as dirty
                            objArrDeps2.Add(objCell.Deps)
                        End If
                    Next
                Next
            Next
            If objArrDepsCur.Count > 0 Then
                objArrDepsCur = objArrDeps2
                objArrDeps2 = New System.Collections.Generic.List(Of CCellRefs)
            Else
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Recalculates dirty cells, or all formula cells when blnForce is set. Calculation runs even
    ''' if the caller set DisableCalculation, and CellChanged is ignored during it. Both flags are
    ''' restored to their prior values.
    ''' </summary>
    Public Shared Sub Calcualte(ByVal objBook As CWorkbook, Optional ByVal blnForce As Boolean = False)
        'Flush calculation list
        'Calculation list is rebuilt when needed

        Dim blnDisabled As Boolean = DisableCalculation
        Dim blnChangeDis As Boolean = DisableCellChangeEvents
        m_objTimer.StartTimer("Calcualte")

        If blnForce Then MarkCellsForRecalculation(objBook)

        DisableCalculation = False
        DisableCellChangeEvents = True

        Try
            If Not DisableCalculation Then CalculateList(objBook)
        Finally
            DisableCellChangeEvents = False
            DisableCalculation = blnDisabled
            DisableCellChangeEvents = blnChangeDis
        End Try
        m_objTimer.EndTimer("Calcualte")
    End Sub

    ''' <summary>
    ''' While DisableCalculation is set, changes only mark cells dirty; a later CalculateList or
    ''' Calcualte evaluates them.
    ''' </summary>
    Public Shared Sub CellChanged(ByVal objBook As CWorkbook, ByVal objCell As CCell)
        'This is what host application should call
        'This code is called when value of a single input cell has changed
        m_objTimer.StartTimer("CellChanged")
        If Not DisableCellChangeEvents Then

            DisableCellChangeEvents = True 'this method is not reentrant

            Try
                'Mark cell and dependents as dirty
                MarkCellAndDepsAsDirty(objBook, objCell)

                'Calculate input changes
                If Not DisableCalculation Then CalculateList(objBook)
            Finally
                DisableCellChangeEvents = False
            End Try
        End If
        m_objTimer.EndTimer("CellChanged")
    End Sub

End Class
