''' <summary>
''' Gathers small helpers for temp folder and file names, culture-based date formats, whitespace
''' trimming, loose numeric parsing, a nested wait cursor and CR/LF line handling. mdCreateTmpFolder
''' and mdGetTmpFileName both build names under the folder from mdGetTmpPath. mdLong and mdVal pass
''' strings through subGetVal before converting. mdWait and mdIsWait share the counter
''' lWaitCursorCnt. mdGetDateFormatted formats with the pattern from mdGetDateFormat.
''' </summary>
Module mdUtil
    ''' <summary>
    ''' Depth of nested wait requests; the wait cursor stays on while it is above zero.
    ''' </summary>
    Private lWaitCursorCnt As Long = 0
    Function mdCreateTmpFolder() As String
        Dim Ms As Integer
        Dim Mi As Integer
        Dim Tmp As String
        Dim TmpPath As String

        Ms = Now.Millisecond
        Mi = Now.Minute
        TmpPath = mdGetTmpPath()
        ' The name is the hex of millisecond, minute, hour, day, month and year joined with no
        ' separator, so two calls in the same millisecond produce the same folder name.
        Tmp = TmpPath & "~BA" & Hex(Ms) & Hex(Mi) & Hex(Now.Hour) & Hex(Now.Day) & Hex(Now.Month) & Hex(Now.Year)
        MkDir(Tmp)
        ' The trailing backslash lets callers append a file name directly.
        mdCreateTmpFolder = Tmp & "\"
    End Function

    Function mdGetTmpFileName() As String
        Dim Ms As Integer
        Dim Mi As Integer
        Dim Tmp As String
        Dim TmpPath As String

        Ms = Now.Millisecond
        Mi = Now.Minute
        TmpPath = mdGetTmpPath()
        ' Uses the same time-based scheme with a different prefix; only the path is returned and
        ' nothing is created on disk.
        Tmp = TmpPath & "~t" & Hex(Ms) & Hex(Mi) & Hex(Now.Hour) & Hex(Now.Day) & Hex(Now.Month) & Hex(Now.Year)

        mdGetTmpFileName = Tmp
    End Function
    Function mdGetTmpPath() As String
        Dim TmpPath As String

        TmpPath = System.IO.Path.GetTempPath()
        ' Makes sure the returned folder ends in a backslash so names can be appended.
        If Microsoft.VisualBasic.Right(TmpPath, 1) <> "\" Then
            TmpPath = TmpPath & "\"
        End If
        mdGetTmpPath = TmpPath
    End Function
    ''' <summary>
    ''' 現在の言語・地域設定にもとづいた年月日表示順序の書式文字列を取得
    ''' </summary>
    Public Function mdGetDateFormat() As String
        Dim shortDateFormat As String
        Dim dateSeparator As String
        Dim format As String
        shortDateFormat = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
        dateSeparator = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator
        ' Only the first and last letters of the culture's short date pattern are checked,
        ' ignoring case; for example "yyyy/MM/dd" starts with Y and ends with D, so the result is
        ' rebuilt as four-digit year, two-digit month and day with the culture's separator.
        If shortDateFormat.ToUpper().StartsWith("Y") _
            AndAlso shortDateFormat.ToUpper().EndsWith("D") Then
            format = "yyyy" + dateSeparator + "MM" + dateSeparator + "dd"
            Return format
        ElseIf shortDateFormat.ToUpper().StartsWith("D") _
            AndAlso shortDateFormat.ToUpper().EndsWith("Y") Then
            format = "dd" + dateSeparator + "MM" + dateSeparator + "yyyy"
            Return format
        ElseIf shortDateFormat.ToUpper().StartsWith("M") _
        AndAlso shortDateFormat.ToUpper().EndsWith("Y") Then
            format = "MM" + dateSeparator + "dd" + dateSeparator + "yyyy"
            Return format
        Else
            ' Any other order, such as a pattern starting with Y and ending with M, yields an
            ' empty format.
            Return ""
        End If
    End Function

    ''' <summary>
    ''' 現在の言語・地域設定にもとづいた年月日表示順序の書式の
    ''' 日付文字列を取得する
    ''' </summary>
    Public Function mdGetDateFormatted(ByVal dtDate As DateTime) As String
        Return dtDate.ToString(mdGetDateFormat())
    End Function

    Sub mdEnabledCtrl(ByVal obj As Object, Optional ByVal bEnable As Boolean = True)
    End Sub
    Sub mdClrTextCtrl(ByVal obj As Object)
    End Sub
    Sub mdTrimTextCtrl(ByVal obj As Object)
    End Sub
    Sub mdTrim(ByRef str As String)
        ' Trims both ends, then repeatedly replaces double spaces until none remain; "a    b"
        ' becomes "a  b" and then "a b".
        str = str.Trim
        Do While InStr(str, "  ") <> 0
            str = str.Replace("  ", " ")
        Loop
    End Sub
    Function mdTrimRet(ByVal str As Object) As String
        ' DBNull and Nothing both come back as an empty string, so database fields can be passed
        ' straight in.
        If str Is System.DBNull.Value Then Return ""
        If str Is Nothing Then Return ""
        mdTrimRet = CStr(str).Trim
        Do While InStr(mdTrimRet, "  ") <> 0
            mdTrimRet = mdTrimRet.Replace("  ", " ")
        Loop
    End Function
    Function mdTrimNoSp(ByVal str As Object) As String
        If str Is System.DBNull.Value Then Return ""
        If str Is Nothing Then Return ""
        mdTrimNoSp = CStr(str).Trim
        Dim i As Integer = 0
        ' The counter forces at least three passes, and each pass removes all spaces, so the
        ' result has no spaces at all.
        Do While InStr(mdTrimNoSp, " ") <> 0 OrElse i <= 2
            mdTrimNoSp = mdTrimNoSp.Replace(" ", "")
            i += 1
        Loop
    End Function

    ''' <summary>
    ''' Keeps digits, the first "." only, and "-" only when nothing has been kept yet; letters and
    ''' commas are dropped, so "-1,234.5.6kg" becomes "-1234.56".
    ''' </summary>
    Private Sub subGetVal(ByRef str As String)
        Dim i As Integer
        Dim ch As Char
        Dim NewStr As String
        Dim iPCnt As Integer

        NewStr = ""
        iPCnt = 0
        For i = 0 To str.Length - 1
            ch = str(i)
            If ch = "." Then
                If iPCnt = 0 Then
                    iPCnt += 1
                    NewStr = NewStr & ch
                End If
            ElseIf ch = "-" Then
                If NewStr = "" Then
                    NewStr = NewStr & ch
                End If
            ElseIf Char.IsNumber(ch) Then
                NewStr = NewStr & ch
            End If
        Next
        ' A lone sign or point has no digits and is turned into "0" so the callers' conversion
        ' does not fail on it.
        If NewStr = "." Then
            NewStr = "0"
        ElseIf NewStr = "-" Then
            NewStr = "0"
        ElseIf NewStr = "-." Then
            NewStr = "0"
        End If
        str = NewStr
    End Sub
    Function mdLong(ByVal Value) As Long
        ' Dispatches on the runtime type: numeric, date and boolean values go through CLng, while
        ' char, object, error, empty and null give 0.
        Select Case VarType(Value)
            Case VariantType.Char
                Return 0
            Case VariantType.DataObject
                Return 0
            Case VariantType.Decimal
                Return CLng(Value)
            Case VariantType.Byte
                Return CLng(Value)
            Case VariantType.Error
                Return 0
            Case VariantType.Empty
                Return 0
            Case VariantType.Long
                Return CLng(Value)
            Case VariantType.Short
                Return CLng(Value)
            Case VariantType.Object
                Return 0
            Case VariantType.Single
                Return CLng(Value)
            Case VariantType.String
                ' Strings are filtered by subGetVal first; "12.5円" becomes "12.5", and CLng then
                ' rounds half to even, giving 12.
                If Value.Length = 0 Then Return 0
                Dim str As String = CStr(Value)
                subGetVal(str)
                ' Text with no digits at all, such as "abc", filters to an empty string and is
                ' read as zero.
                If str = "" Then str = "0"
                Return CLng(str)
            Case VariantType.Integer
                Return CLng(Value)
            Case VariantType.Double
                Return CLng(Value)
            Case VariantType.Date
                Return CLng(Value)
            Case VariantType.Boolean
                Return CLng(Value)
            Case VariantType.Null
                Return 0
        End Select
        Return 0
    End Function
    Function mdVal(ByVal Value) As Double
        ' Same dispatch as mdLong but converts to Double, so "-3.5kg" gives -3.5 with the fraction
        ' kept.
        Select Case VarType(Value)
            Case VariantType.Char
                Return 0
            Case VariantType.DataObject
                Return 0
            Case VariantType.Decimal
                Return CDbl(Value)
            Case VariantType.Byte
                Return CDbl(Value)
            Case VariantType.Error
                Return 0
            Case VariantType.Empty
                Return 0
            Case VariantType.Long
                Return CDbl(Value)
            Case VariantType.Short
                Return CDbl(Value)
            Case VariantType.Object
                Return 0
            Case VariantType.Single
                Return CDbl(Value)
            Case VariantType.String
                If Value.Length = 0 Then Return 0
                Dim str As String = CStr(Value)
                subGetVal(str)
                If str = "" Then str = "0"
                Return CDbl(str)
            Case VariantType.Integer
                Return CDbl(Value)
            Case VariantType.Double
                Return CDbl(Value)
            Case VariantType.Date
                Return CDbl(Value)
            Case VariantType.Boolean
                Return CDbl(Value)
            Case VariantType.Null
                Return 0
        End Select
        Return 0
    End Function
    Function mdStr(ByVal Value) As String
        ' Only an actual String value is returned; every other type, including numbers, gives an
        ' empty string, so mdStr(5) is "".
        Select Case VarType(Value)
            Case VariantType.Char
                Return ""
            Case VariantType.DataObject
                Return ""
            Case VariantType.Decimal
                Return ""
            Case VariantType.Error
                Return ""
            Case VariantType.Empty
                Return ""
            Case VariantType.Long
                Return ""
            Case VariantType.Short
                Return ""
            Case VariantType.Object
                Return ""
            Case VariantType.Single
                Return ""
            Case VariantType.String
                Return CStr(Value)
            Case VariantType.Integer
                Return ""
            Case VariantType.Double
                Return ""
            Case VariantType.Date
                Return ""
            Case VariantType.Boolean
                Return ""
            Case VariantType.Null
                Return ""
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Calls with True and False are meant to pair up; a False call never takes the counter below
    ''' zero, and the cursor goes back to default only when the outermost wait ends.
    ''' </summary>
    Sub mdWait(Optional ByVal bWait As Boolean = True)
        If bWait Then
            lWaitCursorCnt += 1
        ElseIf lWaitCursorCnt > 0 Then
            lWaitCursorCnt -= 1
        End If
        Cursor.Current = If(mdIsWait(), Cursors.WaitCursor, Cursors.Default)
    End Sub
    Sub mdWaitReset()
    End Sub
    Function mdIsWait() As Boolean
        ' Starts as True and falls back to False only when no wait is pending.
        mdIsWait = True
        If lWaitCursorCnt = 0 Then Return False
    End Function
    ''' <summary>
    ''' Returns the 1-based line lNum of text whose lines end in CR followed by LF; for "ab", CR LF,
    ''' "cd", CR LF, "ef" and lNum 2, the loop leaves iCnt1 at the first CR (3) and iCnt2 at the
    ''' second (7), and Mid from 5 for 2 characters gives "cd".
    ''' </summary>
    Function mdGetLineStr(ByVal szStr As String, ByVal lNum As Long) As String
        Dim iCnt1, iCnt2 As Integer
        Dim lLoop1 As Long
        Dim iLen As Integer

        iCnt1 = 1
        iCnt2 = 1
        mdGetLineStr = ""

        Select Case lNum
            Case 1
                ' The first line is the text before the first CR, or the whole string when there
                ' is none.
                iCnt2 = InStr(iCnt2, szStr, vbCr)
                If iCnt2 > 0 Then
                    mdGetLineStr = Left(szStr, iCnt2 - 1)
                Else
                    mdGetLineStr = szStr
                End If
            Case Else
                ' With no line break there is only one line, which is also the last.
                If InStr(szStr, vbCr) = 0 Then Return szStr
                For lLoop1 = 1 To lNum
                    iCnt1 = iCnt2
                    iCnt2 = iCnt2 + 1
                    iCnt2 = InStr(iCnt2, szStr, vbCr)
                    ' A line number past the end stops here, leaving iCnt1 on the last CR, so the
                    ' last line is returned.
                    If iCnt2 = 0 Then Exit For
                Next

                ' Skips the CR and the LF that follows it to reach the start of the line.
                iCnt1 = iCnt1 + 2
                If iCnt2 > 0 Then
                    iLen = iCnt2 - iCnt1
                    mdGetLineStr = Mid(szStr, iCnt1, iLen)
                Else
                    ' The last line has no CR after it, so it runs to the end of the string.
                    iLen = Len(szStr) - iCnt1 + 1
                    mdGetLineStr = Right(szStr, iLen)
                End If
        End Select
    End Function
    Function mdRemoveLineChr(ByVal szStr As String) As String
        Dim iCnt As Integer
        Dim szRet As String

        szRet = szStr
        iCnt = 1

        Do
            ' The search restarts from the start after each removal, so every LF is removed while
            ' CR stays; "a", CR LF, "b" becomes "a", CR, "b".
            iCnt = InStr(1, szRet, vbLf)
            If iCnt > 0 Then szRet = Left(szRet, iCnt - 1) & Right(szRet, Len(szRet) - iCnt)
        Loop While iCnt > 0

        mdRemoveLineChr = szRet
    End Function
    Function mdCalLine(ByVal szStr As String) As Long
        Dim i As Integer
        Dim lCnt As Long

        i = 0
        lCnt = 0

        ' Counts one line plus one for each CR; an empty string gives 1, and "a", CR LF, "b" gives
        ' 2, matching the numbering used by mdGetLineStr.
        Do
            lCnt = lCnt + 1
            i += 1
            i = InStr(i, szStr, vbCr)
        Loop While i <> 0

        mdCalLine = lCnt
    End Function
End Module
