''' -----------------------------------------------------------------------------
''' <summary>
''' Tracks code execution timing using a Stopwatch
''' </summary>
''' -----------------------------------------------------------------------------
Public Class cCodeTimer

    ''' <summary>
    ''' Each ID maps to an ArrayList: total ticks, call count, start tick, ID. m_objIDs keeps
    ''' first-seen order.
    ''' </summary>
    Private m_objTimer As New Hashtable
    Private m_objIDs As New ArrayList
    Private m_objSW As New System.Diagnostics.Stopwatch
    Private m_objMainSW As New System.Diagnostics.Stopwatch

    ''' <summary>
    ''' m_objSW times individual IDs. m_objMainSW gives the overall total used for percentages.
    ''' </summary>
    Sub Reset()
        m_objTimer = New Hashtable
        m_objIDs = New ArrayList
        m_objSW = New System.Diagnostics.Stopwatch
        m_objSW.Start()
        m_objMainSW = New System.Diagnostics.Stopwatch
        m_objMainSW.Start()
    End Sub

    Public Sub New()
        Reset()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Starts the timer
    ''' </summary>
    ''' <param name="strID"></param>
    ''' -----------------------------------------------------------------------------
    Sub StartTimer(ByVal strID As String)
        Dim objTimerArray As ArrayList

        If m_objTimer.ContainsKey(strID) Then
            objTimerArray = m_objTimer.Item(strID)
        Else
            objTimerArray = New ArrayList
            objTimerArray.Add(0) ' Total ticks spent in this appt
            objTimerArray.Add(0) ' # of ticks this has been called
            objTimerArray.Add(Nothing) ' Used as temp storage for current tick
            objTimerArray.Add(strID) ' ID for this appt (redundant)
            m_objIDs.Add(strID)
            m_objTimer.Add(strID, objTimerArray)
        End If
        objTimerArray.Item(2) = m_objSW.ElapsedTicks
        m_objTimer(strID) = objTimerArray
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Ends timing for an item
    ''' </summary>
    ''' <param name="strID"></param>
    ''' -----------------------------------------------------------------------------
    Sub EndTimer(ByVal strID As String)
        Dim objTimerArray As ArrayList

        If m_objTimer.ContainsKey(strID) Then
            objTimerArray = m_objTimer.Item(strID)
        Else
            objTimerArray = New ArrayList
            objTimerArray.Add(0) ' Total ticks spent in this appt
            objTimerArray.Add(0) ' # of ticks this has been called
            objTimerArray.Add(0) ' Used as temp storage for current tick
            objTimerArray.Add(strID) ' ID for this appt (redundant)
            m_objIDs.Add(strID)
            m_objTimer.Add(strID, objTimerArray)
        End If
        objTimerArray.Item(0) = CLng(objTimerArray.Item(0)) + (m_objSW.ElapsedTicks - CLng(objTimerArray.Item(2)))
        objTimerArray.Item(1) = CLng(objTimerArray.Item(1)) + 1L
        objTimerArray.Item(2) = 0
        m_objTimer(strID) = objTimerArray
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a summary of the time
    ''' </summary>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    Overrides Function ToString() As String
        Dim strTotalString As String = ""
        Dim strRetVal As String = ""
        Dim objTimerArray As ArrayList
        Dim strID As String
        Dim objOutput As New ArrayList
        Dim objOutCol As New Collection
        Dim lngTickTotal As Long
        Dim dblPerc As Double
        Dim strSortID As String

        lngTickTotal = m_objMainSW.ElapsedTicks
        For Each strID In m_objIDs
            objTimerArray = m_objTimer.Item(strID)
            ' The total doubles as the sort key. IDs with equal totals share one Collection entry
            ' and their lines are joined, and the key is sorted once.
            strSortID = objTimerArray.Item(0)
            ' Share of overall time. For example, 500 of 2000 ticks shows 25.00%.
            dblPerc = CLng(objTimerArray.Item(0)) / (lngTickTotal + 0.0R)
            strRetVal = objTimerArray.Item(3) & _
                " : " & Format(CLng(objTimerArray.Item(0)), "###,#0.0") & _
                " : " & Format(CLng(objTimerArray.Item(0)) / CLng(objTimerArray.Item(1)), "###,#0.00") & _
                " : " & CLng(objTimerArray.Item(1)) & _
                " : " & Format(dblPerc, "0.00%") & vbCrLf
            If objOutCol.Contains(strSortID) Then
                strRetVal = objOutCol.Item(strSortID) & strRetVal
                objOutCol.Remove(strSortID)
            End If
            objOutCol.Add(strRetVal, strSortID)
            If Not objOutput.Contains(CDbl(strSortID)) Then objOutput.Add(CDbl(strSortID))
        Next

        objOutput.Sort()
        strTotalString = "Total ticks: " & Format(lngTickTotal, "###,#0.0") & vbCrLf & vbCrLf

        For Each strSortID In objOutput
            strTotalString &= objOutCol.Item(strSortID)
        Next

        Return strTotalString
    End Function
End Class
