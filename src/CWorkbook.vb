Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports System.IO
Imports AltSerialize.SerializtionHelpers
Imports System.Threading

''' <summary>
''' Cells are stored under keys of the form "R&lt;row&gt;C&lt;col&gt;", so row 3, column 12 is found
''' under "R3C12"; every overload that takes a row and column builds the same key, and the saved
''' calculation list refers to cells by it.
''' </summary>
<Serializable()> Public NotInheritable Class CCells
    Inherits System.Collections.Specialized.NameObjectCollectionBase
    Implements System.ICloneable

    ''' <summary>
    ''' Back-link to the owning sheet; the single-cell Add overloads and the blank-cell creators
    ''' read it, so it must be set before they are used. It is not serialized, so loading and
    ''' cloning code set it again afterwards.
    ''' </summary>
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public Worksheet As CSheet

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                          ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        'just ignore the worksheet - used during deserialize
    End Sub

    ''' <summary>
    ''' Stamps the cell with this collection's sheet before storing it under strKey, which need not
    ''' equal the cell's own Name.
    ''' </summary>
    Public Sub Add(ByVal strKey As String,
             ByVal objCell As CCell)
        objCell.Worksheet = Worksheet
        MyBase.BaseAdd(strKey, objCell)
    End Sub

    ''' <summary>
    ''' Stores the cell under its own Name, so a cell named "R1C1" is later found by Item(1, 1) and
    ''' by the calculation-list loader.
    ''' </summary>
    Public Sub Add(ByVal objCell As CCell)
        objCell.Worksheet = Worksheet
        BaseAdd(objCell.Name, objCell)
    End Sub

    ''' <summary>
    ''' Block form used when loading saved cell blocks; it does not set each cell's Worksheet, which
    ''' is filled in later when InitWorkbook runs InitSheet over the sheet.
    ''' </summary>
    Public Sub Add(ByVal objCells() As CCell)
        Dim objCell As CCell
        For Each objCell In objCells
            BaseAdd(objCell.Name, objCell)
        Next
    End Sub

    Public Sub Remove(ByVal strKey As String)
        'removes the object from this collection
        BaseRemove(strKey)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a key that is not present rather than adding a cell.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal strKey As String) As CCell

        Get
            Return CType(BaseGet(strKey),  _
                      CCell)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal intIndex As Integer) As CCell
        Get
            Return CType(BaseGet(intIndex), CCell)
        End Get
    End Property

    ''' <summary>
    ''' With blnAddBlank False this is a plain lookup that may return Nothing; with True a missing
    ''' cell is created empty, added to the sheet under the same key and returned, so the caller
    ''' always gets a cell.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal intRow As Integer, ByVal intCol As Int16, Optional ByVal blnAddBlank As Boolean = False) As CCell
        Get
            Dim strKey As String = "R" & intRow & "C" & intCol
            If blnAddBlank = False Then
                Return CType(BaseGet(strKey), CCell)
            Else
                Dim objCell As CCell = CType(BaseGet(strKey), CCell)
                If objCell Is Nothing Then
                    objCell = NewBlankCell()
                    With objCell
                        .Name = strKey
                        .Row = intRow
                        .Column = intCol
                    End With
                    Worksheet.Cells.Add(objCell)
                End If
                Return objCell
            End If
        End Get
    End Property

    ''' <summary>
    ''' Walks the rectangle row by row, then column by column. Any missing cell is created blank and
    ''' added to the sheet whichever way blnAddBlank is set; the flag only decides whether such new
    ''' cells appear in the returned list. For R1C1:R2C2 with only R1C1 present and the flag False,
    ''' the list holds one cell while the sheet gains three blank ones.
    ''' </summary>
    Public ReadOnly Property Items(ByVal intRow1 As Integer, ByVal intCol1 As Int16,
                                    ByVal intRow2 As Integer, ByVal intCol2 As Int16,
                                    Optional ByVal blnAddBlank As Boolean = False) As List(Of CCell)
        Get
            Dim lstCells As New List(Of CCell)
            Dim objCell As CCell
            For intRow As Integer = intRow1 To intRow2
                Dim strCol As String = "R" & intRow & "C"
                For intCol As Int16 = intCol1 To intCol2
                    Dim strKey As String = strCol & intCol
                    objCell = CType(BaseGet(strKey), CCell)
                    If objCell Is Nothing Then
                        objCell = NewBlankCell()
                        With objCell
                            .Name = strKey
                            .Row = intRow
                            .Column = intCol
                        End With
                        Worksheet.Cells.Add(objCell)
                        If blnAddBlank = True Then
                            lstCells.Add(objCell)
                        Else
                            'do not add to list
                        End If
                    Else
                        lstCells.Add(objCell)
                    End If
                Next intCol
            Next intRow
            Return lstCells
        End Get
    End Property

    ''' <summary>
    ''' Any exception from the lookup is reported as not found, so this never throws.
    ''' </summary>
    Public Function Contains(ByVal strKey As String) As Boolean
        Try
            If BaseGet(strKey) Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same "R&lt;row&gt;C&lt;col&gt;" key form as the indexers.
    ''' </summary>
    Public Function Contains(ByVal intRow As Integer, ByVal intCol As Int16) As Boolean
        Return Contains("R" & intRow & "C" & intCol)
    End Function

    ''' <summary>
    ''' Gives the blank cell an empty string value and the normal type, so it reads as empty text
    ''' rather than a number.
    ''' </summary>
    Public Function NewBlankCell() As CCell
        'default VB type is integer, but in excel is usually empty 
        Dim objC As New CCell(True) With {.Type = enExcelTypes.xlTypeNormal, .Value = ""}
        Return objC
    End Function

    ''' <summary>
    ''' Copies the values into a CCell array, so callers may iterate the returned Object() as cells
    ''' or cast it to CCell().
    ''' </summary>
    Public Function GetCells() As Object()
        Dim objC() As Object = BaseGetAllValues()
        If Not (objC Is Nothing) Then
            Dim objCT(objC.Length - 1) As CCell
            Array.Copy(objC, objCT, objC.Length)
            Return objCT
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Deep-copies each cell through CCell.Clone. The new collection has no Worksheet yet, so
    ''' CSheet.Clone sets it afterwards.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim objNC As New CCells
        Dim objC As CCell
        For Each objC In GetCells()
            objNC.Add(CType(objC.Clone, CCell))
        Next
        Return objNC
    End Function

End Class

''' <summary>
''' One element of a cell's formula. Type decides which fields matter: Name and NumParams for
''' functions and infix operators, CellRef for ranges, Value for constants.
''' </summary>
<Serializable()>
Public NotInheritable Class CExcelToken
    Implements System.ICloneable, INamedObject

    ''' <summary>
    ''' may be a constant or a cell reference
    ''' </summary>
    Public Name As String
    ''' <summary>
    ''' Constant text, such as "2" in the example model's multiplication.
    ''' </summary>
    Public Value As String
    Public Type As ExcelTokenType
    Public CellRef As CCellRef
    ''' <summary>
    ''' Number of operands the function or operator takes, for example 2 for "*".
    ''' </summary>
    Public NumParams As Integer
    ''' <summary>
    ''' Resolved by InitSheet from Name after every load or clone, because delegates are not
    ''' serialized.
    ''' </summary>
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public FunctionDelegate As CApplication.FunctionDelegate
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public CalcTreeCache() As CCalcParam = Nothing 'used internally for calc tree optimisation
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public CalcTreeCacheResult As CCalcParam = Nothing 'used internally for calc tree optimisation

    ''' <summary>
    ''' Gives every token a CellRef, since ToString and Clone dereference it for any token type.
    ''' </summary>
    Public Sub New()
        CellRef = New CCellRef
    End Sub

    ''' <summary>
    ''' A function shows as its name and operand count, so SUM with one operand gives "SUM [1]"; a
    ''' range over rows 1 to 1 and columns 1 to 2 gives "(R1C1:R1C2)"; any other token shows its
    ''' Name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String
        If Me.Type = ExcelTokenType.ettFunction Or Me.Type = ExcelTokenType.ettInfixFunction Then
            result = Name & " [" & NumParams & "]"
        ElseIf Me.Type = ExcelTokenType.ettRange Then
            result = "(" & "R" & CellRef.RowStart & "C" & CellRef.ColStart & ":" & "R" & CellRef.RowEnd & "C" & CellRef.ColEnd & ")"
        Else
            result = Name
        End If

        Return result
    End Function

#Region "Interfaces"

    ''' <summary>
    ''' Copies the serialized fields and a cloned CellRef but none of the delegate or cache fields,
    ''' so a cloned token cannot be evaluated until InitWorkbook resolves it again, as
    ''' CWorkbook.Clone does.
    ''' </summary>
    Function Clone() As Object Implements ICloneable.Clone
        Return New CExcelToken With {.Name = Name,
                                     .NumParams = NumParams,
                                     .Type = Type,
                                     .Value = Value,
                                     .CellRef = CType(CellRef.Clone, CCellRef),
                                     .CalcTreeCache = Nothing}
    End Function

    Public ReadOnly Property ObjectName() As String Implements INamedObject.ObjectName
        Get
            Return Name
        End Get
    End Property

#End Region

End Class

<Serializable()> Public NotInheritable Class CExcelTokens
    Inherits List(Of CExcelToken)
    Implements ICloneable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Deep copy: every token is cloned rather than shared.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim objT As New CExcelTokens
        Dim objE As CExcelToken
        For Each objE In Me
            objT.Add(CType(objE.Clone, CExcelToken))
        Next
        Return objT
    End Function
End Class

''' <summary>
''' A named sheet that owns its cell collection; Name is the key the sheet is stored and looked up
''' under in CSheets and in the saved calculation list.
''' </summary>
<Serializable()> Public NotInheritable Class CSheet
    Implements ICloneable, INamedObject

    Public Cells As New CCells
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public Workbook As CWorkbook
    Public Name As String 'the sheet name (ID of the sheet) - must be unique
    Public OriginalName As String 'use this to preserve original sheet name (if different to sheet ID) - as is used for the VB class name, which can be changed in the VBE

    ''' <summary>
    ''' Links the collection back to this sheet, so cells added through Cells.Add are stamped with
    ''' it.
    ''' </summary>
    Public Sub New()
        Cells.Worksheet = Me
    End Sub

    Public ReadOnly Property ObjectName As String Implements INamedObject.ObjectName
        Get
            Return Name
        End Get
    End Property

#Region "Interfaces"

    ''' <summary>
    ''' The copy has no Workbook; InitWorkbook sets it when the cloned sheets are attached to a
    ''' workbook.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim objS As New CSheet With {.Name = Name,
                                     .OriginalName = OriginalName,
                                     .Cells = CType(Cells.Clone, CCells)}
        ' Needed because CCells.Clone returns a collection with no sheet, and later single-cell
        ' adds and blank-cell creation read this link.
        objS.Cells.Worksheet = objS
        Return objS
    End Function

#End Region

End Class

''' <summary>
''' The workbook's sheet collection; Clone copies the sheets in batches on worker threads.
''' </summary>
<Serializable()> Public NotInheritable Class CSheets
    Inherits CCustomCollection(Of CSheet)
    Implements ICloneable

    ''' <summary>
    ''' A batch is handed to a new thread once it holds more sheets than this, so with the default
    ''' of 2 each thread clones 3 sheets.
    ''' </summary>
    Public Shared Thread_CloneSheetLimit As Integer = 2


    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                          ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' A stored sheet whose Name is Nothing is replaced by a new sheet named strKey, whatever
    ''' blnAddIfNotThere says. When the key is missing, the exception from the lookup or from
    ''' reading Name on a null result is caught; the Catch returns Nothing or adds a new sheet named
    ''' strKey, depending on the flag.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal strKey As String,
                                            ByVal blnAddIfNotThere As Boolean) As CSheet
        Get
            Try
                Dim oshtT As CSheet = CType(BaseGet(strKey),  _
                                       CSheet)
                If oshtT.Name Is Nothing Then
                    oshtT = New CSheet() With {.Name = strKey}
                    MyBase.BaseAdd(strKey, oshtT)
                End If
                Return oshtT
            Catch ex As Exception
                If Not blnAddIfNotThere Then Return Nothing
                Dim oshtNew As New CSheet() With {.Name = strKey}
                MyBase.BaseAdd(strKey, oshtNew)
                Return oshtNew
            End Try
        End Get
    End Property

#Region "Interfaces"
    ''' <summary>
    ''' Batches sheets by Thread_CloneSheetLimit. With 7 sheets and a limit of 2, threads clone
    ''' sheets 1 to 3 and 4 to 6, the calling thread clones sheet 7, and the method waits for all
    ''' threads before returning. All batches add to the same new collection, so the order of the
    ''' adds follows thread timing.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim objS As New CSheets

        Dim objSht As CSheet
        Dim stkThreads As New Stack(Of Thread)
        Dim objNewShts As List(Of CSheet) = Nothing
        For Each objSht In GetValues()
            If objNewShts Is Nothing Then
                objNewShts = New List(Of CSheet)
            End If
            objNewShts.Add(objSht)
            If objNewShts.Count > Thread_CloneSheetLimit Then
                Dim objCloneSheetsThread As New Thread(AddressOf CloneThread)
                Dim qCloneSheetsParams As New Queue()
                qCloneSheetsParams.Enqueue(objS)
                qCloneSheetsParams.Enqueue(objNewShts)
                objCloneSheetsThread.Start(qCloneSheetsParams)
                stkThreads.Push(objCloneSheetsThread)
                ' Starts a fresh batch, so the list just passed to the thread is not touched again
                ' here.
                objNewShts = Nothing
            End If
        Next
        'finish it off with the remainder
        If objNewShts IsNot Nothing AndAlso objNewShts.Count > 0 Then
            Dim qCloneSheetsParams As New Queue()
            qCloneSheetsParams.Enqueue(objS)
            qCloneSheetsParams.Enqueue(objNewShts)
            ' The remainder is cloned on the calling thread instead of starting another thread.
            CloneThread(qCloneSheetsParams)
            objNewShts = Nothing
        End If

        ' Waits so that the collection returned holds every cloned sheet.
        CUtils.WaitForThreadsToFinish(stkThreads)

        Return objS
    End Function

    ''' <summary>
    ''' Queue layout: first the target collection, then the list of sheets to clone into it.
    ''' </summary>
    Private Sub CloneThread(obj As Object)
        Dim qCloneSheetsParams As Queue = CType(obj, Queue)
        Dim objS As CSheets = CType(qCloneSheetsParams.Dequeue, CSheets)
        Dim objSheets As List(Of CSheet) = CType(qCloneSheetsParams.Dequeue, List(Of CSheet))

        For Each objSht As CSheet In objSheets
            objS.Add(CType(objSht.Clone, CSheet))
        Next
    End Sub

#End Region
End Class

''' <summary>
''' A cell value held as an object, plus a lazily computed numeric form of it.
''' </summary>
<Serializable()> Public Class CValue
    Implements ICloneable

    ''' <summary>
    ''' The raw value, which may be text, a number or Nothing.
    ''' </summary>
    Friend m_objValue As Object
    Private m_dblValue As Double
    ''' <summary>
    ''' Not serialized, so after loading it is False and the number is recomputed on the first
    ''' ValueDouble read.
    ''' </summary>
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Private m_blnDblSet As Boolean

    Public Sub New(ByVal val As Object)
        m_objValue = val
        m_blnDblSet = False
    End Sub

    ''' <summary>
    ''' Setting a new object clears the cache flag, so the next ValueDouble read converts the new
    ''' value.
    ''' </summary>
    Public Property ValueObject() As Object
        Get
            Return m_objValue
        End Get
        Set(ByVal Value As Object)
            m_objValue = Value
            m_blnDblSet = False
        End Set
    End Property

    ''' <summary>
    ''' Converts once with CUtils.ForceDouble using 0 as the fallback, caches the result and serves
    ''' it until the object changes.
    ''' </summary>
    Public Property ValueDouble() As Double
        Get
            If m_blnDblSet = False Then
                m_dblValue = CUtils.ForceDouble(m_objValue, 0)
                m_blnDblSet = True
            End If
            Return m_dblValue
        End Get
        Set(ByVal Value As Double)
            m_objValue = Value
            m_dblValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the cache flag as well, so the target gets the same cached number without converting
    ''' again.
    ''' </summary>
    Public Sub CopyFrom(ByVal objVal As CValue)
        m_objValue = objVal.m_objValue
        m_dblValue = objVal.m_dblValue
        m_blnDblSet = objVal.m_blnDblSet
    End Sub

#Region "Base Interfaces"

    ''' <summary>
    ''' Passes only the object, so the clone starts with an empty cache and converts on its first
    ''' numeric read.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New CValue(m_objValue)
    End Function

#End Region

End Class

''' <summary>
''' Holds the sheets, the list of functions the formulas use and the head of the calculation list;
''' it is saved and loaded in several formats by ToStream and FromStream.
''' </summary>
<Serializable()> Public Class CWorkbook
    Implements ICloneable, INamedObject

    ''' <summary>
    ''' Cells per serialized block in the custom format. FromStream uses the same value to count
    ''' blocks when reading, so it must match the value in use when the file was written.
    ''' </summary>
    Public Shared BlockCellCount As Integer = 25
    ''' <summary>
    ''' InitWorkbook starts a thread for each batch of more than this many sheets.
    ''' </summary>
    Public Shared Thread_SheetLimit As Integer = 2

    ''' <summary>
    ''' Custom saves write this list of names first and loads read it back, while the XML format
    ''' does not save it.
    ''' </summary>
    Public Sheets As New CSheets
    Public FunctionsUsed As New ArrayList
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public Name As String = ""
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public ID As Long = 0
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public Timers As New cCodeTimer
    ''' <summary>
    ''' Head of the doubly linked calculation list; the formula cells follow through
    ''' NextCalcListCell and point back through PrevCalcListCell. It is not serialized, so
    ''' FromStream rebuilds the links from the saved cell names.
    ''' </summary>
    <NonSerialized(), Xml.Serialization.XmlIgnore()>
    Public FirstCalcListCell As CCell = Nothing

    ''' <summary>
    ''' Times FromStream and ToStream; the pool's background thread reaches it too, so it is used
    ''' under its own lock.
    ''' </summary>
    Private Shared ReadOnly m_objTimer As New cCodeTimer

    Public Shared Sub ResetTimer()
        SyncLock m_objTimer
            m_objTimer.Reset()
        End SyncLock
    End Sub

    Public Shared Function GetStats() As String
        SyncLock m_objTimer
            Return m_objTimer.ToString
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts or ends the timed section strID.
    ''' </summary>
    Private Shared Sub Time(ByVal strID As String, ByVal blnStart As Boolean)
        SyncLock m_objTimer
            If blnStart Then m_objTimer.StartTimer(strID) Else m_objTimer.EndTimer(strID)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs once per process, so the shared timer starts empty.
    ''' </summary>
    Shared Sub New()
        ResetTimer()
    End Sub
    ''' <summary>
    ''' Every workbook starts with its own list head, marked not dirty.
    ''' </summary>
    Public Sub New()
        FirstCalcListCell = CCell.CreateNew(True)
        Me.FirstCalcListCell.IsDirty = False
    End Sub

    ''' <summary>
    ''' Raised only by Close.
    ''' </summary>
    Public Event Closing(ByVal objBook As CWorkbook)

    ''' <summary>
    ''' Writes UBound of the byte array, not its length, before the bytes themselves.
    ''' </summary>
    Private Sub AddStringToByteWriter(ByVal str As String, ByVal objBW As IO.BinaryWriter)
        Dim objBuf() As Byte = CUtils.StrToByteArray(str)
        objBW.Write(UBound(objBuf))
        objBW.Write(objBuf)
    End Sub

    ''' <summary>
    ''' Calls Compact on every cell's dependency list, over every sheet.
    ''' </summary>
    Public Sub Compact()
        'do a compacting of items
        Dim objSht As CSheet
        For Each objSht In Sheets.GetValues
            Dim objC As CCell
            For Each objC In objSht.Cells.GetCells
                objC.Deps.Compact()
            Next
        Next
    End Sub

#Region "Interfaces"
    ''' <summary>
    ''' Builds a new workbook from cloned sheets, resolves their tokens and references, then
    ''' rebuilds the calculation list in the same order as this workbook's list. FunctionsUsed is
    ''' assigned, not copied, so both workbooks share one ArrayList.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
#Region "Doing clone"
        CUtils.LogMessage("Start cloning WB", 0)
        Dim objWB As New CWorkbook
        objWB.FunctionsUsed = FunctionsUsed
        objWB.Name = Name
        objWB.Sheets = CType(Sheets.Clone, CSheets)
        'init WB 
        CUtils.LogMessage("Init WB", 0)

        'now do init sheets stuff
        objWB = InitWorkbook(objWB, True, False, False)
        CUtils.LogMessage("Build calc tree  WB", 0)
        'rebuild the calc tree (internals)

        'needs to be the first dependent
        objWB.FirstCalcListCell = CCell.CreateNew(True)
        ' Walks this workbook's list and links the same-named cell of the same-named sheet in the
        ' clone; every listed cell must therefore exist in the clone under its sheet name and cell
        ' name.
        Dim objPrevCell As CCell = objWB.FirstCalcListCell
        Dim objCurCell As CCell = Me.FirstCalcListCell.NextCalcListCell
        Dim objNewCell As CCell = Nothing
        While objCurCell IsNot Nothing
            objNewCell = objWB.Sheets(objCurCell.Worksheet.Name).Cells(objCurCell.Name)
            objPrevCell.NextCalcListCell = objNewCell
            objNewCell.PrevCalcListCell = objPrevCell
            objCurCell = objCurCell.NextCalcListCell
            objPrevCell = objNewCell
        End While
        CUtils.LogMessage("return WB", 0)
        Return objWB
#End Region
    End Function

    ''' <summary>
    ''' Runs on a worker thread or the calling thread for one batch of sheets. It needs each sheet's
    ''' Workbook already set, which InitWorkbook does before queuing the sheet.
    ''' </summary>
    Private Shared Sub InitSheet(objParam As Object)
        Dim lstShs As List(Of CSheet) = CType(objParam, List(Of CSheet))
        For Each objSheet As CSheet In lstShs
            objSheet.Cells.Worksheet = objSheet
            Dim objSC() As Object = objSheet.Cells.GetCells
            ' Also sets the cell back-links that CCells.Add(CCell()) and CCells.Clone leave unset.
            For Each objCell As CCell In objSC
                objCell.Worksheet = objSheet
                For Each objT As CExcelToken In objCell.ExcelTokens
                    If objT.Type = ExcelTokenType.ettRange Then
                        'optimise the cells method
                        objT.CellRef.GetCells(objSheet.Workbook)
                    ElseIf objT.Type = ExcelTokenType.ettFunction Then
                        'get the delegate from the function
                        objT.FunctionDelegate = CApplication.ExcelFunctions.GetFunctionDelegate(objT.Name)
                    ElseIf objT.Type = ExcelTokenType.ettInfixFunction Then
                        'get the delegate from the function
                        objT.FunctionDelegate = CApplication.ExcelFunctions.GetInfixFunctionDelegate(objT.Name)
                    End If
                Next
                'rebuild the deps
                For Each objDepRef As CCellRef In objCell.Deps
                    'builds up and caches all the cell references
                    objDepRef.GetCells(objSheet.Workbook)
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Attaches every sheet to objBook and resolves its cells in batches: a batch of more than
    ''' Thread_SheetLimit sheets goes to a new thread, the remainder runs on the calling thread, and
    ''' the call returns only after all threads finish. It returns the same workbook it was given.
    ''' </summary>
    Public Shared Function InitWorkbook(ByVal objBook As CWorkbook,
                                        ByVal blnInitAppProps As Boolean,
                                        ByVal blnInitDeps As Boolean,
                                        ByVal blnInitPreceds As Boolean) As CWorkbook
        Dim stkThreads As New Stack(Of Thread)
        Dim lstShs As List(Of CSheet) = Nothing
        ' Gives a workbook built without a list head one before anything uses it.
        If objBook.FirstCalcListCell Is Nothing Then objBook.FirstCalcListCell = CCell.CreateNew(True)
        For Each objSheet As CSheet In objBook.Sheets.GetValues()
            If lstShs Is Nothing Then
                lstShs = New List(Of CSheet)
            End If
            ' Set here, before the sheet is queued, because InitSheet passes Workbook to the
            ' reference lookups.
            objSheet.Workbook = objBook
            lstShs.Add(objSheet)
            If lstShs.Count > Thread_SheetLimit Then
                Dim objScanCalcTreeThread As New Thread(AddressOf InitSheet)
                objScanCalcTreeThread.Start(lstShs)
                stkThreads.Push(objScanCalcTreeThread)
                lstShs = Nothing
            End If
        Next
        If lstShs IsNot Nothing AndAlso lstShs.Count > 0 Then
            'finish the remainder
            InitSheet(lstShs)
            lstShs = Nothing
        End If

        CUtils.WaitForThreadsToFinish(stkThreads)

        Return objBook
    End Function

    ''' <summary>
    ''' Writes objBook to objStream in the chosen format and always returns 1; formats ending in
    ''' Zipped write through GZip.
    ''' </summary>
    Public Shared Function ToStream(ByVal objBook As CWorkbook, ByVal objStream As Stream, ByVal intFileFormat As enVBWorkbookFileFormat) As Int16
#Region "  to stream"
        Time("ToStream", True)
        Dim objS As Stream
        If intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatBinaryZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatXMLZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatASBinaryZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatFSBinaryZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatCustomZipped Then
            ' leaveOpen is True so that disposing the GZip wrapper at the end flushes the
            ' compressed data without closing the caller's stream.
            objS = New System.IO.Compression.GZipStream(objStream, System.IO.Compression.CompressionMode.Compress, True)
        Else
            objS = objStream
        End If


        If intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatBinary Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatBinaryZipped Then
#Region "   any serializable item"
            Dim objBinSer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            objBinSer.Serialize(objS, objBook)
#End Region
        ElseIf intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatASBinary _
            Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatASBinaryZipped Then

#Region "Alt serial"
            Dim objAS As New AltSerialize.AltSerializer With {.Stream = objS}
            objAS.Serialize(objBook, GetType(CWorkbook))
#End Region
        ElseIf intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatFSBinary _
             Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatFSBinaryZipped Then

#Region "Fast serial"
            Dim objFS As New AltSerialize.FastSerializer.SerializationWriter()
            objFS.WriteObject(objBook)
            Dim objData() As Byte = objFS.ToArray
            objS.Write(objData, 0, UBound(objData) + 1)
#End Region
        ElseIf intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatCustom _
            Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatCustomZipped Then

#Region "   custom, blocks"
            ' Custom layout: Int32 function count and each name; Int32 sheet count; per sheet its
            ' name, original name, Int32 cell count and then byte arrays, each a BinaryFormatter
            ' image of up to BlockCellCount cells; finally an Int64 formula count and a sheet name
            ' and cell key for each list entry.
            Dim objSW As New SerializationWriter(objS)
            Dim intNumFormulas As Long = 0
            Dim objSer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            'custom serialize of all the sheets
            'first write all the functions being used
            objSW.Write(objBook.FunctionsUsed.Count) 'number of functions used, then each function name as a string
            Dim strFUsed As String
            For Each strFUsed In objBook.FunctionsUsed
                objSW.Write(strFUsed)
            Next

            'build blocks of cells into each worksheet and write these out
            objSW.Write(objBook.Sheets.Count)
            Dim objShT As CSheet
            Dim objC As CCell
            For Each objShT In objBook.Sheets.GetValues()
                objSW.Write(objShT.Name)
                objSW.Write(objShT.OriginalName)
                objSW.Write(objShT.Cells.Count)
                Dim intI As Integer = 0
                ' One buffer per sheet that is reused for each block. That is possible because
                ' each full block is serialized at once, before its slots are overwritten.
                Dim objCurCells(0 To CWorkbook.BlockCellCount - 1) As CCell
                For Each objC In objShT.Cells.GetCells
                    'add it into the buffer
                    objCurCells(intI) = objC
                    intI += 1
                    If objC.HasFormula Then intNumFormulas += 1
                    ' With 60 cells and blocks of 25, two full blocks are written here and the
                    ' remaining 10 are written after the loop.
                    If intI = BlockCellCount Then
                        'write block out
                        Dim msT As New MemoryStream 'memory stream holding the serialised block of cells
                        objSer.Serialize(msT, objCurCells)
                        Dim objData() As Byte = msT.ToArray
                        objSW.Write(objData)
                        intI = 0
                    End If
                Next
                ' The buffer is resized to the remaining count, so stale cells left from the
                ' previous full block are not written again.
                If intI > 0 Then
                    'write out the remainder
                    Array.Resize(objCurCells, intI)
                    Dim msT As New MemoryStream 'memory stream holding the serialised block of cells
                    objSer.Serialize(msT, objCurCells)
                    Dim objData() As Byte = msT.ToArray
                    objSW.Write(objData)
                    intI = 0
                End If
            Next
            'need to write out the calc chain
            'just record the cell name in a calc chain, which holds every formula once it is built
            CApplication.InitCalculationList(objBook, False)
            ' The reader reads exactly this many name pairs, so the list built just above must
            ' hold exactly the cells counted by HasFormula. The list is rebuilt on the book being
            ' saved, so saving also resets its calculation list.
            objSW.Write(intNumFormulas)
            Dim objCurCell As CCell = objBook.FirstCalcListCell.NextCalcListCell
            While objCurCell IsNot Nothing
                objSW.Write(objCurCell.Worksheet.Name)
                ' Written in the same "R<row>C<col>" form the cell collections use as keys, so the
                ' loader can find the cell directly.
                objSW.Write("R" & objCurCell.Row & "C" & objCurCell.Column)
                objCurCell = objCurCell.NextCalcListCell
            End While
#End Region
        Else
            'do an xml serialisation
            Dim objSer As New Xml.Serialization.XmlSerializer(objBook.Sheets.GetType)
            objSer.Serialize(objS, objBook.Sheets)
        End If
        ' Only a wrapper created here is disposed; the caller's stream stays open.
        If objS IsNot objStream Then
            objS.Dispose()
        End If
        Time("ToStream", False)
        Return 1
#End Region
    End Function

    ''' <summary>
    ''' Reads a workbook in the given format and always finishes with InitWorkbook, so tokens and
    ''' references are resolved before the workbook is returned.
    ''' </summary>
    Public Shared Function FromStream(objStream As Stream, intFileFormat As enVBWorkbookFileFormat) As CWorkbook
        Time("FromStream", True)
        Dim objS As Stream
        If intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatBinaryZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatXMLZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatASBinaryZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatFSBinaryZipped _
        Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatCustomZipped Then
            objS = New System.IO.Compression.GZipStream(objStream, System.IO.Compression.CompressionMode.Decompress)
        Else
            ' Uncompressed input is read through a 200000-byte buffer.
            objS = New System.IO.BufferedStream(objStream, 200000)
        End If

        Dim objWB As CWorkbook
        If intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatBinary Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatBinaryZipped Then
            'use serializable
            Dim objBinSer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New CWorkbookBinder}
            objWB = CType(objBinSer.Deserialize(objS), CWorkbook)
        ElseIf intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatASBinary Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatASBinaryZipped Then
            Dim objAS As New AltSerialize.AltSerializer With {.Stream = objS}
            objWB = CType(objAS.Deserialize(GetType(CWorkbook)), CWorkbook)
        ElseIf intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatFSBinary Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatFSBinaryZipped Then
            Dim objRdr As New AltSerialize.FastSerializer.SerializationReader(objS)
            objWB = CType(objRdr.ReadObject(), CWorkbook)
        ElseIf intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatCustom _
            Or intFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatCustomZipped Then
#Region "   custom, blocks"
            'custom serialisation
            Dim objSR As New SerializationReader(objS)
            Dim blnLoadCellsOK As Boolean = True
            Dim objSer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            objWB = New CWorkbook
            'custom serialize of all the sheets
            'first read all the functions being used
            Dim intNFunc As Integer = objSR.ReadInt32
            Dim intF As Integer = 1
            While intF <= intNFunc
                'read each function name
                Dim strFUsed As String = objSR.ReadString
                objWB.FunctionsUsed.Add(strFUsed)
                intF += 1
            End While

            'read each sheets' cell blocks back in
            Dim intNumSheets As Integer = objSR.ReadInt32
            Dim intSheetNumber As Integer = 1
            Dim stkThreads As New Stack(Of Thread)
            ' All reads from objSR happen on this thread in file order; worker threads only
            ' deserialize byte arrays already read, so the reader stays sequential.
            While intSheetNumber <= intNumSheets
                Dim objShT As New CSheet
                objShT.Name = objSR.ReadString
                objShT.OriginalName = objSR.ReadString
                objWB.Sheets.Add(objShT)
                Dim intNumCells As Integer = objSR.ReadInt32
                Dim intNCells As Integer = 0
                'create collection, first cell just builds a collection
                objShT.Cells.Worksheet = objShT
                Dim qCellLoaderParams As New Queue
                qCellLoaderParams.Enqueue(objShT)
                ' Reads one block per BlockCellCount cells, rounding up: for 60 cells, after three
                ' blocks the count reaches 75, which is at least 60, and the loop stops.
                If intNumCells > 0 Then 'read each block in
                    While blnLoadCellsOK
                        Dim objData() As Byte
                        objData = objSR.ReadByteArray
                        qCellLoaderParams.Enqueue(objData)
                        intNCells += CWorkbook.BlockCellCount
                        If intNCells >= intNumCells Then Exit While
                    End While
                End If
                ' The queue always holds the sheet, so every sheet gets a thread, even one with no
                ' cells, whose loop then does nothing.
                If qCellLoaderParams.Count > 0 Then
                    Dim objParseCellBlockThread As New Thread(AddressOf LoadProcessCellsThread)
                    objParseCellBlockThread.Start(qCellLoaderParams)
                    stkThreads.Push(objParseCellBlockThread)
                End If
                intSheetNumber += 1
            End While
            ' Every sheet's cells must be loaded before references are resolved and the
            ' calculation list is linked by name.
            CUtils.WaitForThreadsToFinish(stkThreads)
            objWB = InitWorkbook(objWB, True, False, False)
            Try
                'insert of calc chain
                Dim NumFormulas As Int64 = objSR.ReadInt64
                Dim intFormulas As Int64 = 1
                Dim objPrevCell As CCell = objWB.FirstCalcListCell
                While intFormulas <= NumFormulas
                    Dim strWKey As String = objSR.ReadString
                    Dim strCell As String = objSR.ReadString
                    Dim objNextCell As CCell = objWB.Sheets(strWKey).Cells(strCell)
                    objPrevCell.NextCalcListCell = objNextCell
                    objNextCell.PrevCalcListCell = objPrevCell
                    objPrevCell = objNextCell
                    intFormulas += 1
                End While
            Catch ex As Exception
                Throw ex
            End Try
#End Region
        Else
            'xml
            Dim objRd As Xml.XmlReader = New Xml.XmlTextReader(objS) With {.DtdProcessing = Xml.DtdProcessing.Prohibit}
            Dim objDS As New System.Xml.Serialization.XmlSerializer(GetType(CSheets))
            objWB = New CWorkbook
            ' Only the sheets come from XML, so FunctionsUsed stays empty and the calculation list
            ' is not restored in this format.
            objWB.Sheets = CType(objDS.Deserialize(objRd), CSheets)
        End If
        objWB = InitWorkbook(objWB, True, False, False)
        Time("FromStream", False)
        Return objWB
    End Function

    ''' <summary>
    ''' Queue layout: the sheet first, then its serialized cell blocks in file order.
    ''' </summary>
    Private Shared Sub LoadProcessCellsThread(obj As Object)
        Dim qParams As Queue = CType(obj, Queue)
        Dim objSheet As CSheet = CType(qParams.Dequeue, CSheet)
        Dim objBinSer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New CWorkbookBinder}
        Do While qParams.Count > 0
            Dim objData() As Byte = CType(qParams.Dequeue, Byte())
            Dim ms As New MemoryStream
            ms.Write(objData, 0, UBound(objData) + 1)
            ' Rewinds after the write, otherwise Deserialize would start reading at the end of the
            ' data.
            ms.Position = 0
            Dim objBlockCells() As CCell = CType(objBinSer.Deserialize(ms), CCell())
            ' The block form of Add leaves each cell's Worksheet unset; InitSheet fills it in
            ' later.
            objSheet.Cells.Add(objBlockCells)
        Loop
    End Sub

    Public Sub Close()
        RaiseEvent Closing(Me)
    End Sub
#End Region

    Public ReadOnly Property ObjectName As String Implements INamedObject.ObjectName
        Get
            Return Name
        End Get
    End Property
End Class

''' <summary>
''' Lets BinaryFormatter build only the types a saved workbook holds: the engine's own, and the
''' framework's collections and comparers behind its keyed collections. A file that names any
''' other type is refused.
''' </summary>
Friend NotInheritable Class CWorkbookBinder
    Inherits System.Runtime.Serialization.SerializationBinder

    ''' <summary>
    ''' Matched against the full type name exactly, so only these framework types are allowed, and
    ''' no others.
    ''' </summary>
    Private Shared ReadOnly m_strFrameworkTypes As String() = {"System.Collections.ArrayList", "System.Collections.CaseInsensitiveComparer",
        "System.Collections.CaseInsensitiveHashCodeProvider", "System.Globalization.CompareInfo", "System.Globalization.TextInfo"}

    ''' <summary>
    ''' Resolves the type from the assembly-qualified name. A name that does not resolve is refused
    ''' as well, since the check needs a non-null type.
    ''' </summary>
    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim objType As Type = Type.GetType(typeName & ", " & assemblyName)
        ' Any type from the engine's own assembly is accepted; a framework type only when its full
        ' name is listed above.
        If objType IsNot Nothing AndAlso (objType.Assembly Is GetType(CWorkbook).Assembly OrElse Array.IndexOf(m_strFrameworkTypes, objType.FullName) >= 0) Then Return objType
        Throw New System.Runtime.Serialization.SerializationException("A workbook file may not hold the type " & typeName & ".")
    End Function
End Class
