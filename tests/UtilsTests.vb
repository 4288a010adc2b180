Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Checks CUtils logging and mail, the timer reports, the string, conversion, XML and data helpers,
''' and CStats inverses.
''' </summary>
Public Class UtilsTests

    ''' <summary>
    ''' Today's log file, as CUtils names it.
    ''' </summary>
    Private Shared Function LogText() As String
        ' The name is built from year, month and day without zero padding, so single-digit months
        ' and days come out as one digit.
        Dim strFile As String = Path.Combine(CUtils.LogFolder, CUtils.SiteName & "_" & Now.Year & "_" & Now.Month & "_" & Now.Day & ".txt")
        If Not File.Exists(strFile) Then Return ""
        ' FileShare.ReadWrite lets this read succeed while the logger may still have the file open
        ' for writing.
        Using objReader As New StreamReader(New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return objReader.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' The test's own SMTP listener, on the port of the test configuration: it takes messages until
    ''' one holds strMarker, and gives that message.
    ''' </summary>
    Private Shared Function ReceiveMail(ByVal objListener As TcpListener, ByVal strMarker As String) As String
        ' Each accepted connection is one SMTP session; sessions whose message body lacks the
        ' marker are dropped and the loop waits for the next.
        Do
            Dim objData As New StringBuilder
            Using objClient As TcpClient = objListener.AcceptTcpClient
                Dim objReader As New StreamReader(objClient.GetStream)
                Dim objWriter As New StreamWriter(objClient.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                ' The client waits for the 220 greeting before it sends its first command.
                objWriter.WriteLine("220 localhost")
                Dim strLine As String = objReader.ReadLine
                ' Every command other than QUIT gets 250; after DATA, the 250 acknowledges the
                ' finished body.
                While strLine IsNot Nothing AndAlso Not strLine.StartsWith("QUIT")
                    If strLine.StartsWith("DATA") Then
                        objWriter.WriteLine("354 end with a dot")
                        strLine = objReader.ReadLine
                        ' Body lines are collected until a line holding only a dot, which ends the
                        ' message.
                        While strLine <> "."
                            objData.AppendLine(strLine)
                            strLine = objReader.ReadLine
                        End While
                    End If
                    objWriter.WriteLine("250 ok")
                    strLine = objReader.ReadLine
                End While
                objWriter.WriteLine("221 bye")
            End Using
            If objData.ToString.Contains(strMarker) Then Return objData.ToString
        Loop
    End Function

    <Fact>
    Public Sub LogsToTheDaysFileAndMailsErrors()
        ' Random GUIDs give text that can only match this run's log lines and mail.
        Dim strQuiet As String = Guid.NewGuid.ToString
        Dim strInfo As String = Guid.NewGuid.ToString
        Dim strError As String = Guid.NewGuid.ToString
        ' Port 2525 is the SMTP port of the test configuration.
        Dim objListener As TcpListener = TcpListener.Create(2525)
        objListener.Start()
        Try
            ' The listener is accepting on a task before any message is logged, so the error mail
            ' has somewhere to go.
            Dim objMail As Task(Of String) = Task.Run(Function() ReceiveMail(objListener, strError))
            ' With IsDebug "0", even an ERR message must stay out of the log, which is asserted
            ' below.
            CUtils.IsDebug = "0"
            CUtils.LogMessage(strQuiet, MSG_LVL.ERR)
            CUtils.IsDebug = "1"
            CUtils.LogMessage(strInfo)
            CUtils.LogMessage(strError, MSG_LVL.ERR)

            ' Waits up to 20 s for the message that carries strError.
            Assert.True(objMail.Wait(20000))
            Assert.Contains("URGENT: CalculationEngineTests SITE ERROR", objMail.Result)
            Assert.Contains("URL: http://localhost/calculation", objMail.Result)
            ' Log writes may land after the mail arrives, so this polls for up to 10 s.
            For intWait As Integer = 1 To 100
                If LogText.Contains(strError) Then Exit For
                Thread.Sleep(100)
            Next
            ' Log lines carry the level as "| level| ": 0 for the default level and 2 for ERR.
            Assert.Contains("| 0| " & strInfo, LogText)
            Assert.Contains("| 2| " & strError, LogText)
            Assert.DoesNotContain(strQuiet, LogText)
        Finally
            ' IsDebug is shared state, so it is restored even when an assertion fails.
            CUtils.IsDebug = "1"
            objListener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The count column of strSection's line in a timer report.
    ''' </summary>
    Private Shared Function TimerCount(ByVal strReport As String, ByVal strSection As String) As String
        ' Splits the report on CRLF and takes the first line that starts with the section name and
        ' " : "; a missing section gives "".
        Dim strLine As String = strReport.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(s) s.StartsWith(strSection & " : "))
        ' Splitting that line on " : " puts the count in the fourth field, index 3.
        Return If(strLine Is Nothing, "", strLine.Split({" : "}, StringSplitOptions.None)(3))
    End Function

    <Fact>
    Public Sub TimesTheEntryPoints()
        ' With pooling off, both OpenWorkbook calls are expected to read the file, so FromStream
        ' counts 2.
        CApplication.EnablePooling = False
        ' Both timer sets start from zero, so every count below comes from this test alone.
        CApplication.ResetTimers()
        CWorkbook.ResetTimer()
        Dim strPath As String = Save(Build(), enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        Dim objBook As CWorkbook = Calculated(CApplication.OpenWorkbook(strPath, enVBWorkbookFileFormat.enVBWBFileFormatCustom))
        ' This second open only raises the OpenWorkbook count to 2.
        CApplication.OpenWorkbook(strPath, enVBWorkbookFileFormat.enVBWBFileFormatCustom)
        ' Setting Value is the one CellChanged the report should count.
        Cell(objBook, "R1C1").Value = 5.0

        Dim strReport As String = CApplication.TimerString
        Assert.StartsWith("Total ticks: ", strReport)
        Assert.Equal("2", TimerCount(strReport, "OpenWorkbook"))
        Assert.Equal("1", TimerCount(strReport, "Calcualte"))
        Assert.Equal("1", TimerCount(strReport, "CellChanged"))
        ' Save made the only ToStream call.
        Assert.Equal("1", TimerCount(CWorkbook.GetStats, "ToStream"))
        Assert.Equal("2", TimerCount(CWorkbook.GetStats, "FromStream"))

        CApplication.ResetTimers()
        ' After a reset the section line is gone, so TimerCount returns "".
        Assert.Equal("", TimerCount(CApplication.TimerString, "OpenWorkbook"))
    End Sub

    <Fact>
    Public Sub StringHelpers()
        Assert.Equal("a, b", CUtils.AppendArg("a", "b", ", "))
        ' An empty first argument yields the new item with no separator.
        Assert.Equal("b", CUtils.AppendArg("", "b", ", "))
        Dim objBuilder As New StringBuilder
        ' The StringBuilder overload appends in place and returns the same builder, so calls
        ' chain.
        Assert.Same(objBuilder, CUtils.AppendArg(CUtils.AppendArg(objBuilder, "a", ";"), "b", ";"))
        Assert.Equal("a;b", objBuilder.ToString)
        Assert.Equal("say &quot;hi&quot; & go", CUtils.AttributeEncode("say ""hi"" & go"))
        Assert.Equal("""a&quot;b""", CUtils.AttributeQuote("a""b"))
        ' "A" becomes 65, and "é", outside ASCII, becomes 63, the "?" byte.
        Assert.Equal({65, 63}, CUtils.StrToByteArray("Aé"))
        Assert.Empty(CUtils.StrToByteArray(Nothing))
        ' Keeps the text after the last backslash, or the whole string when there is none.
        Assert.Equal("book.model", CUtils.GetNameFromPath("C:\models\book.model"))
        Assert.Equal("book.model", CUtils.GetNameFromPath("book.model"))
    End Sub

    <Fact>
    Public Sub ForceFunctions()
        ' A nonzero number is True, "0" is False, and unparsable text returns the default.
        Assert.True(CUtils.ForceBool(2, False))
        Assert.False(CUtils.ForceBool("0", True))
        Assert.True(CUtils.ForceBool("maybe", True))
        Assert.Equal(2, CUtils.ForceInt(2.5))
        ' 3000000000 is above Int32's maximum of 2147483647, so the default 7 is returned.
        Assert.Equal(7, CUtils.ForceInt(3000000000.0, 7))
        Assert.Equal(7, CUtils.ForceInt("x", 7))
        Assert.Equal(12L, CUtils.ForceLng("12", 0))
        Assert.Equal(5L, CUtils.ForceLng("x", 5))
        Assert.Equal(1.0, CUtils.ForceDouble(True, 9))
        Assert.Equal(9.0, CUtils.ForceDouble(Nothing, 9))
        Assert.Equal(2.5, CUtils.ForceDouble("2.5", 9))
        Assert.Equal(9.0, CUtils.ForceDouble("x", 9))
        ' Nothing and DBNull both fall back to the default.
        Assert.Equal(9.0, CUtils.ForceDouble(DBNull.Value, 9))
        Assert.Equal("3", CUtils.ForceString(3))
        Assert.Equal("none", CUtils.ForceString(Nothing, "none"))
        Assert.Equal("none", CUtils.ForceString(DBNull.Value, "none"))
        Assert.Equal(#1/2/2020#, CUtils.ForceDate("2020-01-02", #1/1/2000#))
        Assert.Equal(#1/1/2000#, CUtils.ForceDate("x", #1/1/2000#))
    End Sub

    <Fact>
    Public Sub XmlHelpers()
        ' The two top-level fragments are wrapped in a root element named "r", which makes the
        ' text one valid document.
        Dim objDOM As Xml.XmlDocument = CUtils.GetXMLDOM("<a>1</a><b><c>2</c></b>", "r")
        Assert.Equal("1", CUtils.GetXMLProperty(objDOM, "a"))
        Assert.Equal("", CUtils.GetXMLProperty(objDOM, "z"))
        ' GetXMLSubstring returns the element's outer XML; a missing element gives "".
        Assert.Equal("<b><c>2</c></b>", CUtils.GetXMLSubstring(objDOM, "b"))
        Assert.Equal("", CUtils.GetXMLSubstring(objDOM, "z"))
    End Sub

    <Fact>
    Public Sub DataHelpers()
        Assert.Equal(2.0, CUtils.SafeDivide(6, 3))
        ' A zero divisor returns 0 instead of infinity.
        Assert.Equal(0.0, CUtils.SafeDivide(6, 0))

        Dim objDS As New Data.DataSet
        ' A DataSet with no tables, or a row index past the last row, gives the default.
        Assert.Equal("none", CUtils.GetDataSetValue(objDS, 0, "Name", "none"))
        objDS.Tables.Add().Columns.Add("Name")
        objDS.Tables(0).Rows.Add("first")
        Assert.Equal("first", CUtils.GetDataSetValue(objDS, 0, "Name", "none"))
        Assert.Equal("none", CUtils.GetDataSetValue(objDS, 1, "Name", "none"))

        ' 1000 identical bytes compress well, and Unzip must return the exact original bytes.
        Dim arrBytes() As Byte = Encoding.ASCII.GetBytes(New String("x"c, 1000))
        Dim arrZipped() As Byte = CUtils.Zip(arrBytes)
        Assert.True(arrZipped.Length < arrBytes.Length)
        Assert.Equal(arrBytes, CUtils.Unzip(arrZipped))
    End Sub

    <Fact>
    Public Sub StatsInverses()
        ' InvNorm is the inverse normal CDF: 0.975 gives the familiar 1.959964, and mean 12 with
        ' sd 2 gives 12 + 2 × 1.644854 ≈ 15.2897.
        Assert.Equal(0.0, CStats.InvNorm(0.5), 9)
        Assert.Equal(1.959964, CStats.InvNorm(0.975), 4)
        Assert.Equal(-2.326348, CStats.InvNorm(0.01), 4)
        Assert.Equal(12.0 + 2 * 1.644854, CStats.InvNorm(0.95, 12, 2), 3)
        ' The log-normal inverse is exp(mu + sigma × z), here exp(1 + 0.5 × 1.644854).
        Assert.Equal(Math.Exp(1 + 0.5 * 1.644854), CStats.InvLogNorm(0.95, 1, 0.5), 3)
        ' Beta(2, 2) is symmetric, so its median is 0.5; Beta(2, 1) has CDF x², so its median is
        ' √0.5 ≈ 0.7071.
        Assert.Equal(0.5, CStats.InvBeta(0.5, 2, 2), 4)
        Assert.Equal(0.5 ^ 0.5, CStats.InvBeta(0.5, 2, 1), 3)
        ' With bounds, the result is scaled into them: 2 + 0.5 × (6 − 2) = 4, and 0 + 0.5 × 6 = 3.
        Assert.Equal(4.0, CStats.InvBeta(0.5, 2, 2, 2, 6), 4)
        Assert.Equal(3.0, CStats.InvBeta(0.5, 2, 2, 0, 6), 4)
    End Sub

End Class
