Imports System.Threading
Imports Xunit

Public Class PoolTests

    ''' <summary>
    ''' Paths registered with the pool so far; the pool keeps them across Reset.
    ''' </summary>
    Private Shared m_intPaths As Integer = 0

    ''' <summary>
    ''' Each test here turns pooling on and caps each pool at three books, which is where the "3/3"
    ''' status text comes from.
    ''' </summary>
    Public Sub New()
        CApplication.EnablePooling = True
        CWorkbookPoolManager.MaxCacheCount = 3
    End Sub

    Private Shared Function OpenPooled(ByVal strPath As String) As CWorkbook
        Return CApplication.OpenWorkbook(strPath, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
    End Function

    Private Shared Function StatusLines() As String()
        ' The status has one line per registered path; dropping empty entries makes the line count
        ' equal the path count.
        Return CWorkbookPoolManager.GetBackgroundProcessStatus.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Resets the pool, whose fresh background pass loads every registered path, and waits until
    ''' every pool is full.
    ''' </summary>
    Private Shared Sub Refill(ByVal intNewPaths As Integer)
        m_intPaths += intNewPaths
        CWorkbookPoolManager.Reset()
        For intWait As Integer = 1 To 300
            ' Waits at most 300 × 100 ms = 30 s for one status line per path, each ending in "-->
            ' 3/3"; when time runs out it returns without failing.
            If StatusLines.Length = m_intPaths AndAlso StatusLines.All(Function(strLine) strLine.EndsWith("--> 3/3")) Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    <Fact>
    Public Sub HandsOutIndependentClonesAndTakesThemBackOnClose()
        Dim strPath As String = Save(Calculated(Build()), enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        Refill(0)
        ' The first request registers the path and waits for the background pass to load it.
        Assert.Equal(10.0, Cell(OpenPooled(strPath), "R1C4").Value)
        ' The first request registered one more path, so the expected line count rises by one.
        Refill(1)

        Dim objBook As CWorkbook = OpenPooled(strPath)
        Dim objOther As CWorkbook = OpenPooled(strPath)
        Assert.NotEqual(objBook.ID, objOther.ID)
        ' Changing R1C1 on one book moves its R1C4 from 10 to 26, while the other keeps 2 and 10,
        ' so the two clones share no cell values.
        Cell(objBook, "R1C1").Value = 10.0
        Assert.Equal(26.0, Cell(objBook, "R1C4").Value)
        Assert.Equal(2.0, Cell(objOther, "R1C1").Value)
        Assert.Equal(10.0, Cell(objOther, "R1C4").Value)

        objBook.Close()
        ' Closing gives the book back to the pool, and the next request for that path hands out
        ' the very same instance.
        Assert.Same(objBook, OpenPooled(strPath))
    End Sub

    <Fact>
    Public Sub TheStatusCountsTheBooksThatAreOut()
        Dim strFirst As String = Save(Build(), enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        ' Both paths are registered by hand before the refill, so the count rises by two.
        CWorkbookPoolManager.AddPoolableFile(strFirst)
        CWorkbookPoolManager.AddPoolableFile(Save(Build(), enVBWorkbookFileFormat.enVBWBFileFormatCustom))
        Refill(2)

        Dim objBook As CWorkbook = OpenPooled(strFirst)
        ' One book out of the first path's pool shows that pool as 2/3 while every other line
        ' stays full; closing it restores 3/3.
        Assert.Equal(1, StatusLines.Count(Function(strLine) strLine.EndsWith("--> 2/3")))
        Assert.All(StatusLines.Where(Function(strLine) Not strLine.EndsWith("--> 2/3")), Sub(strLine) Assert.EndsWith("--> 3/3", strLine))
        objBook.Close()
        Assert.All(StatusLines, Sub(strLine) Assert.EndsWith("--> 3/3", strLine))
    End Sub

End Class
