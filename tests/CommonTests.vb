Imports System.Net

Public Class CommonTests

    ''' <summary>
    ''' Reads a whole file from the given folder, so a missing log file fails the test.
    ''' </summary>
    Private Shared Function ReadLog(ByVal szDir As String, ByVal szFile As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(szDir, szFile))
    End Function

    ' Logs and work files land in the WorkFolder setting's folder.
    <Fact>
    Public Sub LogsLandInTheWorkFolder()
        Dim szDir As String = NewWorkFolder()
        clsCommon.LogException("plain note")
        ' The outer exception wraps an inner one, so the log must also carry the inner message
        ' under its own heading.
        clsCommon.LogException("wrapped fault", New Exception("outer", New InvalidOperationException("inner cause")))
        ' The start time is set two seconds back, so the elapsed time logged begins with 2,
        ' followed by a dot or a comma depending on the culture's decimal separator.
        clsCommon.LogTimeDiff(Now.AddSeconds(-2), "step")
        Dim szLog As String = ReadLog(szDir, "LogmPos.txt")
        Assert.Contains("--Message----- ", szLog)
        Assert.Contains("plain note", szLog)
        Assert.Contains("wrapped fault", szLog)
        Assert.Contains("ex.InnerException.Message" & vbCrLf & "inner cause", szLog)
        Assert.Matches("step: Time \(sec\): 2[.,]", szLog)

        ' With False the caption and text share one line after "-->". With True the caption gets
        ' its own line and the text follows it. Each entry ends in CRLF, and the new folder starts
        ' empty, so Equal checks the whole file.
        clsCommon.xxLogMsg(False, "Sync", "one line")
        clsCommon.xxLogMsg(True, "Sync", "two" & vbCrLf & "lines")
        Assert.Equal("--> Sync-->one line" & vbCrLf & "--> Sync" & vbCrLf & "two" & vbCrLf & "lines" & vbCrLf, ReadLog(szDir, "Rest_log.txt"))

        ' Clearing deletes the log file rather than emptying it.
        clsCommon.LogExceptionClear()
        Assert.False(IO.File.Exists(IO.Path.Combine(szDir, "LogmPos.txt")))

        Assert.Equal(szDir, clsCommon.GetWorkFolder())
        ' The temp folder is the work folder with a trailing backslash. Temp names are "~t", then
        ' hex digits, then ".tmp" inside it.
        Assert.Equal(szDir & "\", clsCommon.GetTmpFolder())
        Assert.Matches("^" & Text.RegularExpressions.Regex.Escape(szDir & "\~t") & "[0-9A-F]+\.tmp$", clsCommon.GetTmpFileName())
    End Sub

    ' Without WorkFolder nothing is logged, and GetTmpFolder throws.
    <Fact>
    Public Sub WithoutWorkFolderNothingIsLogged()
        Dim szDir As String = NewWorkFolder()
        ' Removing the registry value leaves the folder in place, so an empty folder afterwards
        ' shows that nothing was written to it.
        SetSetting("WorkFolder", Nothing)
        clsCommon.LogException("plain note")
        clsCommon.xxLogMsg(False, "Sync", "one line")
        Assert.Empty(IO.Directory.GetFiles(szDir))
        Assert.Equal("", clsCommon.GetWorkFolder())
        Assert.Equal("WorkFolder registry not set", Assert.Throws(Of Exception)(Sub() clsCommon.GetTmpFolder()).Message)
    End Sub

    ' A type.dat with "2" picks mPoint; any other content or none picks mPos.
    <Fact>
    Public Sub TypeDatPicksTheProduct()
        Dim szCwd As String = Environment.CurrentDirectory
        ' type.dat is read from the current directory, which the test moves into a new folder and
        ' restores in Finally.
        Environment.CurrentDirectory = NewWorkFolder()
        Try
            ' Each pair holds the file content and the expected title. Nothing deletes the file
            ' for that case.
            For Each item In {({"2", "mPoint"}), ({"1", "mPos"}), ({"x", "mPos"}), ({Nothing, "mPos"})}
                If item(0) IsNot Nothing Then IO.File.WriteAllText("type.dat", item(0)) Else IO.File.Delete("type.dat")
                ' gProjType is reset before each case and after the loop, so no case sees the type
                ' that an earlier one set.
                gProjType = enumProjType.ProjNon
                Assert.Equal(item(1), clsCommon.GetProjTitle())
                Assert.Equal(item(1) = "mPos", clsCommon.IsPos())
            Next
        Finally
            Environment.CurrentDirectory = szCwd
            gProjType = enumProjType.ProjNon
        End Try
    End Sub

    ' PostRequest sends its body as UTF-8 JSON and GetRequest fetches; both give the answer.
    <Fact>
    Public Sub HttpRequestsReachTheServer()
        Dim szUrl As String = "http://127.0.0.1:" & FreePort() & "/api/"
        Using listener As New HttpListener
            listener.Prefixes.Add(szUrl)
            listener.Start()
            Dim received As New List(Of String)
            ' The server answers exactly two requests in order and records the method, content
            ' type, length and body of each.
            Dim server = Threading.Tasks.Task.Run(
                Sub()
                    For i As Integer = 1 To 2
                        Dim ctx As HttpListenerContext = listener.GetContext()
                        Dim szBody As String = New IO.StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
                        received.Add(ctx.Request.HttpMethod & " " & ctx.Request.ContentType & " " & ctx.Request.ContentLength64 & " " & szBody)
                        Dim answer() As Byte = Text.Encoding.UTF8.GetBytes("answer " & i)
                        ctx.Response.OutputStream.Write(answer, 0, answer.Length)
                        ctx.Response.Close()
                    Next
                End Sub)
            ' The body has 12 characters, but é takes two bytes in UTF-8, so a Content-Length of
            ' 13 shows that it was sent as UTF-8.
            Assert.Equal("answer 1", clsCommon.PostRequest(szUrl, "{""name"":""é""}"))
            Assert.Equal("answer 2", clsCommon.GetRequest(szUrl))
            ' The list is filled on the server's thread, so the test waits for that thread before
            ' reading it.
            server.Wait()
            Assert.Equal("POST application/json 13 {""name"":""é""}", received(0))
            Assert.StartsWith("GET ", received(1))
        End Using
    End Sub

    ' A failed request is logged and rethrown; no answer from the check's URL means False.
    <Fact>
    Public Sub FailedRequestsAreLoggedAndRethrown()
        Dim szDir As String = NewWorkFolder()
        Dim szUrl As String = "http://127.0.0.1:" & FreePort() & "/"
        ' Nothing listens on the free port, so each request fails to connect. Each call must log
        ' its error and still throw WebException.
        Assert.Throws(Of WebException)(Function() clsCommon.PostRequest(szUrl, "{}", 5000))
        Assert.Throws(Of WebException)(Function() clsCommon.GetRequest(szUrl))
        Dim szLog As String = ReadLog(szDir, "LogmPos.txt")
        Assert.Contains("clsCommon.PostRequest.Error", szLog)
        Assert.Contains("clsCommon.GetRequest.Error", szLog)
        Assert.False(clsCommon.CheckForInternetConnection())
    End Sub

    ' The data helpers do as their comments say.
    <Fact>
    Public Sub DataHelpers()
        ' An empty array gives Nothing, not an empty string.
        Assert.Null(clsCommon.ByteArrayToString(New Byte() {}))
        Assert.Equal("AQID/w==", clsCommon.ByteArrayToString(New Byte() {1, 2, 3, 255}))
        ' Each character becomes a space and two hex digits, so "AB" gives " 41 42".
        Assert.Equal(" 41 42", clsCommon.Data_Asc_Hex("AB"))
        Assert.Equal("", clsCommon.Data_Asc_Hex(""))

        Dim dt As New DataTable
        dt.Columns.Add("cmpName")
        dt.Columns.Add("cmpFullAddr")
        dt.Columns.Add("cmpActComName")
        ' The result is the table's columns that are missing from the list, in table order and
        ' comma-joined. Matching is case-sensitive, so "CMPNAME" does not exclude cmpName.
        Assert.Equal("cmpName,cmpActComName", clsCommon.GetColumnString(dt, New List(Of String) From {"cmpFullAddr", "CMPNAME"}))
        ' When every column is listed, the result is an empty string.
        Assert.Equal("", clsCommon.GetColumnString(dt, New List(Of String) From {"cmpName", "cmpFullAddr", "cmpActComName"}))
        Assert.Equal("1.0.0.0", clsCommon.mdGetVersion())
    End Sub

    ' mdLong and mdVal read 16-bit numbers and text without digits; a string without line breaks
    ' is its own line 2.
    <Fact>
    Public Sub NumberAndLineHelpers()
        Assert.Equal(7L, mdLong(CShort(7)))
        Assert.Equal(7.0, mdVal(CShort(7)))
        ' Text with no digits reads as 0 rather than throwing.
        Assert.Equal(0L, mdLong("none"))
        Assert.Equal("cd", mdGetLineStr("ab" & vbCrLf & "cd", 2))
        Assert.Equal("abcd", mdGetLineStr("abcd", 2))
    End Sub

    ' A missing dBase file gives Nothing.
    <Fact>
    Public Sub ReadDdfFileOfAMissingFileGivesNothing()
        ' A missing file gives Nothing rather than an exception.
        Assert.Null(clsCommon.ReadDdfFile(IO.Path.Combine(NewWorkFolder(), "TITEM.DBF")))
    End Sub

End Class
