' Runs a calculation job across a pool of worker threads, each with its own copy of the workbook
' at WorkbookPath. EnQueue clones a job's parameter NumThreads times and starts the pool if it is
' idle. Workers then repeatedly take a clone from the job's queue, run a batch of iterations on
' the child, store results and put the clone back until the child reports done. A maintainer
' thread tops up the pool, and a cleaner thread waits for the workers, stops the maintainer,
' clears the running flag and relaunches if clones are still waiting. The CApplication calculation
' flags are captured once at launch and restored by each worker as it ends.
Imports System.Threading
Imports SpreadsheetGear

Public Class CCalcThreadController
    ' Multi-thread calculation stuff
    Public Shared NumThreads As Integer = 4
    ''' <summary>
    ''' Iterations a worker runs on one clone before returning it to the queue, unless the child
    ''' reports done sooner.
    ''' </summary>
    Public Shared IterationsPerRun As Integer = 20
    ''' <summary>
    ''' Within a run, StoreResults is called after every this many iterations; with 20 and 2 that is
    ''' ten calls in the loop plus one after it, eleven per run when the child never finishes.
    ''' </summary>
    Public Shared IterationsPerSave As Integer = 2
    ''' <summary>
    ''' True from launch until the cleaner has seen the workers end; tested and set under the lock
    ''' on m_objThreadQ so that only one caller launches a pool.
    ''' </summary>
    Private Shared m_blnRunning As Boolean = False
    ''' <summary>
    ''' Jobs in the order queued; workers and the query methods walk ToArray snapshots of it rather
    ''' than the live queue.
    ''' </summary>
    Private Shared m_objThreadQ As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Threads launched for the current run. Finished threads stay here until the cleaner clears
    ''' the stack, so Count is the number launched, not the number alive.
    ''' </summary>
    Private Shared m_objThreads As Stack(Of Thread) = New Stack(Of Thread)
    Private Shared m_objCleanerThread As Thread
    Private Shared m_objMaintainerThread As Thread
    ''' <summary>
    ''' The calculation state saved when the workers are launched; each worker restores it when it
    ''' ends.
    ''' </summary>
    Private Shared m_blnDisableCalculation As Boolean
    Private Shared m_blnDisableCellChangeEvents As Boolean

    Public Shared WorkbookPath As String = ""

    ''' <summary>
    ''' Asks the child about the first queued item holding that same instance, passing all of its
    ''' clones; False when the instance was never queued.
    ''' </summary>
    Public Shared Function IsDone(ByVal objCalcThreadChild As ICalcThreadChild) As Boolean
        For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
            If objItem.CalcThreadChild Is objCalcThreadChild Then
                Return objItem.CalcThreadChild.IsDone(objItem.Params)
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sums iterations over every clone of the first matching item; four clones at 20 iterations
    ''' each give 80. Returns 0 when the instance is not queued.
    ''' </summary>
    Public Shared Function CurrentRun(ByVal objCalcThreadChild As ICalcThreadChild) As Integer
        For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
            If objItem.CalcThreadChild Is objCalcThreadChild Then
                Dim intResult As Integer = 0
                For Each objParam As CCalcThreadChildParam In objItem.Params
                    intResult += objParam.NumIterations
                Next
                Return intResult
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Passes the abort to the child for each matching item, not just the first; the worker threads
    ''' themselves are not stopped here.
    ''' </summary>
    Public Shared Sub Abort(ByVal objCalcThreadChild As ICalcThreadChild)
        For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
            If objItem.CalcThreadChild Is objCalcThreadChild Then
                objItem.CalcThreadChild.Abort(objItem.Params)
            End If
        Next
    End Sub

    Public Shared Sub Abort()
        For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
            objItem.CalcThreadChild.Abort(objItem.Params)
        Next
    End Sub

    ''' <summary>
    ''' Each clone goes into both ParamQueue, which the workers drain and refill, and Params, the
    ''' fixed list of all clones passed to every child callback. With NumThreads = 4 a job has four
    ''' clones.
    ''' </summary>
    Public Shared Function EnQueue(ByVal objCalcThreadChild As ICalcThreadChild, _
                            ByVal objCalcParam As CCalcThreadChildParam) As Integer
        Dim objItem As New CCalcThreadControllerItem
        objItem.CalcThreadChild = objCalcThreadChild
        For intCount As Integer = 1 To NumThreads
            Dim objNew As CCalcThreadChildParam = objCalcParam.Clone
            objItem.ParamQueue.Enqueue(objNew)
            objItem.Params.Add(objNew)
        Next
        m_objThreadQ.Enqueue(objItem)
        Start()
    End Function

    ''' <summary>
    ''' Only the caller that finds m_blnRunning False launches. The calculation flags are saved
    ''' here, before any worker sets DisableCalculation, so the workers restore the pre-launch
    ''' state.
    ''' </summary>
    Private Shared Sub Start()
        Try
            Dim blnLaunch As Boolean = False
            SyncLock m_objThreadQ
                If Not m_blnRunning Then
                    m_blnRunning = True
                    blnLaunch = True
                    m_blnDisableCalculation = CApplication.DisableCalculation
                    m_blnDisableCellChangeEvents = CApplication.DisableCellChangeEvents
                End If
            End SyncLock

            If blnLaunch Then
                m_blnRunning = True
                ' Counts from Count + 1, so the stack must be empty for a full pool to launch; the
                ' cleaner clears it before any relaunch.
                For intCount As Integer = m_objThreads.Count + 1 To NumThreads
                    Dim objNewThread As New Thread(AddressOf CalcThread)
                    objNewThread.Start()
                    objNewThread.Priority = ThreadPriority.Highest
                    m_objThreads.Push(objNewThread)
                Next

                ' The maintainer starts first, since the cleaner ends it once the workers are done.
                m_objMaintainerThread = New Thread(AddressOf ThreadMaintainer)
                m_objMaintainerThread.Start()

                m_objCleanerThread = New Thread(AddressOf ThreadCleaner)
                m_objCleanerThread.Start()
            End If
        Catch ex As Exception
            CUtils.LogMessage("CCalcThreadController: Start: Error: " & ex.Message & vbCrLf & vbCrLf & ex.ToString, MSG_LVL.ERR)
        End Try
    End Sub

    ''' <summary>
    ''' Every 20 seconds tops the pool up to NumThreads. Because finished workers remain on the
    ''' stack, it only adds threads when NumThreads has been raised above the number already
    ''' launched. It ends when the cleaner or Close aborts it.
    ''' </summary>
    Private Shared Sub ThreadMaintainer()
        Try
            Do While True
                ' Add new threads
                For intCount As Integer = m_objThreads.Count + 1 To NumThreads
                    Dim objNewThread As New Thread(AddressOf CalcThread)
                    objNewThread.Start()
                    objNewThread.Priority = ThreadPriority.Highest
                    m_objThreads.Push(objNewThread)
                Next

                Thread.Sleep(20000)
            Loop
        Catch ex As ThreadAbortException
            CUtils.LogMessage("CCalcThreadController: ThreadMaintainer: Aborted normally", MSG_LVL.DIAG)
        Catch ex As Exception
            CUtils.LogMessage("CCalcThreadController: ThreadMaintainer: Error: " & ex.Message & vbCrLf & vbCrLf & ex.ToString, MSG_LVL.ERR)
        End Try
    End Sub

    Private Shared Sub ThreadCleaner()
        Try
            ' Wait for all our threads to finish
            CUtils.WaitForThreadsToFinish(m_objThreads)
            ' Emptying the stack lets the next Start launch a full pool, since its loop starts
            ' from Count + 1.
            m_objThreads.Clear()

            ' Zap our maintainer thread
            m_objMaintainerThread.Abort()
            m_objMaintainerThread = Nothing

            ' Start quit'n
            SyncLock m_objThreadQ
                ' Cleared under the same lock Start uses, so the next EnQueue launches a fresh set
                ' of threads. A job queued while the workers were ending found them running, so a
                ' fresh set is launched here for its clones.
                m_blnRunning = False
                ' SyncLock is re-entrant for the same thread, so Start can take this lock again
                ' from here. It launches a new pool, maintainer and cleaner, and this cleaner then
                ' ends.
                For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
                    If objItem.ParamQueue.Count > 0 Then
                        Start()
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Threading.ThreadAbortException
            CUtils.LogMessage("CCalcThreadController: ThreadCleaner: Aborted normally", MSG_LVL.DIAG)
        Catch ex As Exception
            CUtils.LogMessage("CCalcThreadController: ThreadCleaner: Error: " & ex.Message & vbCrLf & vbCrLf & ex.ToString, MSG_LVL.ERR)
        End Try
    End Sub

    ''' <summary>
    ''' Each worker opens its own workbook, so the clone it runs is given a workbook no other thread
    ''' is using.
    ''' </summary>
    Private Shared Sub CalcThread(ByVal objParam As Object)
        Dim objWorkbook As IWorkbook = Nothing

        ' The state from before the launch, as another worker may already have changed it
        Dim blnDisableCalculation As Boolean = m_blnDisableCalculation
        Dim blnDisableCellChangeEvents As Boolean = m_blnDisableCellChangeEvents

        Try
            CUtils.LogMessage("CCalcThreadController: CalcThread: Trying to pen workbook: Thread ID: " & Thread.CurrentThread.ManagedThreadId, MSG_LVL.DIAG)
            objWorkbook = Factory.GetWorkbook(WorkbookPath) ' Open our workbook here
            Call CReferences.AddedCustomFormula(objWorkbook)

            ' Disable triggering any formula that might be recalced
            CApplication.DisableCalculation = True

            ' Works only through the jobs present when this worker started; a job queued later is
            ' picked up by the pool the cleaner relaunches.
            For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
                Do
                    Dim objChildParam As CCalcThreadChildParam
                    ' Every worker drains the same queue, so a clone is taken under its lock.
                    SyncLock objItem.ParamQueue
                        ' An empty queue only means no clone is waiting. Clones held by other
                        ' workers are requeued and taken again by those same workers, which loop
                        ' back here.
                        If objItem.ParamQueue.Count = 0 Then Exit Do
                        objChildParam = objItem.ParamQueue.Dequeue
                    End SyncLock
                    objChildParam.Workbook = objWorkbook

                    Call objItem.CalcThreadChild.RunInit(objChildParam, objItem.Params)

                    Dim intLoopCount As Integer = 0
                    For intCount As Integer = 1 To IterationsPerRun
                        Call objItem.CalcThreadChild.RunOneIteration(objChildParam, objItem.Params)
                        objChildParam.NumIterations += 1
                        intLoopCount += 1
                        ' The done check comes before the periodic save, so the iteration that
                        ' finishes the job is saved only by the StoreResults after the loop.
                        If objItem.CalcThreadChild.IsDone(objItem.Params) Then
                            Exit For
                        ElseIf intLoopCount >= IterationsPerSave Then
                            Call objItem.CalcThreadChild.StoreResults(objChildParam, objItem.Params)
                            intLoopCount = 0
                        End If
                    Next

                    ' Save it back
                    objChildParam.Workbook = Nothing
                    Call objItem.CalcThreadChild.StoreResults(objChildParam, objItem.Params)

                    ' If we haven't finished, then put it back on the queue
                    If Not objItem.CalcThreadChild.IsDone(objItem.Params) Then
                        SyncLock objItem.ParamQueue
                            objItem.ParamQueue.Enqueue(objChildParam)
                        End SyncLock
                    End If
                Loop
            Next

            ' Only needs to be done once on a given thread so on close we clean up
            objWorkbook.Close()
            objWorkbook = Nothing

            ' Each exit path, whether normal, aborted or failed, closes the workbook and restores
            ' both flags to the values saved at launch.
            CApplication.DisableCalculation = blnDisableCalculation
            CApplication.DisableCellChangeEvents = blnDisableCellChangeEvents
        Catch ex As ThreadAbortException
            If objWorkbook IsNot Nothing Then
                objWorkbook.Close()
                objWorkbook = Nothing
            End If
            CApplication.DisableCalculation = blnDisableCalculation
            CApplication.DisableCellChangeEvents = blnDisableCellChangeEvents
        Catch ex As Exception
            CUtils.LogMessage("CCalcThreadController: CalcThread: Error: " & ex.Message & vbCrLf & vbCrLf & ex.ToString, MSG_LVL.ERR)
            If objWorkbook IsNot Nothing Then
                objWorkbook.Close()
                objWorkbook = Nothing
            End If
            CApplication.DisableCalculation = blnDisableCalculation
            CApplication.DisableCellChangeEvents = blnDisableCellChangeEvents
        End Try
    End Sub

    ''' <summary>
    ''' The cleaner is aborted before the workers, so it cannot see them end and call Start again.
    ''' On Error Resume Next lets each remaining step run even if one abort fails.
    ''' </summary>
    Public Overloads Shared Sub Close()
        On Error Resume Next
        If m_objCleanerThread IsNot Nothing Then m_objCleanerThread.Abort()
        If m_objMaintainerThread IsNot Nothing Then m_objMaintainerThread.Abort()

        If m_objThreads IsNot Nothing Then
            Dim objThread As Thread
            For Each objThread In m_objThreads
                If objThread.IsAlive Then objThread.Abort()
            Next
        End If

        If m_objThreadQ IsNot Nothing Then
            For Each objItem As CCalcThreadControllerItem In m_objThreadQ.ToArray
                objItem.CalcThreadChild.Abort(objItem.Params)
            Next
        End If
    End Sub
End Class
