Option Strict On
Imports System.Xml.Serialization
Imports SpreadsheetGear

''' <summary>
''' A spreadsheet cell kept in memory: its address, typed value, formula tokens and dependency list,
''' plus links that exist only while parsing and calculating.
''' </summary>
<Serializable()> _
Public NotInheritable Class CCell
    Implements System.ICloneable

#Region "Declarations"

      ''' <summary>
      ''' The cell address as text, for example AA3; Clone copies it and toString prints it as is.
      ''' </summary>
      Public Name As String                    'AA3

      ''' <summary>
      ''' Read through StoredValue and Value; the Value setter writes into this same wrapper object
      ''' rather than replacing it.
      ''' </summary>
      Private m_objValue As CValue 'this will change so we use a get/let structure
      ''' <summary>
      ''' HasFormula is True only when this is xlTypeCalculated.
      ''' </summary>
      Public Type As enExcelTypes

      ''' <summary>
      ''' Excluded from both XML and binary serialization, so a deserialized cell always starts with
      ''' IsDirty False.
      ''' </summary>
      <XmlIgnore()> _
  <NonSerialized()> _
      Public IsDirty As Boolean

      Public Row As Integer        'row index
      Public Column As Short    'col index `zero-based


      Public ExcelTokens As CExcelTokens        'stores an array of tokens
      Public IsVolatile As Boolean

      Public Deps As CCellRefs 'list of cell refs dep cells in hierarchical format

      '=====================
      '== Parsing and Calc
      '=====================
      <XmlIgnore()> _
  <NonSerialized()> _
      Public Worksheet As CSheet
      ''' <summary>
      ''' These calculation links, the init flag and the cache are left out of serialization and are
      ''' not copied by Clone, so a cloned or deserialized cell starts outside any calculation list.
      ''' </summary>
      <XmlIgnore()> _
  <NonSerialized()> _
      Public PrevCalcListCell As CCell = Nothing
      <XmlIgnore()> _
  <NonSerialized()> _
      Public NextCalcListCell As CCell = Nothing
      <XmlIgnore()> _
  <NonSerialized()> _
      Public CalcListInit As Boolean = False
      <XmlIgnore()> _
  <NonSerialized()> _
      Public CalcTreeCache As CCalcParam = Nothing

#End Region

#Region "New"

      ''' <summary>
      ''' Holds the Boolean constructor; it is looked up on the first CreateNew call and reused by
      ''' every later call.
      ''' </summary>
      Private Shared m_objConstructorInfoDef As System.Reflection.ConstructorInfo = Nothing

      ''' <summary>
      ''' Builds a cell by invoking New(Boolean) through reflection; only the first call pays for
      ''' the constructor lookup.
      ''' </summary>
      Public Shared Function CreateNew(ByVal blnInit As Boolean) As CCell
          If m_objConstructorInfoDef Is Nothing Then m_objConstructorInfoDef = GetType(CCell).GetConstructor(New Type() {GetType(Boolean)})
          Return CType(m_objConstructorInfoDef.Invoke(New Object() {blnInit}), CCell)
      End Function

      Public Sub New()
          ' The parameterless form passes True to the Boolean constructor.
          Me.New(True)
      End Sub

      ''' <summary>
      ''' Every field gets the same defaults whichever blnInit is passed: empty name, a value
      ''' wrapper around Nothing, normal type, empty token and dependency lists, not dirty and not
      ''' volatile.
      ''' </summary>
      Public Sub New(ByVal blnInit As Boolean)
          Name = ""

          m_objValue = New CValue(Nothing)
          Type = enExcelTypes.xlTypeNormal

          IsDirty = False
          ExcelTokens = New CExcelTokens
          Deps = New CCellRefs

          IsVolatile = False
      End Sub

#End Region

#Region "Properties"

      Public ReadOnly Property StoredValue() As CValue
          Get
              ' Returns the wrapper held in m_objValue, so writing its ValueObject directly skips
              ' the change handling in the Value setter.
              Return Me.m_objValue
          End Get
      End Property

      '==========================================
      '== Returns true if the cell contains a formula
      '==========================================

      Public ReadOnly Property HasFormula() As Boolean
          Get
              Return (Me.Type = enExcelTypes.xlTypeCalculated)
          End Get
      End Property

      '==========================================================
      '== Used to set/get the value of the cell                ==
      '== If the cell has changed and is dirty, it gets the   ==
      '== new value from the workbook.             ==
      '== When the value is set and the   ==
      '== change events are enabled, the cellchanged event    ==
      '== for the sheet is fired                ==
      '==========================================================
      Public Property Value() As Object
          Get
              ' In the dirty case with a worksheet and workbook attached,
              ' CApplication.CalculateCell runs first and the stored value is read after it;
              ' without them, or when the cell is clean, the stored value is returned directly.
              If (Me.IsDirty) Then
                  'This property should be not used because it's against our design
                  If Not Me.Worksheet Is Nothing AndAlso Not Me.Worksheet.Workbook Is Nothing Then
                      'Retrieve the cell value from the external worksheet
                      CApplication.CalculateCell(Me.Worksheet.Workbook, Me, True)
                      Return Me.m_objValue.ValueObject
                  Else
                      Return Me.m_objValue.ValueObject
                  End If
              Else
                  'get the value that we have in our memory
                  Return Me.m_objValue.ValueObject
              End If
          End Get
          Set(ByVal value As Object)

              'only do something if the value has really changed
              If CUtils.ForceString(Me.m_objValue.ValueObject, "") <> CUtils.ForceString(value, "") Then
                  ' A change counts only when the ForceString forms of the old and new values
                  ' differ; otherwise neither the value nor the dirty flag is touched.
                  Me.StoredValue.ValueObject = value

                  ' A clean cell attached to a sheet and workbook reports the change through
                  ' CApplication.CellChanged; a dirty cell gets no notification and becomes clean
                  ' instead.
                  If Not IsDirty Then
                      If Not Me.Worksheet Is Nothing AndAlso Not Me.Worksheet.Workbook Is Nothing Then
                          CApplication.CellChanged(Me.Worksheet.Workbook, Me)
                      End If
                  Else
                      'don't do anything, the value is already changed
                      IsDirty = False
                  End If
              End If
          End Set
      End Property

#End Region

#Region "Methods"

      ''' <summary>
      ''' Copies the persisted fields and takes clones of Deps, ExcelTokens and the value;
      ''' Worksheet, the calc-list links and CalcTreeCache stay empty, so the copy is detached and
      ''' its Value setter never calls CellChanged. Deps may be Nothing here, but ExcelTokens and
      ''' the stored value must not be.
      ''' </summary>
      Public Function Clone() As Object Implements System.ICloneable.Clone
          Dim objCell As New CCell
          With objCell
              .Column = Me.Column
              If Me.Deps Is Nothing Then
                  .Deps = Nothing
              Else
                  .Deps = CType(Me.Deps.Clone, CCellRefs)
              End If
              .ExcelTokens = CType(Me.ExcelTokens.Clone, CExcelTokens)
              .IsDirty = Me.IsDirty
              .IsVolatile = Me.IsVolatile
              .m_objValue = CType(Me.m_objValue.Clone, CValue)
              .Name = Me.Name
              .Row = Me.Row
              .Type = Me.Type
              .CalcTreeCache = Nothing
          End With

          Return objCell
      End Function

      Public Overrides Function toString() As String
          ' Debug text: the name, a blank line, then one line per token with its name, type and
          ' value.
          Dim temp As New System.Text.StringBuilder
          temp.Append(Me.Name & vbCrLf & vbCrLf)
          temp.Append("Toks: " & vbCrLf)
          For Each t As CExcelToken In ExcelTokens
              temp.Append("  name=" & t.Name)
              temp.Append("  type=" & CStr(t.Type))
              temp.Append("  value=" & t.Value)
              temp.Append(vbCrLf)
          Next
          Return temp.toString
      End Function

#End Region

  End Class

''' <summary>
''' A rectangular block of cells on one named sheet, bounded by start and end row and column.
''' </summary>
<Serializable()> _
Public NotInheritable Class CCellRef
      Implements INamedObject
      Implements ICloneable

      Public RowStart As Integer
      Public ColStart As Short
      Public RowEnd As Integer
      Public ColEnd As Short
      Public Sheet As String

      Public Sub New()
      End Sub

      Public Sub New(ByVal strSheet As String, ByVal intRowStart As Integer, ByVal intColStart As Short, ByVal intRowEnd As Integer, ByVal intColEnd As Short)
          Sheet = strSheet
          RowStart = intRowStart
          RowEnd = intRowEnd
          ColStart = intColStart
          ColEnd = intColEnd
      End Sub

      Public ReadOnly Property ObjectName() As String Implements INamedObject.ObjectName
          Get
              ' Key text of the form Sheet!R<RowStart>C<ColStart>:R<RowEnd>C<ColEnd>; a block on
              ' sheet Data covering rows 2 to 4 of column 3 gives Data!R2C3:R4C3.
              Return Sheet & "!R" & RowStart & "C" & ColStart & ":R" & RowEnd & "C" & ColEnd
          End Get
      End Property

      Public Function Clone() As Object Implements System.ICloneable.Clone
          ' Every field is a number or a string, so the copy shares no mutable state with the
          ' source.
          Dim retVal As New CCellRef
          With retVal
              .ColEnd = ColEnd
              .ColStart = ColStart
              .RowEnd = RowEnd
              .RowStart = RowStart
              .Sheet = Sheet
          End With
          Return retVal
      End Function

      Public Function GetCells(ByVal objBook As CWorkbook) As List(Of CCell)
          ' Finds the sheet by this block's sheet name and asks that sheet's cell collection for
          ' the cells between the two corners.
          Dim objSheet As CSheet = objBook.Sheets.Item(Me.Sheet)
          Return objSheet.Cells.Items(Me.RowStart, Me.ColStart, Me.RowEnd, Me.ColEnd, False)
      End Function
  End Class

''' <summary>
''' A list of cell blocks that can be compacted by joining touching blocks, and deep-copied.
''' </summary>
<Serializable()> _
Public NotInheritable Class CCellRefs
      Inherits List(Of CCellRef)
      Implements ICloneable

      Public Sub New()
          MyBase.New()
      End Sub

      Public Overloads Sub Add(ByVal objItem As CCellRef)
          MyBase.Add(objItem)
      End Sub

      Public Sub Compact()
          'This code will join together all overlapping regions of cells
          Dim objItem As CCellRef
          Dim intURCounter As Integer = 1

          ' Whole passes repeat until a pass merges nothing, because one merge can make two blocks
          ' touch that did not touch before.
          Do While intURCounter > 0
              intURCounter = 0

              Dim intItemIndex As Integer = 0
              Dim intItemCount As Integer = Me.Count
              Do While intItemIndex < intItemCount
                  objItem = Me.Item(intItemIndex)
                  ' Once another block has absorbed this one, this one is removed and the loop
                  ' bound shrinks with the count.
                  If Me.MergeInRef(objItem) Then
                      Me.Remove(objItem)
                      intItemCount -= 1
                      intURCounter += 1
                  End If
                  intItemIndex += 1
              Loop
          Loop
      End Sub

      ''' <summary>
      ''' Extends each block on the same sheet that meets objItem end to end: equal column span with
      ''' adjacent rows, or equal row span with adjacent columns. Blocks that overlap or differ in
      ''' span stay separate. For example, R1–R2 C1 and R3–R5 C1 share columns and 2+1=3, so the
      ''' first becomes R1–R5 and True is returned.
      ''' </summary>
      Private Function MergeInRef(ByVal objItem As CCellRef) As Boolean
          Dim objRef As CCellRef
          Dim blnRC As Boolean = False

          For Each objRef In Me
              'Combine overlapping regions in the same sheet
              If objRef.Sheet = objItem.Sheet Then
                  'Horizontal Merge
                  If objRef.ColStart = objItem.ColStart AndAlso objRef.ColEnd = objItem.ColEnd Then
                      If objRef.RowEnd + 1 = objItem.RowStart Then
                          objRef.RowEnd = objItem.RowEnd
                          blnRC = True
                      ElseIf objRef.RowStart = objItem.RowEnd + 1 Then
                          objRef.RowStart = objItem.RowStart
                          blnRC = True
                      End If
                      'Vertical Merge
                  ElseIf objRef.RowStart = objItem.RowStart AndAlso objRef.RowEnd = objItem.RowEnd Then
                      If objRef.ColEnd + 1 = objItem.ColStart Then
                          objRef.ColEnd = objItem.ColEnd
                          blnRC = True
                      ElseIf objRef.ColStart = objItem.ColEnd + 1 Then
                          objRef.ColStart = objItem.ColStart
                          blnRC = True
                      End If
                  End If
              End If
          Next

          Return blnRC
      End Function

      Public Function Clone() As Object Implements System.ICloneable.Clone
          ' Each block is cloned, so a bound changed in the copy, as MergeInRef does, leaves the
          ' source list unchanged.
          Dim objRefs As New CCellRefs
          For Each objRef As CCellRef In Me
              objRefs.Add(CType(objRef.Clone, CCellRef))
          Next
          Return objRefs
      End Function

  End Class
