Imports System.Threading
Imports Xunit

''' <summary>
''' Each test builds a new instance, so the constructor's controller settings and a freshly written
''' spreadsheet are in place before every test; the assembly-wide attribute keeps tests from running
''' in parallel against the controller's shared state.
''' </summary>
Public Class ThreadTests

    ''' <summary>
    ''' Each iteration writes the next period count into A1 of its param's workbook, calculates, and
    ''' keeps the period count with the discount factor that A3 computes; done once the iterations
    ''' over every clone reach Target, or once aborted. Once done, it queues Follower from its worker.
    ''' </summary>
    Private Class DiscountChild
        Implements ICalcThreadChild

        ''' <summary>
        ''' IsDone turns true once Iterations reaches this count.
        ''' </summary>
        Public Target As Integer
        ''' <summary>
        ''' Shared by every param of the child, so with two threads the count covers iterations on
        ''' all of them together.
        ''' </summary>
        Public Iterations As Integer = 0
        ''' <summary>
        ''' Each entry is {period count, discount factor read from A3}; appended only under the
        ''' SyncLock in StoreResults.
        ''' </summary>
        Public Stored As New List(Of Double())
        ''' <summary>
        ''' Set by Abort; any non-Nothing value makes IsDone true whatever Target is.
        ''' </summary>
        Public AbortedParams As List(Of CCalcThreadChildParam)
        ''' <summary>
        ''' Queued once from StoreResults and then cleared, so it can be queued only a single time.
        ''' </summary>
        Public Follower As DiscountChild

        Public Function RunInit(ByVal objParam As CCalcThreadChildParam, ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer Implements ICalcThreadChild.RunInit
            Return 0
        End Function

        Public ReadOnly Property IsDone(ByVal objParamList As List(Of CCalcThreadChildParam)) As Boolean Implements ICalcThreadChild.IsDone
            Get
                ' The param list is ignored; doneness depends only on this child's own fields.
                Return AbortedParams IsNot Nothing OrElse Iterations >= Target
            End Get
        End Property

        Public Function RunOneIteration(ByVal objParam As CCalcThreadChildParam, ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer Implements ICalcThreadChild.RunOneIteration
            ' Interlocked.Increment returns the new value, so concurrent calls on the two threads
            ' each get a distinct period count: 1, 2, 3 and so on.
            Dim dblPeriods As Double = Interlocked.Increment(Iterations)
            ' Cells(0, 0) is A1, the period count that A3's mydiscount(A1, A2) reads.
            objParam.Workbook.Worksheets("Sheet1").Cells(0, 0).Value = dblPeriods
            objParam.Workbook.WorkbookSet.Calculate()
            ' Cells(2, 0) is A3; with A2 = 0.1 it should be 1 / 1.1 ^ periods, e.g. 3 periods
            ' gives about 0.7513. Data carries the pair to StoreResults.
            objParam.Data = {dblPeriods, CDbl(objParam.Workbook.Worksheets("Sheet1").Cells(2, 0).Value)}
            Return 0
        End Function

        Public Function StoreResults(ByVal objParam As CCalcThreadChildParam, ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer Implements ICalcThreadChild.StoreResults
            ' The lock serialises the list append with the check-and-clear of Follower, so two
            ' workers finishing together cannot both queue it.
            SyncLock Stored
                Stored.Add(CType(objParam.Data, Double()))
                If IsDone(objParamList) AndAlso Follower IsNot Nothing Then
                    CCalcThreadController.EnQueue(Follower, New CCalcThreadChildParam)
                    Follower = Nothing
                End If
            End SyncLock
            Return 0
        End Function

        ''' <summary>
        ''' Keeps the list it is handed; the tests compare its count with the two threads set in the
        ''' constructor.
        ''' </summary>
        Public Function Abort(ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer Implements ICalcThreadChild.Abort
            AbortedParams = objParamList
            Return 0
        End Function
    End Class

    Public Sub New()
        CCalcThreadController.WorkbookPath = WriteSpreadsheet()
        CCalcThreadController.NumThreads = 2
        CCalcThreadController.IterationsPerRun = 3
        CCalcThreadController.IterationsPerSave = 2
    End Sub

    ''' <summary>
    ''' Waits until the child is done, then until the controller's threads have ended and restored
    ''' the calculation state.
    ''' </summary>
    Private Shared Sub WaitUntilDone(ByVal objChild As DiscountChild)
        ' Polls for up to 30 s (300 × 100 ms), then gives the threads a second to finish and
        ' restore DisableCalculation.
        For intWait As Integer = 1 To 300
            If CCalcThreadController.IsDone(objChild) Then Exit For
            Thread.Sleep(100)
        Next
        Thread.Sleep(1000)
        Assert.False(CApplication.DisableCalculation)
    End Sub

    <Fact>
    Public Sub RunsAChildOnWorkerThreadsUntilItIsDone()
        Dim objFirst As New DiscountChild With {.Target = 10}
        ' Before it is queued, a child is not done and has had no runs.
        Assert.False(CCalcThreadController.IsDone(objFirst))
        Assert.Equal(0, CCalcThreadController.CurrentRun(objFirst))

        CCalcThreadController.EnQueue(objFirst, New CCalcThreadChildParam)
        WaitUntilDone(objFirst)
        Assert.True(CCalcThreadController.IsDone(objFirst))
        ' Once done, the controller's run count equals the iterations the child counted.
        Assert.Equal(objFirst.Iterations, CCalcThreadController.CurrentRun(objFirst))
        Assert.NotEmpty(objFirst.Stored)
        ' Each stored pair must match 1 / 1.1 ^ periods to 10 decimal places.
        Assert.All(objFirst.Stored, Sub(dblResult) Assert.Equal(1 / 1.1 ^ dblResult(0), dblResult(1), 10))

        Dim objSecond As New DiscountChild With {.Target = 4}
        CCalcThreadController.EnQueue(objSecond, New CCalcThreadChildParam)
        WaitUntilDone(objSecond)
        Assert.True(CCalcThreadController.IsDone(objSecond))
        Assert.Equal(objSecond.Iterations, CCalcThreadController.CurrentRun(objSecond))

        ' A job queued from a worker while the workers run is run too.
        Dim objFollower As New DiscountChild With {.Target = 4}
        Dim objThird As New DiscountChild With {.Target = 4, .Follower = objFollower}
        CCalcThreadController.EnQueue(objThird, New CCalcThreadChildParam)
        WaitUntilDone(objThird)
        WaitUntilDone(objFollower)
        Assert.True(CCalcThreadController.IsDone(objFollower))
    End Sub

    <Fact>
    Public Sub AbortHandsTheChildItsParamsAndStopsIt()
        ' Target is Integer.MaxValue, so only an abort can end this child.
        Dim objChild As New DiscountChild With {.Target = Integer.MaxValue}
        CCalcThreadController.EnQueue(objChild, New CCalcThreadChildParam)
        For intWait As Integer = 1 To 300
            If CCalcThreadController.CurrentRun(objChild) > 0 Then Exit For
            Thread.Sleep(100)
        Next
        CCalcThreadController.Abort(objChild)
        ' Abort passes the child its params, one for each of the two threads.
        Assert.Equal(2, objChild.AbortedParams.Count)
        WaitUntilDone(objChild)
        ' If the iteration count is unchanged after another 500 ms, no worker is still running the
        ' child.
        Dim intIterations As Integer = objChild.Iterations
        Thread.Sleep(500)
        Assert.Equal(intIterations, objChild.Iterations)

        ' AbortedParams is cleared before each call so that each assertion checks a fresh
        ' hand-over from Abort() and from Close.
        objChild.AbortedParams = Nothing
        CCalcThreadController.Abort()
        Assert.Equal(2, objChild.AbortedParams.Count)
        objChild.AbortedParams = Nothing
        CCalcThreadController.Close()
        Assert.Equal(2, objChild.AbortedParams.Count)
    End Sub

End Class
