' Stand-in for the SpreadsheetGear spreadsheet component, which no package registry here serves.
' It holds only the members that CReferences and CCalcThreadController call, and hands the real
' work (reading .xlsx and .xls files, cell values, formula calculation and user-defined
' functions) on to the NuGet package NPOI.
Imports System.IO
Imports NPOI.SS.Formula
Imports NPOI.SS.Formula.Eval
Imports NPOI.SS.Formula.Functions
Imports NPOI.SS.Formula.UDF
Imports NPOI.SS.UserModel

Namespace SpreadsheetGear

    Public Enum Calculation
        Automatic
        Manual
    End Enum

    Public Enum ValueError
        Ref
    End Enum

    Public Class Factory
        ''' <summary>
        ''' Opens an .xlsx or .xls file; the file is read into memory, so it is never locked or
        ''' written back.
        ''' </summary>
        Public Shared Function GetWorkbook(ByVal strPath As String) As IWorkbook
            Return New Workbook(WorkbookFactory.Create(New MemoryStream(File.ReadAllBytes(strPath))))
        End Function
    End Class

    Public Interface IWorkbook
        ReadOnly Property WorkbookSet As IWorkbookSet
        ReadOnly Property Worksheets As IWorksheets
        Sub Close()
    End Interface

    Public Interface IWorkbookSet
        Property Calculation As Calculation
        Sub Calculate()
        Sub Add(ByVal objFunction As CustomFunctions.Function)
    End Interface

    Public Interface IWorksheets
        Default ReadOnly Property Item(ByVal strName As String) As IWorksheet
    End Interface

    Public Interface IWorksheet
        ''' <summary>
        ''' Row and column are 0-based.
        ''' </summary>
        ReadOnly Property Cells(ByVal intRow As Integer, ByVal intCol As Integer) As IRange
    End Interface

    Public Interface IRange
        Property Value As Object
    End Interface

    ''' <summary>
    ''' One NPOI workbook, serving as its own workbook set and worksheet collection.
    ''' </summary>
    Friend Class Workbook
        Implements IWorkbook, IWorkbookSet, IWorksheets

        Private m_objBook As NPOI.SS.UserModel.IWorkbook
        Private m_intCalculation As Calculation = Calculation.Automatic

        Public Sub New(ByVal objBook As NPOI.SS.UserModel.IWorkbook)
            m_objBook = objBook
        End Sub

        Public ReadOnly Property WorkbookSet As IWorkbookSet Implements IWorkbook.WorkbookSet
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Worksheets As IWorksheets Implements IWorkbook.Worksheets
            Get
                Return Me
            End Get
        End Property

        Public Sub Close() Implements IWorkbook.Close
            m_objBook.Close()
        End Sub

        Public Property Calculation As Calculation Implements IWorkbookSet.Calculation
            Get
                Return m_intCalculation
            End Get
            Set(ByVal value As Calculation)
                m_intCalculation = value
            End Set
        End Property

        Public Sub Calculate() Implements IWorkbookSet.Calculate
            m_objBook.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll()
        End Sub

        Public Sub Add(ByVal objFunction As CustomFunctions.Function) Implements IWorkbookSet.Add
            m_objBook.AddToolPack(New DefaultUDFFinder(New String() {objFunction.Name}, New FreeRefFunction() {New CustomFunctions.FunctionAdapter(objFunction)}))
        End Sub

        Public ReadOnly Property Item(ByVal strName As String) As IWorksheet Implements IWorksheets.Item
            Get
                Return New Worksheet(m_objBook.GetSheet(strName))
            End Get
        End Property
    End Class

    Friend Class Worksheet
        Implements IWorksheet

        Private m_objSheet As ISheet

        Public Sub New(ByVal objSheet As ISheet)
            m_objSheet = objSheet
        End Sub

        Public ReadOnly Property Cells(ByVal intRow As Integer, ByVal intCol As Integer) As IRange Implements IWorksheet.Cells
            Get
                Return New Range(m_objSheet, intRow, intCol)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One cell. Numbers read as Double, text as String, booleans as Boolean, a formula as its
    ''' calculated value (an error as its text, such as "#REF!") and an empty cell as Nothing.
    ''' </summary>
    Friend Class Range
        Implements IRange

        Private m_objSheet As ISheet
        Private m_intRow As Integer
        Private m_intCol As Integer

        Public Sub New(ByVal objSheet As ISheet, ByVal intRow As Integer, ByVal intCol As Integer)
            m_objSheet = objSheet
            m_intRow = intRow
            m_intCol = intCol
        End Sub

        Public Property Value As Object Implements IRange.Value
            Get
                Dim objRow As IRow = m_objSheet.GetRow(m_intRow)
                Dim objCell As ICell = If(objRow Is Nothing, Nothing, objRow.GetCell(m_intCol))
                If objCell Is Nothing Then Return Nothing
                Dim intType As CellType = objCell.CellType
                If intType = CellType.Formula Then intType = objCell.CachedFormulaResultType
                Select Case intType
                    Case CellType.Numeric : Return objCell.NumericCellValue
                    Case CellType.String : Return objCell.StringCellValue
                    Case CellType.Boolean : Return objCell.BooleanCellValue
                    Case CellType.Error : Return FormulaError.ForInt(objCell.ErrorCellValue).String
                    Case Else : Return Nothing
                End Select
            End Get
            Set(ByVal value As Object)
                Dim objRow As IRow = If(m_objSheet.GetRow(m_intRow), m_objSheet.CreateRow(m_intRow))
                Dim objCell As ICell = If(objRow.GetCell(m_intCol), objRow.CreateCell(m_intCol))
                If value Is Nothing Then
                    objCell.SetBlank()
                ElseIf TypeOf value Is String Then
                    objCell.SetCellValue(CStr(value))
                ElseIf TypeOf value Is Boolean Then
                    objCell.SetCellValue(CBool(value))
                Else
                    objCell.SetCellValue(CDbl(value))
                End If
            End Set
        End Property
    End Class

End Namespace

Namespace SpreadsheetGear.CustomFunctions

    Public Enum Volatility
        Invariant
    End Enum

    Public Enum ValueType
        Number
    End Enum

    Public Interface IArguments
        ReadOnly Property Count As Integer
        Function GetNumber(ByVal intIndex As Integer) As Double
    End Interface

    Public Interface IValue
        WriteOnly Property Number As Double
        WriteOnly Property [Error] As ValueError
    End Interface

    ''' <summary>
    ''' A user-defined function; a workbook set's Add makes its Name callable from formulas.
    ''' Volatility and value type are not kept: Calculate recalculates every formula.
    ''' </summary>
    Public MustInherit Class [Function]
        Public ReadOnly Name As String

        Protected Sub New(ByVal strName As String, ByVal intVolatility As Volatility, ByVal intValueType As ValueType)
            Name = strName
        End Sub

        Public MustOverride Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
    End Class

    ''' <summary>
    ''' Calls a Function from NPOI's evaluator: its arguments are read as numbers at the calling
    ''' cell, and an Error set on the result becomes the spreadsheet's #REF! error.
    ''' </summary>
    Friend Class FunctionAdapter
        Implements FreeRefFunction, IArguments, IValue

        Private m_objFunction As [Function]
        Private m_objArgs() As ValueEval
        Private m_objContext As OperationEvaluationContext
        Private m_objResult As ValueEval

        Public Sub New(ByVal objFunction As [Function])
            m_objFunction = objFunction
        End Sub

        Public Function Evaluate(ByVal args() As ValueEval, ByVal ec As OperationEvaluationContext) As ValueEval Implements FreeRefFunction.Evaluate
            m_objArgs = args
            m_objContext = ec
            m_objResult = BlankEval.instance
            Try
                m_objFunction.Evaluate(Me, Me)
            Catch ex As EvaluationException
                ' An argument that is no number gives its spreadsheet error, such as #VALUE!.
                Return ex.GetErrorEval
            End Try
            Return m_objResult
        End Function

        Public ReadOnly Property Count As Integer Implements IArguments.Count
            Get
                Return m_objArgs.Length
            End Get
        End Property

        Public Function GetNumber(ByVal intIndex As Integer) As Double Implements IArguments.GetNumber
            Return OperandResolver.CoerceValueToDouble(OperandResolver.GetSingleValue(m_objArgs(intIndex), m_objContext.RowIndex, m_objContext.ColumnIndex))
        End Function

        Public WriteOnly Property Number As Double Implements IValue.Number
            Set(ByVal value As Double)
                m_objResult = New NumberEval(value)
            End Set
        End Property

        Public WriteOnly Property [Error] As ValueError Implements IValue.Error
            Set(ByVal value As ValueError)
                m_objResult = ErrorEval.REF_INVALID
            End Set
        End Property
    End Class

End Namespace
