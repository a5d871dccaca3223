' Shared helpers for HTTP JSON posting and GET requests, a connectivity probe, assembly version
' lookup, product-type detection, file logging, temp-file naming, table column listing and dBase
' table reading. Product type is resolved lazily by IsPos from a type.dat file and cached in
' gProjType, and GetProjTitle and LogFileException both depend on it. Logging flows from
' LogException or LogTimeDiff into LogFileException, which picks a folder, and then into
' subAppendAllText, which serializes writes across processes with a named mutex. Folders come from
' the WorkFolder registry value, and an empty value makes logging silently do nothing.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading

Public Class clsCommon
    ''' <summary>
    ''' The body is sent UTF-8 encoded as JSON, and ContentLength uses the byte count so multibyte
    ''' characters are counted correctly; the timeout is in milliseconds, with a default of 120000,
    ''' or two minutes.
    ''' </summary>
    Public Shared Function PostRequest(ByVal Url As String, ByVal objBody As String, Optional nTimeout As Integer = 120000) As String
        Try
            Dim objRequest As WebRequest = WebRequest.Create(Url)
            objRequest.Method = "POST"
            objRequest.ContentType = "application/json"
            objRequest.Timeout = nTimeout
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(objBody)
            objRequest.ContentLength = byteArray.Length
            ' The request stream must be written and closed before GetResponse is called, or the
            ' request is not sent.
            Dim dataStream As Stream = objRequest.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()

            Dim response As WebResponse = objRequest.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()

            Return responseFromServer

        Catch ex As Exception
            ' The error is logged and then rethrown, so callers still see the failure.
            clsCommon.LogException("clsCommon.PostRequest.Error : ", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Issues a GET with the default method and timeout and returns the whole response body as one
    ''' string.
    ''' </summary>
    Public Shared Function GetRequest(ByVal Url As String) As String
        Try

            Dim request As WebRequest = WebRequest.Create(Url)
            Dim response As WebResponse = request.GetResponse()
            Dim dataStream As Stream = response.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            dataStream.Close()
            reader.Close()
            Return responseFromServer
        Catch ex As Exception
            clsCommon.LogException("clsCommon.GetRequest.Error : ", ex)
            Throw ex

        End Try
    End Function


    ''' <summary>
    ''' Returns True if the probe page can be opened; any exception, such as a DNS failure or
    ''' timeout, yields False.
    ''' </summary>
    Public Shared Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.connectivity.example/testconnection.html")
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function ByteArrayToString(ByVal buffer() As Byte) As String
        ' An empty array gives Nothing rather than an empty string; otherwise the result is
        ' Base64, so bytes 1,2,3 become "AQID".
        If buffer.Length = 0 Then Return Nothing

        Return Convert.ToBase64String(buffer)
    End Function

    Public Shared Function GetProjTitle() As String
        If clsCommon.IsPos Then
            Return "mPos"
        Else
            Return "mPoint"
        End If
    End Function

    Public Shared Function mdGetVersion() As String

        Dim objAssmb = System.Reflection.Assembly.GetExecutingAssembly
        Dim objVersion As System.Version = objAssmb.GetName.Version
        Return objVersion.ToString
    End Function
    ''' <summary>
    ''' Only while gProjType is still ProjNon is type.dat read from the current directory; the
    ''' result is then cached in gProjType. The comparison is exact, so "2" gives mPoint, while "1",
    ''' any other text such as "2" followed by a newline, or a missing file gives mPos.
    ''' </summary>
    Public Shared Function IsPos() As Boolean
        If gProjType = enumProjType.ProjNon Then
            If File.Exists("type.dat") Then
                Dim szProj As String = File.ReadAllText("type.dat")
                If szProj = "1" Then
                    gProjType = enumProjType.ProjmPos
                ElseIf szProj = "2" Then
                    gProjType = enumProjType.ProjmPoint
                Else
                    gProjType = enumProjType.ProjmPos
                End If
            Else
                gProjType = enumProjType.ProjmPos
            End If
        End If

        If gProjType = enumProjType.ProjmPos Then
            Return True
        Else
            Return False

        End If
    End Function
    Public Shared Function IsServer() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Appends to Rest_log.txt in the work folder. In multi-line mode the module and the text go on
    ''' separate lines; otherwise they are joined with "--&gt;".
    ''' </summary>
    Public Shared Sub xxLogMsg(ByVal bMultiLine As Boolean, ByVal szModule As String, ByVal szStr As String)
        Dim szLogFile As String = "Rest_log.txt"
        Dim szPath As String
        Dim szLogStr As String
        Dim szWork = mdRegistry.mdRegGetLocalMachineString("WorkFolder", "")
        If szWork = "" Then Exit Sub

        szPath = szWork + "\" + szLogFile

        If bMultiLine Then
            szLogStr = "--> " + szModule + vbCrLf + szStr + vbCrLf
        Else
            szLogStr = "--> " + szModule + "-->" + szStr + vbCrLf
        End If

        If IO.File.Exists(szPath) Then
            Dim fInfo As FileInfo = New FileInfo(szPath)
            Dim nLen As Long = fInfo.Length
            ' The limit here is 5,000,000,000 bytes, but subAppendAllText deletes files over
            ' 50,000,000 bytes first, so that lower limit is the one that takes effect.
            If nLen > 5000000000 Then
                fInfo.Delete()
            End If
        End If
        subAppendAllText(szPath, szLogStr)
    End Sub

    ''' <summary>
    ''' Deletes only the work-folder copy of LogmPos.txt; when IsPos is False, LogFileException
    ''' writes to the temp folder instead.
    ''' </summary>
    Public Shared Sub LogExceptionClear()
        Dim szWork = mdRegistry.mdRegGetLocalMachineString("WorkFolder", "")
        If szWork = "" Then Exit Sub
        Dim szPath As String = szWork + "\LogmPos.txt"

        IO.File.Delete(szPath)
    End Sub

    Public Shared Sub LogTimeDiff(ByRef timePrev As DateTime, ByVal szMsg As String)
        Dim diff As TimeSpan

        diff = Now - timePrev
        ' Elapsed time is shown in seconds, so 1500 ms gives "1.5". The ByRef argument is read but
        ' never changed.
        Dim szStr As String = szMsg + ": Time (sec): " + CStr(diff.TotalMilliseconds / 1000) + vbCrLf
        clsCommon.LogException(szStr, Nothing)
    End Sub

    Public Shared Sub LogException(ByVal zsMsg As String, Optional exRef As Exception = Nothing)
        Dim ex As Exception
        Dim szStr As String

        ex = exRef

        If ex Is Nothing Then
            ' Timestamps include milliseconds so that entries written close together can still be
            ' ordered.
            szStr = ">>>--------mdLogException--Message----- " + Now.ToString("yyyy-MM-dd HH:mm:ss:fff") + vbCrLf
            szStr += zsMsg + vbCrLf + vbCrLf
        Else
            szStr = "!!!>>>--------mdLogException--Exception------------------------------------ " + Now.ToString("yyyy-MM-dd HH:mm:ss:fff") + vbCrLf
            szStr += zsMsg + vbCrLf
            ' Walks the InnerException chain, writing the stack trace, source and ToString for
            ' each level, and stops at the first level that has no inner exception.
            Do
                szStr += vbCrLf + "ex.StackTrace" + vbCrLf + ex.StackTrace + vbCrLf + vbCrLf
                szStr += vbCrLf + "ex.Source" + vbCrLf + ex.Source + vbCrLf + vbCrLf
                szStr += vbCrLf + "ex.ToString" + vbCrLf + ex.ToString + vbCrLf + vbCrLf
                If ex.InnerException Is Nothing Then Exit Do
                szStr &= "--------ex.InnerException.Message" + vbCrLf + ex.InnerException.Message + vbCrLf + vbCrLf
                ' At this point ex is still the outer level, so this prints the outer message
                ' after the inner one, and then ex moves down one level.
                szStr &= "--------ex.InnerException--- " + vbCrLf + "ex.Message" + vbCrLf + ex.Message + vbCrLf + vbCrLf
                ex = ex.InnerException
            Loop
        End If
        LogFileException(szStr)
    End Sub
    Public Shared Sub LogFileException(ByVal szStr As String)
        Dim szPath As String
        Dim szWork As String
        If clsCommon.IsPos Then
            szWork = mdRegistry.mdRegGetLocalMachineString("WorkFolder", "")
        Else
            ' GetTempPath already ends in a backslash, so the built path contains a doubled
            ' separator, which Windows accepts.
            szWork = System.IO.Path.GetTempPath()
        End If
        If szWork = "" Then Exit Sub
        szPath = szWork + "\LogmPos.txt"
        subAppendAllText(szPath, szStr)
    End Sub
    Private Shared Sub subAppendAllText(ByVal szFile As String, ByVal value As String)
        Dim dtStart As DateTime
        Dim mu As Mutex = Nothing
        Dim bMuxOpen As Boolean = False
        ' The named mutex is system-wide, so separate processes that log to the same file take
        ' turns.
        mu = New Mutex(False, "mutexLogFile")

        dtStart = Now
        Try
            ' Waits up to 2000 ms; on a timeout bMuxOpen stays False and the text is not written.
            bMuxOpen = mu.WaitOne(2000)
            If bMuxOpen Then
                If IO.File.Exists(szFile) Then
                    Dim fInfo As FileInfo = New FileInfo(szFile)
                    ' Files over 50,000,000 bytes are deleted before appending, so the log
                    ' restarts from empty.
                    If fInfo.Length > 50000000 Then
                        IO.File.Delete(szFile)
                    End If
                End If

                IO.File.AppendAllText(szFile, value)
            End If
        Catch ex As AbandonedMutexException
            ' An abandoned mutex is still acquired by this thread, so the text is written and the
            ' mutex must be released in Finally.
            bMuxOpen = True
            IO.File.AppendAllText(szFile, value)
        Catch ex As Exception
        Finally
            If bMuxOpen Then
                mu.ReleaseMutex()
            End If
            ' A new mutex handle is opened on every call and disposed here.
            mu.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Joins column names with commas and skips excluded names using a case-sensitive match, so
    ''' columns A, B, C with B excluded give "A,C".
    ''' </summary>
    Public Shared Function GetColumnString(ByVal dt As DataTable, ByVal lstExclude As List(Of String)) As String
        Dim SbColumn As New StringBuilder
        For i = 0 To dt.Columns.Count - 1
            If lstExclude.Contains(dt.Columns(i).ColumnName) Then Continue For
            If SbColumn.Length > 0 Then SbColumn.Append(",")
            SbColumn.Append(dt.Columns(i).ColumnName)
        Next
        Return SbColumn.ToString
    End Function

    Public Shared Function GetWorkFolder() As String
        Return mdRegistry.mdRegGetLocalMachineString("WorkFolder", "")
    End Function
    Public Shared Function GetTmpFolder() As String
        Dim szWorkPath = mdRegistry.mdRegGetLocalMachineString("WorkFolder", "")
        ' Logs the problem and then throws, so callers cannot go on with an empty folder.
        If szWorkPath = "" Then
            LogException("Error on working folder", Nothing)
            Throw New System.Exception("WorkFolder registry not set")
        End If
        ' Adds a trailing backslash so callers can append a file name directly.
        If Right(szWorkPath, 1) <> "\" Then
            szWorkPath = szWorkPath + "\"
        End If
        Return szWorkPath
    End Function
    Public Shared Function GetTmpFileName() As String
        Dim szTmp As String
        Dim szTmpFile As String
        Dim szTmpPath As String
        Dim dtNow As DateTime

        dtNow = Now
        ' Now is read twice; the millisecond comes from the first read and the minute from the
        ' second. For example, millisecond 255 and minute 30 give "~tFF1E.tmp".
        szTmp = Hex(dtNow.Millisecond)
        dtNow = Now
        szTmpPath = GetTmpFolder()

        szTmpFile = szTmpPath & "~t" & szTmp & Hex(dtNow.Minute) & ".tmp"
        Return (szTmpFile)
    End Function

    Public Shared Function Data_Asc_Hex(ByVal Data As String) As String
        Dim FirstData As String
        Dim Buffer As String

        Buffer = ""
        Do While (Data.Length > 0)
            ' Asc uses the system ANSI code page, and each code is prefixed with a space, so "AB"
            ' gives " 41 42".
            FirstData = Hex(Asc(Data.Substring(0, 1).ToString))
            Data = Data.Substring(1, Data.Length - 1)
            Buffer = Buffer + " " & FirstData
        Loop
        Return Buffer
    End Function

    Public Shared Function ReadDdfFile(ByVal szFileName As String) As DataTable
        Dim dtResult As DataTable = Nothing
        If File.Exists(szFileName) Then
            Dim conStrBuilder As New OleDbConnectionStringBuilder
            ' Jet treats the folder as the database and the file name as the table name in the
            ' SELECT.
            conStrBuilder.DataSource = IO.Path.GetDirectoryName(szFileName)
            conStrBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
            conStrBuilder.Add("Extended Properties", "dBase III")
            Using dbCon As New OleDbConnection
                dbCon.ConnectionString = conStrBuilder.ConnectionString
                Using dbCmd As New OleDbCommand
                    dbCmd.Connection = dbCon
                    dbCmd.CommandText = "SELECT * FROM " & IO.Path.GetFileName(szFileName)
                    dbCon.Open()

                    dtResult = New DataTable
                    dtResult.Load(dbCmd.ExecuteReader())
                End Using
            End Using
        End If
        ' Returns Nothing when the file does not exist.
        Return (dtResult)
    End Function
End Class
