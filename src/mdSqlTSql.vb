Module mdSqlTSql

    Public Function mdSQLTransStart() As String
        Dim SQL As String = " declare @dbid int " & vbCrLf
        SQL &= " begin transaction " & vbCrLf
        mdSQLTransStart = SQL
    End Function

    Public Function mdSQLTransStartInsert(ByRef szTable As String, ByRef sqlField As String, ByRef sqlValue As String) As String
        Dim SQL As String = " declare @dbid int " & vbCrLf
        SQL &= " begin transaction " & vbCrLf

        SQL &= " INSERT " & szTable & "(" & sqlField & ") Values(" & sqlValue & ");" & vbCrLf
        SQL &= " IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END;" & vbCrLf
        SQL &= " select @dbid=CAST(@@IDENTITY  as int); " & vbCrLf

        mdSQLTransStartInsert = SQL

    End Function

    ''' <summary>
    ''' Extends the caller's batch in place, with the same rollback check as the header insert.
    ''' </summary>
    Public Sub mdSQLTransInsert(ByRef SQL As String, ByRef szTable As String, ByRef sqlField As String, ByRef sqlValue As String)
        SQL &= " INSERT " & szTable & "(" & sqlField & ") Values(" & sqlValue & ");" & vbCrLf
        SQL &= " IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END;" & vbCrLf
    End Sub

    ''' <summary>
    ''' Emits the same text as the String overload; AppendLine supplies the line breaks.
    ''' </summary>
    Public Sub mdSQLTransInsert(ByRef SQL As System.Text.StringBuilder, ByRef szTable As String, ByRef sqlField As System.Text.StringBuilder, ByRef sqlValue As System.Text.StringBuilder)
        SQL.AppendLine(" INSERT " & szTable & "(" & sqlField.ToString & ") Values(" & sqlValue.ToString & "); ")
        SQL.AppendLine(" IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END; ")
    End Sub

    Public Sub mdSQLTransInsertSimple(ByRef SQL As String, ByRef szTable As String, ByRef sqlField As String, ByRef sqlValue As String)
        SQL &= " INSERT " & szTable & "(" & sqlField & ") Values(" & sqlValue & ");" & vbCrLf
    End Sub

    ''' <summary>
    ''' An empty condition deletes every row. In this overload the semicolon is added only together
    ''' with a WHERE clause.
    ''' </summary>
    Public Sub mdSQLTransDelete(ByRef SQL As String, ByVal szTable As String, ByVal sqlCondition As String)

        SQL &= " DELETE FROM " & szTable
        If sqlCondition <> "" Then
            SQL &= " WHERE " & sqlCondition & "; "
        End If
        SQL &= vbCrLf
        SQL &= " IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END;" & vbCrLf
    End Sub

    Public Sub mdSQLTransDelete(ByRef SQL As System.Text.StringBuilder, ByVal szTable As String, ByVal sqlCondition As String)

        If sqlCondition = "" Then
            SQL.AppendLine(" DELETE FROM " & szTable & "; ")
        Else
            SQL.AppendLine(" DELETE FROM " & szTable & " WHERE " & sqlCondition & "; ")
        End If

        SQL.AppendLine(" IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END; ")
    End Sub

    ''' <summary>
    ''' An empty condition updates every row of szTable.
    ''' </summary>
    Public Sub mdSQLTransSet(ByRef SQL As String, ByRef szTable As String, ByVal szSet As String, Optional ByVal sqlCondition As String = "")
        If sqlCondition.Length = 0 Then
            SQL &= " UPDATE " & szTable & " SET " & szSet & ";" & vbCrLf
        Else
            SQL &= " UPDATE " & szTable & " SET " & szSet & " WHERE " & sqlCondition & ";" & vbCrLf
        End If
        SQL &= " IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END;" & vbCrLf
    End Sub

    Public Sub mdSQLTransSet(ByRef SQL As System.Text.StringBuilder, ByRef szTable As String, ByVal szSet As System.Text.StringBuilder, Optional ByVal sqlCondition As String = "")
        If sqlCondition.Length = 0 Then
            SQL.AppendLine(" UPDATE " & szTable & " SET " & szSet.ToString & ";")
        Else
            SQL.AppendLine(" UPDATE " & szTable & " SET " & szSet.ToString & " WHERE " & sqlCondition & ";")
        End If
        SQL.AppendLine(" IF @@error <> 0 BEGIN ROLLBACK TRANSACTION SELECT (-1) RETURN END;")
    End Sub

    ''' <summary>
    ''' Turns user search text into a LIKE pattern and doubles single quotes for use inside a quoted
    ''' literal. In basic mode "*ab" becomes "%ab", is wrapped as "%%ab%" and collapses to "%ab%",
    ''' and "O'Neil" becomes "%O''Neil%". An empty input becomes "%", which matches anything.
    ''' </summary>
    Public Function mdSQLMakeSearchString(ByVal szSch As String) As String
        Dim RetStr As String = szSch
        If gbUseAdvanceSearch Then
            RetStr = RetStr.Replace("*", "%")
        Else
            RetStr = RetStr.Replace("%", "")
            RetStr = RetStr.Replace("**", "*")
            RetStr = RetStr.Replace("*", "%")
            If RetStr = "" Or RetStr = "%" Then
                RetStr = "%"
            Else
                RetStr = "%" & RetStr & "%"
            End If
        End If
        RetStr = RetStr.Replace("%%", "%")
        RetStr = RetStr.Replace("'", "''")

        Return RetStr
    End Function

    ''' <summary>
    ''' A term list joined by "&amp;&amp;" becomes an AND of LIKE tests, and anything else is split
    ''' on "||" and ORed. "&amp;&amp;" is checked first, so "a&amp;&amp;b||c" gives two ANDed terms,
    ''' "a" and "b||c". Empty pieces are dropped, and an empty szSch returns "". Each term is
    ''' appended to szDispSch with the same separator, after whatever szDispSch already holds.
    ''' </summary>
    Public Function mdSQLMakeFullSearchString(ByVal szFieldName As String, ByVal szSch As String, ByRef szDispSch As String) As String

        Dim sqlCond As String
        Dim sch() As String
        Dim sp() As String
        Dim sx As String

        If szSch.Contains("&&") Then

            sp = New String() {"&&"}
            sch = szSch.Split(sp, System.StringSplitOptions.RemoveEmptyEntries)
            sqlCond = ""
            For Each sx In sch

                If sqlCond <> "" Then
                    sqlCond &= " AND "
                End If
                sqlCond &= szFieldName & " like '%" & mdSQLMkStr(sx) & "%'"
                If szDispSch <> "" Then
                    szDispSch = szDispSch & "&&"
                End If
                szDispSch = szDispSch & sx
            Next

            Return sqlCond
        End If
        sp = New String() {"||"}
        sch = szSch.Split(sp, System.StringSplitOptions.RemoveEmptyEntries)
        sqlCond = ""
        For Each sx In sch

            If sqlCond <> "" Then
                sqlCond &= " OR "
            End If
            ' For field Name and "ab||cd" this builds "Name like '%ab%' OR Name like '%cd%'", with
            ' each term passed through mdSQLMkStr.
            sqlCond &= szFieldName & " like '%" & mdSQLMkStr(sx) & "%'"
            If szDispSch <> "" Then
                szDispSch = szDispSch & "||"
            End If
            szDispSch = szDispSch & sx
        Next

        Return sqlCond
    End Function
End Module
