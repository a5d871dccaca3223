Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Text

Public Class clsSQLConn : Implements IDisposable
    Private disposed As Boolean = False ' To detect redundant calls
    Private _Conn As SqlClient.SqlConnection
    Private _Cmd As SqlClient.SqlCommand
    Private Adapter As SqlDataAdapter
    Private _szSQLConn As String

    Public _nConnTimeOut As Integer = 0
    Public _nCmdTimeOut As Integer = 210

    Public Sub New(ByVal szSQLConn As String)
        _szSQLConn = szSQLConn
    End Sub

    Private Function OpenConnection() As Boolean
        Try
            If _Conn Is Nothing Then
                Try
                    If _nConnTimeOut = 0 Then
                        _Conn = New SqlConnection(_szSQLConn)
                    Else
                        _Conn = New SqlConnection(_szSQLConn & "; Connection Timeout=" & _nConnTimeOut & ";")
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If

            If _Conn.State = System.Data.ConnectionState.Open Then
                Return True
            Else
                _Conn.Open()
                Return True
            End If
        Catch ex As Exception
            Throw New Exception("SQLOpenConnection", ex)
        End Try
    End Function
    Private Sub CloseConnection()
        If Not Adapter Is Nothing Then
            Adapter.Dispose()
            Adapter = Nothing
        End If

        If Not _Cmd Is Nothing Then
            _Cmd.Dispose()
            _Cmd = Nothing
        End If

        If Not _Conn Is Nothing Then
            _Conn.Close()
            _Conn.Dispose()
            _Conn = Nothing
        End If
    End Sub

    Public Function ExecuteCommand(ByRef SQLCmd As SqlClient.SqlCommand) As Boolean
        Try
            If OpenConnection() = False Then
                Return False
            End If
            _Cmd = SQLCmd
            _Cmd.Connection = _Conn


            If Not mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "-1") = "-1" Then
                _nCmdTimeOut = mdVal(mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "210"))
            End If
            If _nCmdTimeOut <> _Cmd.CommandTimeout Then
                _Cmd.CommandTimeout = _nCmdTimeOut
            End If

            _Cmd.ExecuteNonQuery()
            CloseConnection()
            Return True
        Catch ex As Exception
            Throw New Exception("ExecuteCommand", ex)
        End Try
    End Function

    Public Function ExecString(ByVal SQL As String) As Boolean
        Try
            If OpenConnection() = False Then
                Return False
            End If
            If _Cmd Is Nothing Then
                _Cmd = New SqlClient.SqlCommand(SQL, _Conn)
            Else
                _Cmd.CommandText = SQL
            End If


            If Not mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "-1") = "-1" Then
                _nCmdTimeOut = mdVal(mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "210"))
            End If
            If _nCmdTimeOut <> _Cmd.CommandTimeout Then
                _Cmd.CommandTimeout = _nCmdTimeOut
            End If

            subExecString()


            CloseConnection()
            Return True
        Catch ex As Exception
            Throw New Exception("ExecString", ex)
        End Try
    End Function

    Private Function subExecString() As Boolean
        Try
            _Cmd.ExecuteNonQuery()
        Catch ex As Exception
            clsCommon.LogException("SQL: " & _Cmd.CommandText, ex)
            Throw New Exception("subExecString", ex)
        End Try
        Return True
    End Function

    Public Function FillData(ByVal SQL As String, ByVal DataFill As Object, Optional ByVal srcTable As String = Nothing) As Boolean
        Try
            If OpenConnection() = False Then
                Return False
            End If

            If Adapter Is Nothing Then
                Adapter = New SqlDataAdapter
            End If
            If _Cmd Is Nothing Then
                _Cmd = New SqlClient.SqlCommand(SQL, _Conn)
            Else
                _Cmd.CommandText = SQL
            End If
            Adapter.SelectCommand = _Cmd

            If Not mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "-1") = "-1" Then
                _nCmdTimeOut = mdVal(mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "210"))
            End If
            If _nCmdTimeOut <> _Cmd.CommandTimeout Then
                _Cmd.CommandTimeout = _nCmdTimeOut
            End If

            Dim b As Boolean = subFillData(DataFill, srcTable)
            CloseConnection()
            Return b
        Catch ex As Exception
            clsCommon.LogException("SQL: " & If(_Cmd Is Nothing, "", _Cmd.CommandText), ex)
            Throw New Exception("FillData", ex)
        End Try
    End Function
    Private Function subFillData(ByRef DataFill As Object, ByVal srcTable As String) As Boolean
        Try
            If srcTable Is Nothing Then
                Adapter.Fill(DataFill)
            Else
                Adapter.Fill(DataFill, srcTable)
            End If
        Catch ex As Exception
            clsCommon.LogException("SQL: " & _Cmd.CommandText, ex)
            Throw New Exception("FillData", ex)
        End Try

        Return True
    End Function

    Public Function ExecuteScalar(ByVal SQL As String) As Object
        Try
            If OpenConnection() = False Then
                Return False
            End If
            If _Cmd Is Nothing Then
                _Cmd = New SqlClient.SqlCommand(SQL, _Conn)
            Else
                _Cmd.CommandText = SQL
            End If

            If Not mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "-1") = "-1" Then
                _nCmdTimeOut = mdVal(mdRegistry.mdRegGetLocalMachineString("SQLExecTimeout", "210"))
            End If
            If _nCmdTimeOut <> _Cmd.CommandTimeout Then
                _Cmd.CommandTimeout = _nCmdTimeOut
            End If

            ExecuteScalar = _Cmd.ExecuteScalar
            CloseConnection()

            Return ExecuteScalar

        Catch ex As Exception
            clsCommon.LogException("SQL: " & If(_Cmd Is Nothing, "", _Cmd.CommandText), ex)
            Throw New Exception("ExecuteScalar", ex)
        End Try
    End Function

    Public Function IsConnOK(Optional ByVal bIsInternet As Boolean = False) As Boolean
        Dim nTest As Integer = 0
        Dim szerr As String = ""
        IsConnOK = False

        If bIsInternet Then
            _Conn = New SqlConnection(_szSQLConn & "; Connection Timeout=60;")
        Else
            _Conn = New SqlConnection(_szSQLConn & "; Connection Timeout=10;")
        End If
        Try
            _Conn.Open()
        Catch ex As Exception
            szerr = ex.Message
        End Try

        If szerr = "" Then
            IsConnOK = True
        End If

        If IsConnOK = False Then
            Return IsConnOK
        End If

        'To see if we can connect to the database
        _Cmd = New SqlCommand("Select 1", _Conn)

        Try
            nTest = _Cmd.ExecuteScalar
        Catch ex As Exception
            IsConnOK = False
        Finally
            CloseConnection()
        End Try

        If nTest = 1 Then
            Return True
        End If

        Return False
    End Function

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) below.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                CloseConnection()
            End If
            Me.disposed = True
        End If
    End Sub
#End Region

End Class

Friend Module mdDBUtil
    Public Function mdSQLMkStr(ByVal szRef As String) As String
        Dim n As Integer
        Dim szRef1 As String
        Dim szRef2 As String

        n = 1
        If szRef.Length > 0 Then
            While Not n = 0
                n = InStr(n, szRef, "'")
                If n > 0 Then
                    szRef1 = Left(szRef, n)
                    szRef2 = Right(szRef, Len(szRef) - n)
                    szRef = szRef1 & "'" & szRef2
                    n = n + 2
                End If
            End While
            mdSQLMkStr = szRef
        Else
            mdSQLMkStr = ""
        End If
    End Function

    'REM
    'REM {PURPOSE OF PROCEDURE}
    'REM $ Useful For Updating Records
    'REM $ Do Not Ever Use On Add New Record Or Will Not Store Blank
    'REM 
    'REM Return A Formated String That Can Be Used For Insert String
    'REM the value can be any of the supported data types of Visual Basic
    'REM  see VB help system for format information and help
    'REM
    'REM NAMED ARGUMENTS, {ARGUMENT NAME, ARGUMENT TYPE, ARGUMENT USE}
    'REM $ szField As String $ Field Name
    'REM $ Value   As Variant  $ Value To Insert Into Field
    'REM $ sqlSet ByRef As String  $ Return SQL String Value
    'REM
    'REM HISTORY                                                    
    'REM change      date     book            
    'REM 1st version 8/26/91  mailer.bas v1
    'REM Jun 18 2004 Adding Logic for Blank Strings compatible with MS SQL
    REM
    Public Sub mdDBInstStringSet(ByVal szField As String, _
    ByVal Value As Object, _
    ByRef sqlSet As String, _
    Optional ByVal bTSqlKey As Boolean = False)
        Dim sqlField As String = ""
        Dim sqlValue As String = ""

        mdDBInstString(sqlField, sqlValue, szField, Value, sqlSet, bTSqlKey)
    End Sub

    REM *************************************************************************************************
    'REM Returns a SQL formatted date that MS SQL recognizes
    '  
    Public Function mdSQLDateTime(ByVal dtDateTime As Date, Optional ByVal bTime As Boolean = True) As String
        If bTime Then
            Return "'" & dtDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"
        End If
        Return "'" & dtDateTime.ToString("yyyy-MM-dd") & "'"
    End Function

    Public Function mdSQLDateMilliTime(ByVal dtDateTime As Date) As String
        Return "'" & dtDateTime.ToString("yyyy-MM-dd HH:mm:ss:fff") & "'"
    End Function

    REM *************************************************************************************************
    'REM {PURPOSE OF PROCEDURE}
    'REM $ Useful For Updating Records
    'REM $ Do Not Ever Use On Add New Record Or Will Not Store Blank
    'REM
    'REM Return A Formated String That Can Be Used For Insert String
    'REM the value can be any of the supported data types of Visual Basic
    'REM  see VB help system for format information and help
    'REM
    'REM NAMED ARGUMENTS, {ARGUMENT NAME, ARGUMENT TYPE, ARGUMENT USE}
    'REM $ szField As String $ Field Name
    'REM $ Value   As Variant  $ Value To Insert Into Field
    'REM $ sqlSet ByRef As String  $ Return SQL String Value
    'REM
    'REM HISTORY
    'REM change      date     book
    'REM 1st version 8/26/91  mailer.bas v1
    'REM Jun 18 2004 Adding Logic for Blank Strings compatible with MS SQL Server   
    Public Sub mdDBInstStringDoNull(ByRef sqlField As String, ByRef sqlValue As String, ByVal szField As String, ByVal Value As Object, Optional ByRef sqlSet As String = "|")
        Dim bTSQLKey As Boolean = False

        If VarType(Value) = VariantType.String Then
            If Value = "null" Then
                bTSQLKey = True
            End If
        End If

        mdDBInstString(sqlField, sqlValue, szField, Value, sqlSet, bTSQLKey)
    End Sub
    '
    REM {PURPOSE OF PROCEDURE}
    'REM $ Useful For Updating Records
    'REM $ Do Not Ever Use On Add New Record Or Will Not Store Blank
    'REM
    'REM Return A Formated String That Can Be Used For Insert String
    'REM the value can be any of the supported data types of Visual Basic
    'REM  see VB help system for format information and help
    'REM
    'REM NAMED ARGUMENTS, {ARGUMENT NAME, ARGUMENT TYPE, ARGUMENT USE}
    'REM $ szField As String $ Field Name
    'REM $ Value   As Variant  $ Value To Insert Into Field
    'REM $ sqlSet ByRef As String  $ Return SQL String Value
    'REM
    'REM HISTORY
    'REM change      date     book
    'REM 1st version 8/26/91  mailer.bas v1
    'REM Jun 18 2004 Adding Logic for Blank Strings compatible with MS SQL Server   
    Public Sub mdDBInstString(ByRef sqlField As String, ByRef sqlValue As String, ByVal szField As String, ByVal Value As Object, Optional ByRef sqlSet As String = "|", Optional ByVal bTSqlKey As Boolean = False)  'order of these parameters matter as u can't specify value for 3rd and not first two.
        If sqlValue <> "" Then
            sqlValue = sqlValue & ","
        End If

        If sqlField <> "" Then
            sqlField = sqlField & ","
        End If

        If sqlSet <> "|" And sqlSet <> "" Then
            sqlSet = sqlSet & ","
        End If


        Select Case VarType(Value)
            Case VariantType.Object
                sqlValue = sqlValue & "null"
                If sqlSet <> "|" Then
                    sqlSet = sqlSet & "" & szField & "=null"
                End If

            Case VariantType.String
                If bTSqlKey = True Then
                    sqlValue = sqlValue & Value
                    If sqlSet <> "|" Then
                        sqlSet = sqlSet & "" & "" & szField & "" & "=" & Value
                    End If
                Else
                    If Value.Length > 0 Then
                        Value = mdSQLMkStr(Value)

                        sqlValue = sqlValue & "N'" & Value & "'"
                        If sqlSet <> "|" Then
                            sqlSet = sqlSet & "" & szField & "" & "=" & "N'" & Value & "'"
                        End If
                    Else
                        sqlValue = sqlValue & "'" & Value & "'"
                        If sqlSet <> "|" Then
                            sqlSet = sqlSet & "" & szField & "" & "=" & "'" & Value & "'"
                        End If
                    End If
                End If


            Case VariantType.Integer, VariantType.Short, VariantType.Single, VariantType.Long, VariantType.Double, VariantType.Decimal, VariantType.Byte
                Value = Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
                sqlValue = sqlValue & Value
                If sqlSet <> "|" Then
                    sqlSet = sqlSet & "" & szField & "=" & Value
                End If

            Case VariantType.Date
                sqlValue = sqlValue & mdSQLDateTime(Value)
                If sqlSet <> "|" Then
                    sqlSet = sqlSet & "" & szField & "=" & mdSQLDateTime(Value)
                End If

            Case VariantType.Boolean
                If Value = True Then
                    sqlValue = sqlValue & "1"
                    If sqlSet <> "|" Then
                        sqlSet = sqlSet & "" & szField & "=1"
                    End If
                Else
                    sqlValue = sqlValue & "0"
                    If sqlSet <> "|" Then
                        sqlSet = sqlSet & "" & szField & "=0"
                    End If
                End If

            Case VariantType.Null
                sqlValue = sqlValue & "''"
                If sqlSet <> "|" Then
                    sqlSet = sqlSet & "" & szField & "=''"
                End If
        End Select

        sqlField = sqlField & "" & szField & ""
    End Sub

    Public Sub mdDBInstString(ByRef sqlField As StringBuilder, ByRef sqlValue As StringBuilder, ByVal szField As String, ByVal Value As Object, Optional ByRef sqlSet As StringBuilder = Nothing, Optional ByVal bTSqlKey As Boolean = False)  'order of these parameters matter as u can't specify value for 3rd and not first two.
        'Used heavily during large merges, string concats were chewing up resources, so moved to string builders

        If sqlValue.ToString() <> "" Then
            sqlValue.Append(",")
        End If

        If sqlField.ToString() <> "" Then
            sqlField.Append(",")
        End If

        If sqlSet IsNot Nothing AndAlso sqlSet.ToString() <> "" Then
            sqlSet = sqlSet.Append(",")
        End If


        Select Case VarType(Value)
            Case VariantType.Object
                sqlValue = sqlValue.Append("null")
                If sqlSet IsNot Nothing Then
                    sqlSet.Append(szField + "=null")
                End If

            Case VariantType.String
                If bTSqlKey = True Then
                    sqlValue = sqlValue.Append(Value)
                    If sqlSet IsNot Nothing Then
                        sqlSet.Append(szField + "=" & Value)
                    End If
                Else
                    If Value.Length > 0 Then
                        Value = mdSQLMkStr(Value)

                        sqlValue = sqlValue.Append("N'" & Value & "'")
                        If sqlSet IsNot Nothing Then
                            sqlSet.Append(szField + "=" + "N'" & Value & "'")
                        End If
                    Else
                        sqlValue = sqlValue.Append("'" & Value & "'")
                        If sqlSet IsNot Nothing Then
                            sqlSet.Append(szField + "=" + "'" & Value & "'")
                        End If
                    End If
                End If


            Case VariantType.Integer, VariantType.Short, VariantType.Decimal, VariantType.Single, VariantType.Double, VariantType.Byte, VariantType.Long
                Value = Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
                sqlValue = sqlValue.Append(Value)
                If sqlSet IsNot Nothing Then
                    sqlSet.Append(szField + "=" & Value)
                End If

            Case VariantType.Date
                sqlValue = sqlValue.Append(mdSQLDateTime(Value))
                If sqlSet IsNot Nothing Then
                    sqlSet.Append(szField + "=" + mdSQLDateTime(Value))
                End If

            Case VariantType.Boolean
                If Value = True Then
                    sqlValue = sqlValue.Append("1")
                    If sqlSet IsNot Nothing Then
                        sqlSet.Append(szField + "=1")
                    End If
                Else
                    sqlValue = sqlValue.Append("0")
                    If sqlSet IsNot Nothing Then
                        sqlSet.Append(szField + "=0")
                    End If
                End If

            Case VariantType.Null
                sqlValue = sqlValue.Append("''")
                If sqlSet IsNot Nothing Then
                    sqlSet.Append(szField + "=''")
                End If
        End Select

        sqlField.Append(szField)
    End Sub



    Public Sub mdDBInstBinary(ByRef sqlField As String, ByRef sqlValue As String, ByRef sqlDeclare As String, ByVal szDeclareVar As String, ByVal szField As String, ByVal Value As Object, Optional ByRef sqlSet As String = "|")  'order of these parameters matter as u can't specify value for 3rd and not first two.


        If sqlValue <> "" Then
            sqlValue = sqlValue + ","
        End If

        If sqlField <> "" Then
            sqlField = sqlField + ","
        End If

        If Not sqlSet = "|" And Not sqlSet = "" Then
            sqlSet = sqlSet + ","
        End If

        If Value.Length > 0 Then
            sqlDeclare = sqlDeclare & " SET " & szDeclareVar & "='" & mdSQLMkStr(Value) & "'; " & vbCrLf
            sqlValue = sqlValue & "cast('' as xml).value('xs:hexBinary(sql:variable(""" & szDeclareVar & """))', 'varbinary(max)')"
            If sqlSet <> "|" Then
                sqlSet = sqlSet & "" & szField & "" & "=" & "cast('' as xml).value('xs:hexBinary(sql:variable(""" & szDeclareVar & """))', 'varbinary(max)')"
            End If
        Else
            sqlValue = sqlValue & "null"
            If sqlSet <> "|" Then
                sqlSet = sqlSet & "" & szField & "=" & "null"
            End If
        End If

        sqlField = sqlField & "" & szField & ""

    End Sub

#Region " Use for change notification "
    Public Sub mdDBUpdateChangeTable(ByRef SQL As String, ByRef szTable As String, ByRef nBchid As String)
        Exit Sub
    End Sub
    Public Function mdConvertDateToLong(ByVal convertdate As Object) As Long
        If Not TypeOf convertdate Is DateTime Then
            Return 0
        End If

        If convertdate Is System.DBNull.Value Then
            Return 0
        End If

        If convertdate = Nothing Then
            Return 0
        End If
        Return (CType(convertdate, DateTime) - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds
    End Function

    Public Function mdConvertLongToDate(ByVal timestamp As Long, Optional ByVal bToLocalTime As Boolean = False) As Object
        If timestamp = 0 Then
            Return System.DBNull.Value
        End If
        If bToLocalTime Then
            Return New DateTime(1970, 1, 1, 0, 0, 0, 0).AddMilliseconds(timestamp).ToLocalTime
        End If
        Return New DateTime(1970, 1, 1, 0, 0, 0, 0).AddMilliseconds(timestamp)
    End Function
#End Region

End Module
