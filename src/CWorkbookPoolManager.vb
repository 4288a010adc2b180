' Keeps, for each workbook file path, one master CWorkbook loaded from disk and a stock of its
' clones that callers check out and give back. BackgroundProcess runs on its own thread: it loads
' registered paths into m_objPrimary and tops up m_objSharedAvailable with clones.
' OpenWorkbookPooled takes a clone out and hooks its Closing event, so that HandleWorkbookClosing
' puts the clone back, while m_objSharedUsed counts the checked-out books per path. All state is
' Shared, and the three pool collections are created only by Reset, so the other members read them
' only after Reset has run.
Imports System.Collections.Generic
Imports AltSerialize.SerializationManager

Public Class CWorkbookPoolManager

    ''' <summary>
    ''' Master workbooks keyed by file path; each is loaded from disk once and only cloned
    ''' afterwards.
    ''' </summary>
    Private Shared m_objPrimary As Collection
    ''' <summary>
    ''' Number of checked-out books per path, stored as a plain number under the path key and
    ''' rewritten by CountUsed.
    ''' </summary>
    Private Shared m_objSharedUsed As Collection
    ''' <summary>
    ''' For each path, an inner Collection of idle clones keyed "B" plus the clone ID; a path with
    ''' no idle clone has no entry here at all.
    ''' </summary>
    Private Shared m_objSharedAvailable As Collection
    Private Shared m_objPrimaryFilesToLoad As New Collection    'list of all primary workbooks requested to initiate pooling.

    ''' <summary>
    ''' Upper bound on the idle clones per path, and on the clones one background pass adds for a
    ''' path.
    ''' </summary>
    Public Shared MaxCacheCount As Int16 = 20
    Public Shared MaxTotalCount As Int16 = 100
    ''' <summary>
    ''' Last ID handed out; Reset leaves it alone, so IDs stay unique across resets and start at 1,
    ''' which leaves 0 for books outside the pool.
    ''' </summary>
    Public Shared NumBooksCreated As Long = 0

    ''' <summary>
    ''' Thread of the current background pass; a pass runs through once and then ends.
    ''' </summary>
    Private Shared m_objBkgProcess As Threading.Thread

    ''' <summary>
    ''' Registers a path once, keyed by itself, and starts a new background pass only when no pass
    ''' thread is alive.
    ''' </summary>
    Public Shared Sub AddPoolableFile(ByVal strFile As String)
        If m_objPrimaryFilesToLoad.Contains(strFile) = False Then
            m_objPrimaryFilesToLoad.Add(strFile, strFile)
        End If

        'check if need to kick off a workbook pooling process:
        If m_objBkgProcess Is Nothing OrElse m_objBkgProcess.IsAlive = False Then
            Abort()
            m_objBkgProcess = New Threading.Thread(AddressOf BackgroundProcess)
            m_objBkgProcess.Start()
        End If

    End Sub

    ''' <summary>
    ''' Replaces all three pool collections with empty ones, stops any running pass and starts a
    ''' fresh one; m_objPrimaryFilesToLoad is kept, so the new pass reloads every registered path
    ''' from disk.
    ''' </summary>
    Public Shared Sub Reset()
        m_objSharedUsed = Nothing
        m_objSharedAvailable = Nothing
        m_objPrimary = Nothing
        m_objPrimary = New Collection
        m_objSharedUsed = New Collection
        m_objSharedAvailable = New Collection

        Abort()


        m_objBkgProcess = New Threading.Thread(AddressOf BackgroundProcess)
        m_objBkgProcess.Start()

    End Sub

    Public Shared Sub Abort()
        ' Errors raised while aborting the thread are ignored.
        On Error Resume Next
        If m_objBkgProcess IsNot Nothing AndAlso m_objBkgProcess.IsAlive Then
            m_objBkgProcess.Abort()
        End If
    End Sub
    ''' <summary>
    ''' Builds one line per master book; for example, 3 idle and 2 checked out gives "ID: 1 --&gt;
    ''' 3/5", where the second number is idle plus in use.
    ''' </summary>
    Public Shared Function GetBackgroundProcessStatus() As String
        Dim strR As String = ""
        For Each objW As CWorkbook In m_objPrimary

            Dim intNumberInUse As Integer = 0
            Dim intNumberAvailable As Integer = 0


            If m_objSharedUsed.Contains(objW.Name) Then
                intNumberInUse = m_objSharedUsed.Item(objW.Name)
            End If

            If m_objSharedAvailable.Contains(objW.Name) Then
                intNumberAvailable = CType(m_objSharedAvailable.Item(objW.Name), Collection).Count
            End If

            strR = strR & "ID: " & objW.ID & " --> " & intNumberAvailable & "/" & intNumberAvailable + intNumberInUse & vbNewLine
        Next
        Return strR
    End Function

    ''' <summary>
    ''' Reads and deserializes one file without using the pool; the stream is closed even when
    ''' FromStream throws, and the exception then reaches the caller.
    ''' </summary>
    Public Shared Function OpenWorkbook(ByVal strPath As String, Optional ByVal intFormat As enVBWorkbookFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatXML) As CWorkbook

        CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbook: Request to open workbook:" & strPath & " , format:" & intFormat, MSG_LVL.DIAG)
        Dim fs As New IO.FileStream(strPath, IO.FileMode.Open, IO.FileAccess.Read)
        Dim objBook As CWorkbook
        Try
            objBook = CWorkbook.FromStream(fs, intFormat)
        Finally
            fs.Close()
        End Try
        ' Name is set to the path because every pool collection is keyed by Name.
        objBook.Name = strPath
        Return objBook

    End Function

    ''' <summary>
    ''' Returns an idle clone for the path, registering the path and waiting for the master copy and
    ''' for a clone as needed; a book taken from the pool goes back on Closing, while the fallback
    ''' books carry ID 0 and are never pooled.
    ''' </summary>
    Public Shared Function OpenWorkbookPooled(ByVal strPath As String, Optional ByVal intFormat As enVBWorkbookFileFormat = enVBWorkbookFileFormat.enVBWBFileFormatXML) As CWorkbook
        Dim objBookI As CWorkbook = Nothing

        CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Request to open workbook:" & strPath, MSG_LVL.DIAG)

        Dim intWaitPrimary As Integer = 0
        Dim objAvailableCol As Collection

        ' A path that is not yet registered is registered here, and the loop then waits for the
        ' background pass to load it. Only a failed registration exits with Nothing.
        Do
            ' Locked so that checking and registering a new path happen as one step for callers
            ' that hold this lock.
            SyncLock m_objPrimaryFilesToLoad
                If m_objPrimaryFilesToLoad.Contains(strPath) = False Then
                    Try
                        AddPoolableFile(strPath)
                    Catch ex As Exception
                        Exit Do
                    End Try

                End If
            End SyncLock

            If m_objPrimary.Contains(strPath) Then
                Dim intWaitSharedAvailable As Integer = 0
                Do
                    ' Taking a clone and updating the count happen under the same lock that
                    ' HandleWorkbookClosing and BackgroundProcess use.
                    SyncLock (m_objSharedAvailable)
                        If m_objSharedAvailable.Contains(strPath) Then

                            objAvailableCol = m_objSharedAvailable.Item(strPath)
                            ' Collection indexes start at 1, so Item(Count) is the last idle clone
                            ' added, and clones are handed out last-in first-out.
                            objBookI = objAvailableCol.Item(objAvailableCol.Count)
                            objAvailableCol.Remove(objAvailableCol.Count)

                            ' The empty inner collection is dropped so that Contains at the check
                            ' above means at least one idle clone exists.
                            If objAvailableCol.Count = 0 Then
                                m_objSharedAvailable.Remove(strPath)
                            End If

                            ' HandleWorkbookClosing removes this handler again, so it is attached
                            ' once per checkout.
                            AddHandler objBookI.Closing, AddressOf HandleWorkbookClosing
                            CountUsed(strPath, 1)

                            CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Book opened id=" & CStr(objBookI.ID) & " count= " & CStr(objAvailableCol.Count) & " wait iteration: " & CStr(intWaitSharedAvailable), MSG_LVL.DIAG)
                            ' Leaving the loop inside SyncLock releases the lock.
                            Exit Do

                        End If
                    End SyncLock
                    ' Polls every 200 ms, logs at 5, 20 and 50 polls (1 s, 4 s, 10 s), and gives
                    ' up at 500 polls (100 s).
                    System.Threading.Thread.Sleep(200)
                    intWaitSharedAvailable += 1

                    If intWaitSharedAvailable = 500 Then
                        CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for avaialble pooled workbook for too long. time=: " & intWaitSharedAvailable * 0.2 & ". Abandoning request and creating a non-poolable workbook. The performance of the site will be degraded till action is taken..", 3)
                        ' The fallback clone gets ID 0, no Closing handler and no used count, so
                        ' it never enters the pool.
                        objBookI = CType(m_objPrimary.Item(strPath), CWorkbook).Clone()
                        objBookI.ID = 0
                        Exit Do

                    ElseIf intWaitSharedAvailable = 50 Then
                        CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for avaialble pooled workbook for too long. time=: " & intWaitSharedAvailable * 0.2 & ". This probably means too many accesses to model section or failure in the pooling mechnaism.", MSG_LVL.ERR)

                    ElseIf intWaitSharedAvailable = 20 Then
                        CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for avaialble pooled workbook for long. time=: " & intWaitSharedAvailable * 0.2 & ". Will wait bit longer.", MSG_LVL.DIAG)

                    ElseIf intWaitSharedAvailable = 5 Then
                        CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for avaialble pooled workbook for some time. time=: " & intWaitSharedAvailable * 0.2 & ". Will wait bit longer.", MSG_LVL.DIAG)

                    End If
                Loop
                'exit primary .contains:
                Exit Do

            End If
            ' Waits in 400 ms steps for the background pass to load the master copy. After 500
            ' steps (200 s) it loads the file directly. A pass that ended before it loaded this
            ' path, as one registered after its loading phase, is followed by a fresh one.
            SyncLock m_objPrimaryFilesToLoad
                ' Calling AddPoolableFile again starts a new pass if the last one has ended.
                AddPoolableFile(strPath)
            End SyncLock
            System.Threading.Thread.Sleep(400)
            intWaitPrimary += 1

            If intWaitPrimary = 500 Then
                CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for primary pooled workbook for too long. time=: " & intWaitPrimary * 0.2 & ". Abandoning request and creating a non-poolable workbook. The performance of the site will be degraded till action is taken..", 3)
                ' Loaded directly from disk in the same Custom format the background pass uses.
                objBookI = OpenWorkbook(strPath, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
                objBookI.ID = 0
                Exit Do

            ElseIf intWaitPrimary = 20 Then
                CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for primary pooled workbook for too long. time=: " & intWaitPrimary * 0.2 & ".  This is likely caused by too many accesses after a restart to the application.", MSG_LVL.ERR)

            ElseIf intWaitPrimary = 10 Then
                CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for primary pooled workbook for long. time=: " & intWaitPrimary * 0.2 & ". Will wait bit longer.", MSG_LVL.DIAG)


            ElseIf intWaitPrimary = 5 Then
                CUtils.LogMessage("CWorkbookPoolManager: OpenWorkbookPooled: Waiting for primary pooled workbook for some time. time=: " & intWaitPrimary * 0.2 & ". Will wait bit longer.", MSG_LVL.DIAG)

            End If

        Loop

        Return objBookI

    End Function

    ''' <summary>
    ''' Not locked; both callers run on the background pass thread.
    ''' </summary>
    Private Shared Function GetNextID() As Long
        NumBooksCreated += 1
        Return NumBooksCreated
    End Function

    ''' <summary>
    ''' Adds intDelta to the number of books of strPath that are out of the pool. Called under the
    ''' lock of m_objSharedAvailable.
    ''' </summary>
    Private Shared Sub CountUsed(ByVal strPath As String, ByVal intDelta As Integer)
        If m_objSharedUsed.Contains(strPath) Then
            intDelta += m_objSharedUsed.Item(strPath)
            m_objSharedUsed.Remove(strPath)
        End If
        m_objSharedUsed.Add(intDelta, strPath)
    End Sub

    ''' <summary>
    ''' Returns a closed, checked-out book to its path's idle collection, and creates that
    ''' collection if the path had none.
    ''' </summary>
    Private Shared Sub HandleWorkbookClosing(ByVal objBook As CWorkbook)
        Try
            SyncLock m_objSharedAvailable

                Dim objAvailableCol As Collection

                If m_objSharedAvailable.Contains(objBook.Name) Then
                    objAvailableCol = m_objSharedAvailable.Item(objBook.Name)
                Else
                    objAvailableCol = New Collection()
                    m_objSharedAvailable.Add(objAvailableCol, objBook.Name)
                End If

                ' Unhooked first, so a later close of the same book does not return it again
                ' unless it has been checked out anew.
                RemoveHandler objBook.Closing, AddressOf HandleWorkbookClosing

                ' Books with ID 0, and books already stored under their key, are skipped, so the
                ' used count falls only for books actually returned.
                If objAvailableCol.Contains("B" & objBook.ID) = False And objBook.ID > 0 Then
                    objAvailableCol.Add(objBook, "B" & objBook.ID)
                    CountUsed(objBook.Name, -1)
                    CUtils.LogMessage("CWorkbookPoolManager: HandleWorkbookClosing: Book added back id=" & CStr(objBook.ID) & " count= " & CStr(objAvailableCol.Count), MSG_LVL.DIAG)
                End If
            End SyncLock
        Catch ex As Exception
            ' Errors are logged here and not rethrown to the code that raised Closing.
            CUtils.LogMessage("CWorkbookPoolManager: HandleWorkbookClosing: Error: " & ex.Message, MSG_LVL.ERR)
        End Try
    End Sub

    ''' <summary>
    ''' One pass first loads each registered path that has no master yet, in Custom format and with
    ''' a fresh ID; it then adds clones for each master until that master's idle count reaches
    ''' MaxCacheCount. More clones need another pass, started by AddPoolableFile or Reset.
    ''' </summary>
    Private Shared Sub BackgroundProcess()

        Try

            Dim strP As String

            If m_objPrimaryFilesToLoad.Count > 0 Then
                For Each strP In m_objPrimaryFilesToLoad
                    If m_objPrimary.Contains(strP) = False Then
                        Dim obj = OpenWorkbook(strP, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
                        obj.ID = GetNextID()
                        Try
                            ' A duplicate-key error here is ignored, which leaves the first master
                            ' in place.
                            m_objPrimary.Add(obj, strP)
                        Catch ex As Exception

                        End Try

                    End If
                Next
            End If    'objprimaryfilestoload count
            If m_objPrimary.Count > 0 Then

                For intPrimary As Long = 1 To m_objPrimary.Count
                    Dim objW As CWorkbook = m_objPrimary.Item(intPrimary)

                    ' Each turn recounts under the lock and adds at most one clone; for example,
                    ' with 15 idle and MaxCacheCount 20, the first five turns add one each and the
                    ' rest add none.
                    For intClone As Int32 = 1 To MaxCacheCount

                        Dim intNumberInUse As Integer = 0
                        Dim intNumberAvailable As Integer = 0


                        Dim objAvailableCol As Collection

                        SyncLock (m_objSharedAvailable)

                            If m_objSharedAvailable.Contains(objW.Name) Then
                                objAvailableCol = m_objSharedAvailable.Item(objW.Name)
                                intNumberAvailable = objAvailableCol.Count
                                intNumberInUse += intNumberAvailable
                            End If


                            'check if available is smaller than Max cache count only then add.
                            'in principle this should always be smaller thans so, but this check is done anyway to prevent too many workbooks.
                            If intNumberAvailable < MaxCacheCount Then

                                CUtils.LogMessage("CWorkbookPoolManager: BackgroundProcess: Adding a new pooled workbook. Curcount=" & CStr(intNumberAvailable) & ", max=" & CStr(MaxCacheCount), 0)
                                Dim objClone As CWorkbook = objW.Clone
                                ' The new ID keeps the "B" key unique within the inner collection.
                                objClone.ID = GetNextID

                                If m_objSharedAvailable.Contains(objClone.Name) = False Then
                                    m_objSharedAvailable.Add(New Collection, objClone.Name)
                                End If

                                objAvailableCol = m_objSharedAvailable.Item(objClone.Name)

                                If objAvailableCol.Contains("B" & objClone.ID) = False Then
                                    objAvailableCol.Add(objClone, "B" & objClone.ID)
                                End If

                                CUtils.LogMessage("CWorkbookPoolManager: BackgroundProcess: Book pooled id=" & CStr(objClone.ID) & " count= " & CStr(objAvailableCol.Count), MSG_LVL.DIAG)

                            End If
                        End SyncLock
                    Next
                Next
            End If
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' An abort from Abort or Reset ends the pass without a log entry; any other error is
            ' logged in full and also ends the pass.
            CUtils.LogMessage("CWorkbookPoolManager: BackgroundProcess: Error occured in background workbook pooling class: Error: " & ex.Message & vbNewLine & vbNewLine & ex.ToString, MSG_LVL.ERR)
        End Try


    End Sub

End Class
