Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization

''' <summary>
''' A named model value: either a variable holding Value itself, or a set of sheet cells. It also
''' carries a section, a format type and a precision.
''' </summary>
<Serializable()> _
Public Class CReference
    Public Name As String
    Public Section As String
    Public Cells As CReferenceCells
    Public RefType As enReferenceType
    Public Value As Object
    Public FormatType As enCModelReferenceFormatType
    ''' <summary>
    ''' init stores -1 when no precision is given; the other constructors leave it at 0.
    ''' </summary>
    Public Precision As Integer  '+++ Added for defining the precision/decimals of the reference


    Public Sub New()
        Cells = New CReferenceCells
    End Sub

    'Non-Variable Reference with a single cell
    Public Sub New(ByVal strName As String, ByVal strSection As String, ByVal objCellRef As CReferenceCell, Optional ByVal enRefType As enReferenceType = enReferenceType.refInput)
        Cells = New CReferenceCells
        Name = strName
        Section = strSection
        RefType = enRefType
        ' The key is the current count as text, so on a new collection this single cell is keyed
        ' "0".
        Cells.Add(CStr(Cells.Count), objCellRef)
    End Sub

    Public Sub New(ByVal strName As String, ByVal strSection As String, ByVal strSheet As String, ByVal intRowStart As Integer, ByVal intColStart As Short, ByVal intRowEnd As Integer, ByVal intColEnd As Short, Optional ByVal enRefType As enReferenceType = enReferenceType.refInput)
        Cells = New CReferenceCells
        init(strName, strSection, strSheet, intRowStart, intColStart, intRowEnd, intColEnd, enRefType)
    End Sub

    Public Sub New(ByVal strName As String, ByVal strSection As String, ByVal strSheet As String, ByVal intRowStart As Integer, ByVal intColStart As Short, ByVal intRowEnd As Integer, ByVal intColEnd As Short, ByVal enRefType As enReferenceType, ByVal mFormatType As enCModelReferenceFormatType)
        Cells = New CReferenceCells
        init(strName, strSection, strSheet, intRowStart, intColStart, intRowEnd, intColEnd, enRefType, mFormatType)
    End Sub

    Public Sub New(ByVal strName As String, ByVal strSection As String, ByVal strSheet As String, ByVal intRowStart As Integer, ByVal intColStart As Short, ByVal intRowEnd As Integer, ByVal intColEnd As Short, ByVal enRefType As enReferenceType, ByVal mFormatType As enCModelReferenceFormatType, ByVal mPrecision As Integer)
        Cells = New CReferenceCells
        init(strName, strSection, strSheet, intRowStart, intColStart, intRowEnd, intColEnd, enRefType, mFormatType, mPrecision)
    End Sub


    ''' <summary>
    ''' Adds cells column by column, with rows innermost; each cell is keyed by its position and
    ''' starts with an empty string. For rows 1–2 and columns 1–2, keys 0 to 3 hold R1C1, R2C1, R1C2
    ''' and R2C2, whereas CReferences.Add with a range orders the cells row by row.
    ''' </summary>
    Private Sub init(ByVal strName As String, ByVal strSection As String, ByVal strSheet As String, ByVal intRowStart As Integer, ByVal intColStart As Short, ByVal intRowEnd As Integer, ByVal intColEnd As Short, Optional ByVal enRefType As enReferenceType = enReferenceType.refInput, Optional ByVal mFormatType As enCModelReferenceFormatType = enCModelReferenceFormatType.None, Optional mPrecision As Integer = -1)
        Dim intCol As Short
        Dim intRow As Integer


        Name = strName
        Section = strSection
        RefType = enRefType
        FormatType = mFormatType
        Precision = mPrecision


        For intCol = intColStart To intColEnd
            For intRow = intRowStart To intRowEnd
                Cells.Add(CStr(Cells.Count), New CReferenceCell(strSheet, intRow, intCol, ""))
            Next
        Next
    End Sub

    ''' <summary>
    ''' A variable reference has no cells; CReferences.Value reads and writes this Value and ignores
    ''' the index.
    ''' </summary>
    Public Sub New(ByVal strName As String, ByVal strSection As String, ByVal objValue As Object)
        Cells = New CReferenceCells
        Name = strName
        Section = strSection
        Value = objValue
        RefType = enReferenceType.refVariable
        FormatType = enCModelReferenceFormatType.None
    End Sub

    Public Sub AddCells(ByVal objCellRef As CReferenceCell)
        ' Appends through the collection's single-argument Add, unlike the constructors, which key
        ' each cell by its position.
        Cells.Add(objCellRef)
    End Sub
End Class

''' <summary>
''' One sheet cell of a reference; Row and Col are one greater than the zero-based indexes
''' SpreadsheetGear uses, and LoadFromExternal and SaveToExternal subtract 1.
''' </summary>
<Serializable()> _
Public Class CReferenceCell
    Implements INamedObject

    Public Row As Integer
    Public Col As Short
    Public Sheet As String
    Public Value As Object
    Public shouldCalculate As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal strSheet As String, ByVal intRow As Integer, ByVal intCol As Short, Optional ByVal objValue As String = "")
        Row = intRow
        Col = intCol
        Sheet = strSheet
        ' Value starts as the given string, which defaults to empty, and shouldCalculate starts
        ' False.
        Value = objValue
        Me.shouldCalculate = False
    End Sub

    Public ReadOnly Property ObjectName() As String Implements INamedObject.ObjectName
        Get
            ' Gives Sheet!R<Row>C<Col>, for example Data!R3C2; CloneUpgradeVersion pairs old and
            ' new cells by this text.
            Return Sheet & "!R" & Row & "C" & Col
        End Get
    End Property
End Class

<Serializable()> _
Public Class CReferenceCells
    Inherits CCustomCollection(Of CReferenceCell)

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Deserialization constructor, handed straight to the base collection.
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Holds the named references of one model for a workbook file: it writes input values into a
''' SpreadsheetGear workbook, recalculates, reads the results back, and serializes itself to XML or
''' to Base64 binary.
''' </summary>
<Serializable()> _
Public Class CReferences
    Inherits NameObjectCollectionBase
    Implements ICloneable

    ''' <summary>
    ''' Set by the Value setter and by LoadFromReference; while it is True, reading a calculated
    ''' reference recalculates, provided no workbook is open.
    ''' </summary>
    Public IsDirty As Boolean = False     'has it been changed since the import or the last export?
    Public WorkbookPath As String = ""
    Public versionNumber As Integer = 0
    ''' <summary>
    ''' The open workbook is excluded from serialization, so deserialized copies, including Clone,
    ''' need it set again.
    ''' </summary>
    <NonSerialized(), XmlIgnore()> _
  Private _Workbook As IWorkbook = Nothing
    Public Shared BlockCellCount As Integer = 30000

    Public Property WorkBook() As IWorkbook
        Get
            Return Me._Workbook
        End Get

        Set(ByVal value As IWorkbook)
            Me._Workbook = value
        End Set
    End Property
    ' used for serialization
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' The key names written here must match those read by the serialization constructor; the
        ' workbook itself is not written.
        info.AddValue("path", Me.WorkbookPath)
        info.AddValue("dirty", Me.IsDirty)
        '+++ Update of Saving the version number
        info.AddValue("versionNumber", Me.versionNumber)
        MyBase.GetObjectData(info, context)
    End Sub
    ''' <summary>
    ''' The parameterless constructor that XmlSerializer needs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Optional ByVal strWorkbookPath As String = "")
        MyBase.New()
        WorkbookPath = strWorkbookPath
    End Sub

    Public Sub New(ByVal aWorkbook As IWorkbook)
        MyBase.New()
        WorkBook = aWorkbook
    End Sub

    ''' <summary>
    ''' Reads back the three keys that GetObjectData writes; a stream without "versionNumber" makes
    ''' GetInt32 throw.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' restore the object state
        MyBase.New(info, context)

        ' restore the other members
        Me.WorkbookPath = info.GetString("path")
        Me.IsDirty = info.GetBoolean("dirty")
        ' restore the new added member which is the model version number
        Me.versionNumber = info.GetInt32("versionNumber")
    End Sub

    'Proper way to close workbook. Sets variables back to defaults.
    Public Sub CloseWorkbook()
        ' Acts only when a workbook is open, and clears the dirty flag along with it.
        If Me.WorkBook IsNot Nothing Then
            Me.IsDirty = False
            Me.WorkBook.Close()
            Me.WorkBook = Nothing
        End If
    End Sub

    Public ReadOnly Property RefWorkbook() As IWorkbook
        Get
            ' On first use, opens the workbook at WorkbookPath, registers mydiscount and writes
            ' the inputs, but does not calculate; the workbook then stays in WorkBook until it is
            ' closed, and later reads return it as is.
            If Me.WorkBook Is Nothing Then
                CUtils.LogMessage("Recalculation: Start")
                Me.WorkBook = Factory.GetWorkbook(Me.WorkbookPath)
                '+++ Adding the formula in the Workbooks
                CReferences.AddedCustomFormula(Me.WorkBook)
                CUtils.LogMessage("Recalculation: Save to external")
                Me.SaveToExternal()
            End If
            Return Me.WorkBook
        End Get
    End Property

    Default Public Property Value(ByVal strName As String, ByVal intIndex As Integer) As Object
        Get
            ' A missing name makes Item return Nothing, so the RefType check below throws; the
            ' index is ignored for variables.
            Dim objRef As CReference = Item(strName)
            Dim objCellRef As CReferenceCell = Nothing

            ' Only non-variable references have cells to look up.
            If objRef.RefType <> enReferenceType.refVariable Then
                objCellRef = objRef.Cells(intIndex)
            End If

            If objRef.RefType = enReferenceType.refVariable Then
                Return objRef.Value
            ElseIf objRef.RefType = enReferenceType.refInput Then
                Return objCellRef.Value
            ElseIf Not Me.IsDirty And CModel.msLiveRecalc Then
                Return objCellRef.Value
            Else
                'This code handles the case where a cell has changed

                'Create a workbook if one does not exists already
                If Me.WorkBook Is Nothing Then
                    CUtils.LogMessage("Recalculation: Start")
                    Me.WorkBook = Factory.GetWorkbook(Me.WorkbookPath)

                    '+++ Adding the formula in the Workbooks
                    CReferences.AddedCustomFormula(Me.WorkBook)

                    Try
                        ' Inputs must be written before Calculate and results read after it; the
                        ' workbook set is switched back to manual once they have been read.
                        Me.WorkBook.WorkbookSet.Calculation = Calculation.Automatic
                        CUtils.LogMessage("Recalculation: Save to external")
                        Me.SaveToExternal()
                        CUtils.LogMessage("Recalculation: Calculate")
                        Me.WorkBook.WorkbookSet.Calculate()
                        CUtils.LogMessage("Recalculation: Load from external")
                        Me.LoadFromExternal()
                        Me.WorkBook.WorkbookSet.Calculation = Calculation.Manual
                    Finally
                        ' Closed even when a step throws, so the next read recalculates again.
                        CUtils.LogMessage("Recalculation: Cleaning")
                        Me.WorkBook.Close()
                        Me.WorkBook = Nothing
                    End Try
                    ' Reached only when the recalculation finished without an exception, so a
                    ' failed run leaves IsDirty set.
                    Me.IsDirty = False
                End If
                Return objCellRef.Value
            End If
        End Get
        Set(ByVal value As Object)
            ' A variable stores the value directly and never marks the collection dirty; a cell
            ' changes only when the ForceString text differs, and only then does IsDirty become
            ' True.
            Dim objRef As CReference = Item(strName)
            If objRef.RefType = enReferenceType.refVariable Then
                objRef.Value = value
            Else
                Dim objCellRef As CReferenceCell
                objCellRef = objRef.Cells(intIndex)
                If CUtils.ForceString(objCellRef.Value) <> CUtils.ForceString(value) Then
                    objCellRef.Value = value
                    If IsDirty = True Then
                        'nothing needed to be done
                    Else
                        IsDirty = True
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The reference at intIndex; XmlSerializer needs a default accessor by index.
    ''' </summary>
    Default Public ReadOnly Property Value(ByVal intIndex As Integer) As CReference
        Get
            ' The position follows the underlying name/object collection, which keeps references
            ' in the order they were added.
            Return Item(intIndex)
        End Get
    End Property

    ''' <summary>
    ''' An existing key is not replaced: the incoming reference's cells are appended to the stored
    ''' one, and the incoming name, type, section, value and format are dropped.
    ''' </summary>
    Public Overloads Sub Add(ByVal strKey As String, ByVal objCell As CReference)
        If BaseGet(strKey) Is Nothing Then
            BaseAdd(strKey, objCell)
        Else
            Dim objReference As CReference
            Dim objCellRef As CReferenceCell

            objReference = CType(BaseGet(strKey), CReference)

            For Each objCellRef In objCell.Cells.GetValues
                objReference.AddCells(objCellRef)
            Next
        End If
    End Sub

    Public Overloads Sub Add(ByVal objCell As CReference)
        ' Keys the reference by its own Name.
        Add(objCell.Name, objCell)
    End Sub

    ''' <summary>
    ''' A new key gets a reference with only its name and section set; then one empty cell is
    ''' appended per position, row by row with columns innermost, whether the key was new or
    ''' existing.
    ''' </summary>
    Public Overloads Sub Add(ByVal strKey As String, ByVal strSheet As String, ByVal strSection As String, ByVal intRowStart As Integer, ByVal intColStart As Short, ByVal intRowEnd As Integer, ByVal intColEnd As Short)
        Dim objReference As New CReference
        Dim intCol As Short
        Dim intRow As Integer
        Dim objCellRef As CReferenceCell

        If Not BaseGet(strKey) Is Nothing Then
            objReference = CType(BaseGet(strKey), CReference)
        Else
            objReference.Name = strKey
            objReference.Section = strSection
            BaseAdd(strKey, objReference)
        End If

        For intRow = intRowStart To intRowEnd
            For intCol = intColStart To intColEnd
                objCellRef = New CReferenceCell(strSheet, intRow, intCol, "")
                objReference.AddCells(objCellRef)
            Next
        Next
    End Sub

    Public Shadows Sub Remove(ByVal strKey As String)
        ' Removes by key only.
        Me.BaseRemove(strKey)
    End Sub


    Public Sub loadDefault(ByVal strPath As String)
        ' Opens the workbook at strPath and reads every reference's current cell value from it,
        ' without writing inputs or recalculating, then closes it.
        Me.WorkbookPath = strPath
        Me.WorkBook = Factory.GetWorkbook(Me.WorkbookPath)
        CReferences.AddedCustomFormula(Me.WorkBook)
        Me.LoadFromExternal()
        Me.WorkBook.Close()
        Me.WorkBook = Nothing
    End Sub


    Public Sub loadDefault(ByVal aWorkbook As IWorkbook, ByVal keepAlive As Boolean)
        ' Same as the path form, but with a workbook the caller supplies; with keepAlive the
        ' workbook stays in WorkBook, which also makes later reads of calculated values skip
        ' recalculation until it is closed.
        Me.WorkBook = aWorkbook
        CReferences.AddedCustomFormula(Me.WorkBook)
        Me.LoadFromExternal()

        If Not keepAlive Then
            Me.WorkBook.Close()
            Me.WorkBook = Nothing
        End If
    End Sub

    Public ReadOnly Property Item(ByVal strKey As String) As CReference
        Get
            Return CType(BaseGet(strKey), CReference)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal intIndex As Integer) As CReference
        Get
            Return CType(BaseGet(intIndex), CReference)
        End Get
    End Property

    Public Function GetCellRefs() As CReference()
        ' Snapshot array of the references in collection order; the loops in this class walk this
        ' array rather than the live collection.
        Dim arrValues As Object() = BaseGetAllValues()
        If arrValues IsNot Nothing Then
            Dim arrRefs As CReference() = CType(Array.CreateInstance(GetType(CReference), arrValues.Length), CReference())
            Array.Copy(arrValues, arrRefs, arrValues.Length)
            Return arrRefs
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies values by reference name and cell position from objReferences, either for every
    ''' section (empty string) or for one. Each failed value is logged and skipped, and IsDirty is
    ''' set at the end so the next calculated read recalculates.
    ''' </summary>
    Public Sub LoadFromReference(ByVal objReferences As CReferences, Optional ByVal strSection As String = "")
        'Loads all references from the objReferences collection if
        'the references had the same workbook as the one it's being loaded from

        Dim objCellRef As CReferenceCell
        Dim objRefCell As CReference
        Dim intIndex As Integer

        For Each objRefCell In Me.GetCellRefs
            If strSection = "" Or strSection = objRefCell.Section Then
                If objRefCell.RefType = enReferenceType.refVariable Then
                    'Try to copy the Variable
                    Try
                        ' Index 0 is ignored when the source entry is a variable; if the source
                        ' holds this name as a cell reference instead, the getter returns that
                        ' reference's first cell value.
                        objRefCell.Value = objReferences(objRefCell.Name, 0)
                    Catch ex As Exception
                        'Variables references might not be present
                        CUtils.LogMessage("LoadFromReference: Failed to read ref:" & objRefCell.Name & ", at refIndex:" & intIndex & " - this is most likely because it's an old scenario")
                    End Try
                Else
                    'loops through reference Cells
                    intIndex = 0
                    For Each objCellRef In objRefCell.Cells.GetValues
                        Try 'ERROR CORECTION
                            ' Reading goes through the source's getter, which can recalculate that
                            ' collection's workbook; writing goes through this setter, which marks
                            ' this collection dirty on a change.
                            Me(objRefCell.Name, intIndex) = objReferences(objRefCell.Name, intIndex)
                        Catch ex As Exception
                            'Sometimes the referencecells don't match. There is not an index for the ref cell, unless it is loaded from the current model.
                            'This usually happens when drugs are sitting in the drug db, and have not added the latest updates of the model from the datawarehouse
                            CUtils.LogMessage("LoadFromReference: Failed to read ref:" & objRefCell.Name & ", at refIndex:" & intIndex & " - this is most likely because it's an old scenario")
                            ' Could also occur if two reference cells are named the same.  Using Try/Catch here is likely the wrong workaround.
                        End Try
                        ' The position advances even after a failed copy, so later cells still
                        ' pair with the same positions in the source.
                        intIndex = intIndex + 1
                    Next
                End If
            End If
        Next

        Me.IsDirty = True
    End Sub

    'Loads all references from the worksheet
    Public Sub LoadFromExternal(Optional ByVal strSection As String = "")
        ' Reads every reference in the section, whatever its type, from the open WorkBook;
        ' variables have no cells, so nothing is read for them.
        Dim objCellRef As CReferenceCell
        Dim objRefCell As CReference
        CUtils.LogMessage("Loading from external: Start: " & strSection)
        For Each objRefCell In Me.GetCellRefs
            If strSection = "" Or strSection = objRefCell.Section Then
                'loops through reference Cells
                For Each objCellRef In objRefCell.Cells.GetValues
                    ' Row and Col are one-based while SpreadsheetGear's Cells indexer is
                    ' zero-based, so R1C1 reads Cells(0, 0), which is A1.
                    objCellRef.Value = Me.WorkBook.Worksheets(objCellRef.Sheet).Cells(objCellRef.Row - 1, objCellRef.Col - 1).Value
                Next
            End If
        Next
        CUtils.LogMessage("Loading from external: End: " & strSection)

    End Sub

    'Saves all references to the worksheet
    Public Sub SaveToExternal(Optional ByVal strSection As String = "")
        ' Starts as Nothing so that the Catch can name the last reference reached.
        Dim objRefCell As CReference = Nothing
        Dim objCellRef As CReferenceCell
        CUtils.LogMessage("Saving to external: Start: " & strSection)
        Try
            For Each objRefCell In Me.GetCellRefs
                ' Only input references are written; references of any other type are never pushed
                ' into the workbook.
                If objRefCell.RefType = enReferenceType.refInput Then
                    If strSection = "" Or strSection = objRefCell.Section Then
                        'loops through reference Cells
                        For Each objCellRef In objRefCell.Cells.GetValues
                            ' Uses the same one-based to zero-based shift as LoadFromExternal.
                            Me.WorkBook.Worksheets(objCellRef.Sheet).Cells(objCellRef.Row - 1, objCellRef.Col - 1).Value = objCellRef.Value
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            ' Rethrown as a new exception whose message has the failing reference's name appended.
            Throw New Exception(ex.Message & "  Ref: " & objRefCell.Name)
        End Try
        CUtils.LogMessage("Saving to external: End: " & strSection)

    End Sub

    Public Overloads Shared Function ToXML(ByVal objRefs As CReferences) As String
        ' XmlSerializer output returned as a string; a failure is rethrown carrying only its
        ' message.
        Try
            Dim objWriter As New System.IO.StringWriter(New System.Text.StringBuilder)
            Dim objSerializer As New XmlSerializer(objRefs.GetType())
            objSerializer.Serialize(objWriter, objRefs)
            Return objWriter.ToString
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Overloads Shared Function FromXML(ByVal strXML As String) As CReferences
        ' Any failure, including malformed XML, returns Nothing instead of throwing.
        Try
            Dim objReader As XmlReader = New XmlTextReader(New System.IO.StringReader(strXML))
            Dim objSerializer As New XmlSerializer(GetType(CReferences))
            Return CType(objSerializer.Deserialize(objReader), CReferences)
        Catch
            Return Nothing
        End Try
    End Function

    Public Overloads Shared Function ToBinaryString(ByVal objReferences As CReferences) As String
        ' Serializes with BinaryFormatter and returns the bytes as Base64; GetObjectData supplies
        ' the path, dirty flag and version alongside the base collection's entries.
        Dim objFormatter As BinaryFormatter = New BinaryFormatter
        Dim objMemStream As New System.IO.MemoryStream
        objFormatter.Serialize(objMemStream, objReferences)

        Return Convert.ToBase64String(objMemStream.ToArray)
    End Function

    Public Shared Function FromBinaryString(ByVal strBin As String) As CReferences
        ' Reverses ToBinaryString; text that is not valid Base64 makes Convert.FromBase64String
        ' throw.
        Dim objFormatter As BinaryFormatter = New BinaryFormatter
        Dim objMemStream As New System.IO.MemoryStream
        Dim byteArray() As Byte = Convert.FromBase64String(strBin)
        objMemStream.Write(byteArray, 0, byteArray.Length)
        objMemStream.Position = 0
        Return CType(objFormatter.Deserialize(objMemStream), CReferences)
    End Function

    ''' <summary>
    ''' Rebuilds this collection on the structure of updatedReferences (names, types, sections,
    ''' formats, precisions and cells), keeping input values from srcReferences where a matching
    ''' cell exists. When srcReferences is Nothing, nothing changes, not even the version.
    ''' </summary>
    Public Sub CloneUpgradeVersion(ByVal srcReferences As CReferences, ByVal updatedReferences As CReferences)
        If srcReferences IsNot Nothing Then

            ' updating the version to the last known version
            Me.versionNumber = updatedReferences.versionNumber

            ' clearing empty existing references

            ' starting from the latest version to copy the values of the cells from the current model into the upgraded version
            ' the full list of references from the update version is taken, and the copy of the reference values connect from the cell names (worksheet name + reference name)

            Me.BaseClear()
            Dim refs As KeysCollection = updatedReferences.Keys

            For x As Integer = 0 To refs.Count - 1

                Dim updatedRef As CReference = updatedReferences.Item(refs.Get(x))
                Dim oldRef As CReference = Nothing
                Dim newRef As New CReference
                ' A name missing from the source leaves oldRef Nothing, so that reference takes
                ' all of its values from updatedReferences.
                If (srcReferences.Item(updatedRef.Name) IsNot Nothing) Then
                    oldRef = srcReferences.Item(updatedRef.Name)
                End If

                ' copy the properties of the reference into the new one
                newRef.Cells = New CReferenceCells
                newRef.FormatType = updatedRef.FormatType
                newRef.Name = updatedRef.Name
                newRef.Precision = updatedRef.Precision
                newRef.RefType = updatedRef.RefType
                newRef.Section = updatedRef.Section
                newRef.Value = updatedRef.Value

                If updatedRef.Cells IsNot Nothing Then
                    For Each ind As String In updatedRef.Cells.Keys
                        Dim cell As CReferenceCell = updatedRef.Cells(ind)
                        Dim newCellRef As CReferenceCell = Nothing
                        Dim newCellObjectName As String = cell.ObjectName

                        newCellRef = New CReferenceCell()
                        newCellRef.Col = cell.Col
                        newCellRef.Row = cell.Row
                        newCellRef.Sheet = cell.Sheet
                        newCellRef.Value = cell.Value

                        ' Only input cells with a non-empty address whose reference also exists in
                        ' the source look for an old value. For example, new cell Data!R5C3 in
                        ' reference X takes the value of the old X cell whose ObjectName is also
                        ' Data!R5C3; a cell with no match keeps the updated value.
                        If updatedRef.RefType = enReferenceType.refInput AndAlso CUtils.ForceString(newCellObjectName, "") <> "" AndAlso oldRef IsNot Nothing AndAlso Not oldRef.Cells Is Nothing Then
                            For Each oldCellKey As String In oldRef.Cells.Keys
                                Dim oldCell As CReferenceCell = oldRef.Cells(oldCellKey)
                                If newCellObjectName.Equals(oldCell.ObjectName) Then
                                    ' copying here the value from the old cell into the new upgraded cell
                                    newCellRef.Value = oldCell.Value
                                    ' The first old cell with a matching address wins.
                                    Exit For
                                End If
                            Next
                        End If

                        newRef.AddCells(newCellRef)
                    Next
                End If

                ' Keyed by Name, so a Name already added here gets these cells appended instead of
                ' a second entry.
                Add(newRef)

            Next

        End If
    End Sub

    ''' <summary>
    ''' Registering the upgrading names in the references
    ''' </summary>
    Private Sub remap()
        ' Replaces each cell's sheet name through map; names that are not in its table stay as
        ' they are.
        Dim refs As CReference() = Me.GetCellRefs
        For Each r As CReference In refs
            For Each c As CReferenceCell In r.Cells.GetValues()
                c.Sheet = CReferences.map(c.Sheet)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Converting the model tabs names to "S#" and back the other way
    ''' </summary>
    Private Shared Function map(ByVal strName As String) As String
        ' The table is rebuilt on every call.
        Dim m As New Dictionary(Of String, String)
        m.Add("Introduction", "S1")
        m.Add("Overview", "S2")
        m.Add("Population", "S3")
        m.Add("Costs", "S4")
        m.Add("Utilization Scenarios", "S5")
        m.Add("Efficacy", "S6")
        m.Add("BI ROI Results", "S7")
        m.Add("BI Results", "S8")
        m.Add("ROI Results", "S9")
        m.Add("References", "S10")
        m.Add("Notes", "S11")
        m.Add("Safety Information", "S12")
        m.Add("Controls", "S13")
        m.Add("Model Tree", "S14")
        m.Add("Model Diagram", "S15")
        m.Add("Treatment Details", "S16")
        m.Add("FullResults", "S17")
        m.Add("BIM Report", "S18")
        m.Add("ROI Report", "S19")
        m.Add("Lookups", "S20")
        m.Add("IRR Calculations", "S21")
        m.Add("Reference Tables", "S22")
        m.Add("Drug Efficacy & Recidivism", "S23")

        ' The lookup uses only the inverted table, so a short code such as S3 returns its tab
        ' name, while full tab names and unknown text come back unchanged.
        Dim m2 As New Dictionary(Of String, String)
        For Each kv As KeyValuePair(Of String, String) In m
            m2.Add(kv.Value, kv.Key)
        Next
        If m2.ContainsKey(strName) Then
            Return m2(strName)
        Else
            Return strName
        End If

    End Function


    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Deep copy by a binary round trip; the workbook is not serialized, so the copy is pointed
        ' at the same workbook object afterwards.
        Dim objRefs As CReferences = CReferences.FromBinaryString(CReferences.ToBinaryString(Me))
        objRefs.WorkBook = Me.WorkBook
        objRefs.versionNumber = Me.versionNumber
        Return objRefs
    End Function

    ''' <summary>
    ''' Worksheet function mydiscount(periods, rate) returning the discount factor
    ''' (1/(1+rate))^periods; for example, (5, 0.1) gives (1/1.1)^5 ≈ 0.6209.
    ''' </summary>
    Public Class mydiscount
        Inherits CustomFunctions.Function
        ''' <summary>
        ''' The only instance, since the constructor is private; AddedCustomFormula registers this
        ''' object.
        ''' </summary>
        Public Shared mySingleton As New mydiscount
        Public Overrides Sub Evaluate(ByVal arguments As CustomFunctions.IArguments, ByVal result As CustomFunctions.IValue)

            ' Any argument count other than two yields a #REF! error.
            If arguments.Count = 2 Then
                Dim dblFactor As Double = 1 + arguments.GetNumber(1)
                dblFactor = 1 / dblFactor
                result.Number = Math.Pow(dblFactor, arguments.GetNumber(0))

            Else
                result.Error = ValueError.Ref
            End If
        End Sub
        Private Sub New() 'This prevents other apps from creating additional instances.
            ' Registered under the name mydiscount as invariant and returning a number.
            MyBase.New("mydiscount", Volatility.Invariant, CustomFunctions.ValueType.Number)
        End Sub
    End Class

    Public Shared Sub AddedCustomFormula(ByVal objWB As IWorkbook)
        ' Any exception from registering is discarded, so opening and recalculating carry on even
        ' if registration fails.
        Try
            objWB.WorkbookSet.Add(CReferences.mydiscount.mySingleton)
        Catch ex As Exception
        End Try
    End Sub


End Class
