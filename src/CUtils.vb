' Shared helpers for joining argument lists, coercing loosely typed values with fallback defaults,
' wrapping and querying XML, GZip compression, waiting on threads, and logging. The configuration
' fields are read once when the type is first used, and IsDebug set to "1" turns file logging on.
' LogMessage always writes to the trace output; in debug mode it also puts a line into a
' synchronized queue. A low-priority background thread, started by the shared constructor, empties
' that queue into a log file for the current day. Messages above level 1, and failures while
' queuing, go out by e-mail through SendEmail to the configured IT address.
Imports System
Imports System.IO
Imports System.Configuration
Imports System.Xml

Imports System.Collections
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Threading.Thread


Public Class CUtils
    ''' <summary>
    ''' AppSettings gives Nothing for a missing key, so these fields can be Nothing and later string
    ''' joins treat them as empty.
    ''' </summary>
    Public Shared LogFolder As String = ConfigurationSettings.AppSettings("ArchiveLogsPath")
    Public Shared LogEmail As String = ConfigurationSettings.AppSettings("ITEmail")
    Public Shared SMTPServer As String = ConfigurationSettings.AppSettings("SMTPServer")
    Public Shared SiteName As String = ConfigurationSettings.AppSettings("AppName")
    Public Shared SiteURL As String = ConfigurationSettings.AppSettings("SiteURL")
    Public Shared IsDebug As String = ConfigurationSettings.AppSettings("IsDebug")

    ''' <summary>
    ''' The delimiter is added only after a non-empty value, and Len(Nothing) is 0, so starting from
    ''' "" and adding "SUM", then "IF", with ", " gives "SUM, IF".
    ''' </summary>
    Public Shared Function AppendArg(ByVal strValue As String, ByVal strAppendValue As String, ByVal strDelimeter As String) As String
        If Len(strValue) > 0 Then
            Return strValue & strDelimeter & strAppendValue
        Else
            Return strAppendValue
        End If
    End Function
  
    ''' <summary>
    ''' Appends in place and returns the same builder, so calls can be chained.
    ''' </summary>
    Public Shared Function AppendArg(ByVal objValue As System.Text.StringBuilder, ByVal strAppendValue As String, ByVal strDelimeter As String) As System.Text.StringBuilder
        If objValue.Length > 0 Then
            objValue.Append(strDelimeter & strAppendValue)
        Else
            objValue.Append(strAppendValue)
        End If
        Return objValue
    End Function

    ''' <summary>
    ''' Splits only on backslashes: "C:\a\b.xls" gives "b.xls", a path with a trailing backslash
    ''' gives "", and a forward-slash path comes back whole.
    ''' </summary>
    Public Shared Function GetNameFromPath(ByVal Path As String) As String
        Dim arr() As String = Path.Split("\")
        If UBound(arr) < 0 Then
            Return ""
        Else
            Return arr(UBound(arr))
        End If
    End Function

#Region "Force functions"

    ''' <summary>
    ''' Booleans pass through and numbers convert as nonzero = True. Anything else goes through
    ''' CBool, so the text "True" works and unconvertible values give the default.
    ''' </summary>
    Public Shared Function ForceBool(ByVal obj As Object, ByVal DefaultValue As Boolean) As Boolean
        If TypeOf obj Is Boolean Then Return CType(obj, Boolean)
        If IsNumeric(obj) Then Return CBool(obj)
        Try
            Return CBool(obj)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Checking the range as a Double before CInt returns the default for, e.g., 3E9 instead of
    ''' overflowing. CInt rounds half to even, so 2.5 gives 2.
    ''' </summary>
    Public Shared Function ForceInt(ByVal obj As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        'Can throw and exception when value is either too large or too small
        If TypeOf obj Is Integer Then Return CType(obj, Integer)
        If IsNumeric(obj) Then
            If CType(obj, Double) <= System.Int32.MaxValue AndAlso
                CType(obj, Double) >= System.Int32.MinValue Then
                Return CInt(obj)
            Else
                Return DefaultValue
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' There is no range check here, so a numeric value beyond the Long range makes CLng raise an
    ''' overflow exception instead of returning the default.
    ''' </summary>
    Public Shared Function ForceLng(ByVal obj As Object, ByVal DefaultValue As Long) As Long
        If TypeOf obj Is Long Then Return CType(obj, Long)
        If IsNumeric(obj) Then Return CLng(obj)
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Booleans map to 1 and 0 here, not to VB's -1 for True.
    ''' </summary>
    Public Shared Function ForceDouble(ByVal obj As Object, ByVal DefaultValue As Double) As Double
        If TypeOf obj Is Double Then Return CType(obj, Double)
        If TypeOf obj Is Boolean Then
            If CType(obj, Boolean) Then Return 1 Else Return 0
        End If
        ' Nothing also equals "" in VB, so null input returns DefaultValue too, as does a database null.
        If IsDBNull(obj) OrElse CType(obj, String) = "" Then Return DefaultValue
        If IsNumeric(obj) Then Return CDbl(obj)
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Non-string values go through CStr; a result of Nothing, as for a null input, falls back to
    ''' the default.
    ''' </summary>
    Public Shared Function ForceString(ByVal obj As Object, Optional ByVal DefaultValue As String = "") As String
        If TypeOf obj Is String Then Return CType(obj, String)
        If IsDBNull(obj) Then Return DefaultValue
        Dim str As String = CStr(obj)
        If str Is Nothing Then Return DefaultValue
        Return str
    End Function

    ''' <summary>
    ''' Any value CDate cannot convert returns the default instead of throwing.
    ''' </summary>
    Public Shared Function ForceDate(ByVal obj As Object, ByVal DefaultValue As Date) As Date
        Try
            Return CDate(obj)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Only double quotes are escaped, so a"b becomes a&amp;quot;b; AttributeQuote then wraps that
    ''' in quotes.
    ''' </summary>
    Public Shared Function AttributeEncode(ByVal Value As String) As String
        AttributeEncode = Replace(Value, """", "&quot;")
    End Function

    Public Shared Function AttributeQuote(ByVal Value As String) As String
        AttributeQuote = """" & AttributeEncode(Value) & """"
    End Function

    ''' <summary>
    ''' The wrapping root element lets a fragment with several top-level nodes parse as one
    ''' document. With no resolver set, external resources are not fetched, and malformed input
    ''' throws an XmlException from LoadXml.
    ''' </summary>
    Public Shared Function GetXMLDOM(ByVal strXML As String, ByVal strRootElement As String) As XmlDocument
        Dim objDOM As XmlDocument

        objDOM = New XmlDocument
        objDOM.XmlResolver = Nothing
        objDOM.LoadXml("<" & strRootElement & ">" & strXML & "</" & strRootElement & ">")
        Return objDOM
    End Function

    ''' <summary>
    ''' Takes the text of the first matching element at any depth. A missing element and an empty
    ''' one both return "".
    ''' </summary>
    Public Shared Function GetXMLProperty(ByVal objXML As XmlDocument, ByVal strPropertyName As String) As String
        Dim objProps As XmlNodeList

        objProps = objXML.GetElementsByTagName(strPropertyName)

        If objProps.Count > 0 Then
            Return objProps.Item(0).InnerText
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The "//" XPath finds the first matching node anywhere and returns it with its tags. The name
    ''' goes into the expression unescaped, so it must be a valid XPath name.
    ''' </summary>
    Public Shared Function GetXMLSubstring(ByVal objXML As XmlDocument, ByVal strPropertyName As String) As String
        Dim objNode As XmlNode

        objNode = objXML.SelectSingleNode("//" & strPropertyName)

        If Not objNode Is Nothing Then
            Return objNode.OuterXml
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' WorkingSet64 is in bytes, so dividing by 1024 gives kilobytes, rounded by CInt.
    ''' </summary>
    Public Shared Function MemoryUsage() As Integer
        Return CInt(System.Diagnostics.Process.GetCurrentProcess.WorkingSet64 / 1024)
    End Function

    ''' <summary>
    ''' A zero denominator yields 0 instead of Infinity or NaN.
    ''' </summary>
    Public Shared Function SafeDivide(ByVal dblNum As Double, ByVal dblDenom As Double) As Double
        If dblDenom = 0 Then
            Return 0
        Else
            Return dblNum / dblDenom
        End If
    End Function

    ''' <summary>
    ''' Reads only the first table with a zero-based row index. A field name the row lacks throws
    ''' from the DataRow indexer.
    ''' </summary>
    Public Shared Function GetDataSetValue(ByVal objDs As DataSet, ByVal intRow As Integer, ByVal strField As String, ByVal objDefault As Object) As Object
        If objDs.Tables.Count > 0 Then
            If objDs.Tables(0).Rows.Count > intRow Then
                Return objDs.Tables(0).Rows(intRow)(strField)
            Else
                Return objDefault
            End If
        Else
            Return objDefault
        End If
    End Function

    ''' <summary>
    ''' The GZip stream must be closed before ToArray so the compressed trailer is flushed into the
    ''' memory stream.
    ''' </summary>
    Public Shared Function Zip(ByVal arrBytes() As Byte) As Byte()
        Dim objMemStream As New MemoryStream
        Dim objZipStream As New System.IO.Compression.GZipStream(objMemStream, System.IO.Compression.CompressionMode.Compress)
        objZipStream.Write(arrBytes, 0, UBound(arrBytes) + 1)
        objZipStream.Close()
        Return objMemStream.ToArray
    End Function

    Public Shared Function Unzip(ByVal arrBytes() As Byte) As Byte()
        Dim objMemStream As New MemoryStream(arrBytes)
        Dim objZipStream As New System.IO.Compression.GZipStream(objMemStream, System.IO.Compression.CompressionMode.Decompress)
        Dim objOutStream As New MemoryStream
        objZipStream.CopyTo(objOutStream)
        Return objOutStream.ToArray
    End Function

    ''' <summary>
    ''' ASCII encoding turns each non-ASCII character into '?'.
    ''' </summary>
    Public Shared Function StrToByteArray(ByVal str As String) As Byte()
        If str Is Nothing Then str = ""
        Return New System.Text.ASCIIEncoding().GetBytes(str)
    End Function

    ''' <summary>
    ''' Works from the top of the stack: stopped threads are popped, and a running one is joined
    ''' until it ends and is popped on the next pass. An aborted thread throws and leaves itself and
    ''' the rest on the stack. The return value is always 0.
    ''' </summary>
    Public Shared Function WaitForThreadsToFinish(ByVal objThreads As Stack(Of Thread)) As Integer
        While objThreads.Count > 0
            Dim objThread = objThreads.Peek()
            If objThread.ThreadState = System.Threading.ThreadState.Stopped Then
                objThread = objThreads.Pop()
                Continue While
            Else
                If objThread.ThreadState = System.Threading.ThreadState.Aborted Then
                    Throw New Exception("Thread initializing a sheet didn't complete and was aborted")
                Else
                    objThread.Join()
                End If
            End If
        End While

        Return 0
    End Function

    Private Shared m_objQueue As Queue = Nothing
    Private Shared m_objLogThread As Thread

    ''' <summary>
    ''' Runs once before the first use of the type. The writer thread is started even when debug is
    ''' off and then simply exits.
    ''' </summary>
    Shared Sub New()
        m_objQueue = Queue.Synchronized(New Queue)
        ' A background thread, so its endless loop does not keep the host process alive.
        m_objLogThread = New Thread(AddressOf LogMessageWriterThread) With {.IsBackground = True}
        m_objLogThread.Start(m_objQueue)
    End Sub

    ''' <summary>
    ''' The trace write happens for every call. Queuing and e-mail need a non-negative level and
    ''' IsDebug "1", and all errors inside are swallowed so logging never throws to the caller.
    ''' </summary>
    Public Shared Sub LogMessage(ByVal strMsg As String, Optional ByVal intLevel As Integer = 0)
        'Log a message
        System.Diagnostics.Trace.Write(Date.Now & ": " & strMsg)
        If intLevel >= 0 And IsDebug = "1" Then
            Try
                Try
                    'Put message in the queue, m_objLogThread will dequeue and write to the file
                    m_objQueue.Enqueue(Date.Now & "| " & Thread.CurrentThread.ManagedThreadId & "| " & intLevel & "| " & strMsg)
                Catch ex As Exception
                    SendEmail(LogEmail, LogEmail, LogEmail, "URGENT: " & SiteName & " SITE ERROR",
                        "A crtical error has occured while logging an error for the website." & vbNewLine & "Original message: " & strMsg & "Error: " & ex.Message & vbNewLine &
                        "Level: " & intLevel & vbNewLine &
                        "Time: " & Date.Now)
                End Try

                ' Levels 2 and above are sent by e-mail in addition to being queued.
                If intLevel > 1 Then 'Critical error
                    SendEmail(LogEmail, LogEmail, LogEmail, "URGENT: " & SiteName & " SITE ERROR",
                        "Message: " & strMsg & vbNewLine &
                        "Level: " & intLevel & vbNewLine &
                        "Time: " & Date.Now)
                End If
            Catch ex As Exception 'do not throw exception from the error logging routine
            End Try
        End If
    End Sub

    ''' <summary>
    ''' On each pass the day's file is opened for appending, the queue is drained and the file is
    ''' closed, then the thread sleeps between 0 and 5 seconds. The file name uses unpadded year,
    ''' month and day numbers.
    ''' </summary>
    Private Shared Sub LogMessageWriterThread(ByVal obj As Object)
        'Function is started as a separate thread and listens for notification messages, it dequeues the message and writes it to the log file
        If IsDebug = "1" Then
            Dim objQueue As Queue = CType(obj, Queue)
            Dim objFile As StreamWriter = Nothing
            Dim strFile As String

            Thread.CurrentThread.Priority = ThreadPriority.Lowest

            While True
                Try
                    Try
                        'Open file, write messages and close file
                        strFile = LogFolder & "\" & SiteName & "_" & Year(Date.Now) & "_" & Month(Date.Now) & "_" & Microsoft.VisualBasic.DateAndTime.Day(Date.Now) & ".txt"
                        objFile = New StreamWriter(strFile, True)
                        While objQueue.Count > 0
                            objFile.WriteLine(objQueue.Dequeue)
                        End While
                        objFile.Close()
                    Catch ex As Exception 'All exceptions must be handled, thread aborts if exceotion is thrown
                        ' Closed first, so a failing e-mail cannot leave the day's file held open.
                        If objFile IsNot Nothing Then objFile.Close()
                        ' If this e-mail fails too, the outer Try swallows it so the endless loop
                        ' keeps running.
                        SendEmail(LogEmail, LogEmail, Nothing, "URGENT: " & SiteName & " SITE ERROR",
                             "A crtical error has occured while logging an error for the website." & vbNewLine & "Message: LogMessageWriterThread: " & ex.Message & vbNewLine &
                             "Level: " & 2)
                    End Try
                Catch ex As Exception
                End Try

                'Wait for a while (up to 5 seconds randomly)
                Thread.Sleep(CInt(Rnd(Date.Now.Ticks) * 5000))
            End While
        End If
    End Sub

    ''' <summary>
    ''' The addresses are built before the Try, so an empty or malformed To or From address throws.
    ''' A CC that is null or empty is left off. The subject gets the site name appended and the body
    ''' starts with a URL line, and errors from Send reach the caller.
    ''' </summary>
    Public Shared Sub SendEmail(ByVal strTo As String, ByVal strFrom As String, ByVal strCC As String, ByVal strSubject As String, ByVal strBody As String)
        Dim objEmailMsg = New Net.Mail.MailMessage
        Dim objTo = New Net.Mail.MailAddress(strTo)
        Dim objCc As Net.Mail.MailAddress = Nothing
        If Not String.IsNullOrEmpty(strCC) Then objCc = New Net.Mail.MailAddress(strCC)
        Dim objFrom = New Net.Mail.MailAddress(strFrom)
        Dim objClient = New Net.Mail.SmtpClient(SMTPServer)
        Try
            strSubject = ForceString(strSubject) & " - " & ForceString(SiteName, "")
            strBody = "URL: " & ForceString(SiteURL) & vbCrLf & ForceString(strBody)
        Catch ex As Exception
        End Try
        objEmailMsg.Subject = strSubject
        objEmailMsg.Body = strBody
        objEmailMsg.IsBodyHtml = False
        objEmailMsg.From = objFrom
        With objEmailMsg
            .To.Add(objTo)
            If objCc IsNot Nothing Then .CC.Add(objCc)
        End With
        objClient.Send(objEmailMsg)
    End Sub
End Class
