''' <summary>
''' Runs SQL Server work through one shared connection, command and adapter held in module fields.
''' Each public operation opens or creates the connection, points the shared command at the given
''' SQL with a timeout from the SQLExecTimeout setting, runs it, and then mdSQLCloseConnection
''' disposes all three and clears the fields, so the next call builds fresh objects. Statement
''' failures are logged and come back as False or Nothing, while connection failures are wrapped and
''' rethrown. mdSQLGetSQLCmd and mdSQLExecSQLCmd are meant to be called in that order, and
''' mdSQLTestConn uses a separate connection of its own.
''' </summary>
Module mdSqlComm

    ''' <summary>
    ''' The SQL Server connection string, from the SQLConnectString setting. Unset, it points at
    ''' this machine's server on port 1433.
    ''' </summary>
    Public Function mdGetSQLConnectString() As String
        Return mdRegGetLocalMachineString("SQLConnectString", "Data Source=127.0.0.1,1433;Initial Catalog=RegisterKey;User ID=sa;Password=")
    End Function

    ''' <summary>
    ''' Returns the shared field as it stands, which is Nothing before the first open and after any
    ''' operation has closed it.
    ''' </summary>
    Public Function mdGetSQLConn() As SqlClient.SqlConnection

        Return Conn
    End Function


    ''' <summary>
    ''' Shared by every routine here and cleared after each operation, so none of these objects
    ''' outlives a single call.
    ''' </summary>
    Private Conn As SqlClient.SqlConnection
    Private Cmd As SqlClient.SqlCommand
    Private Adapter As SqlClient.SqlDataAdapter


    ''' <summary>
    ''' Reuses the connection if it is already open, and otherwise creates it if needed and opens
    ''' it. It returns only True; on failure it logs the current command text, if any, and throws an
    ''' exception named after this function.
    ''' </summary>
    Private Function mdSQLOpenConnection() As Boolean


        Try


            If Conn Is Nothing Then
                Conn = New SqlClient.SqlConnection(mdGetSQLConnectString())
            End If


            If Conn.State = ConnectionState.Open Then
                Return True
            End If

            Conn.Open()

            Return True


        Catch ex As Exception
            mdLogException(ex, False, False, "SQL: " & If(Cmd Is Nothing, "", Cmd.CommandText))
            Throw New Exception("mdSQLOpenConnection", ex)
        End Try

    End Function


    ''' <summary>
    ''' Each field is checked before use, so calling this with nothing open does nothing; the order
    ''' is adapter, command, then connection.
    ''' </summary>
    Private Sub mdSQLCloseConnection()

        If Not (Adapter Is Nothing) Then
            Adapter.Dispose()
            Adapter = Nothing
        End If

        If Not (Cmd Is Nothing) Then
            Cmd.Dispose()
            Cmd = Nothing
        End If

        If Not (Conn Is Nothing) Then
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Runs a statement that returns no rows. A statement that fails gives False and is logged in
    ''' subDBExecString, while a connection failure is rethrown wrapped as "mdDBExecString".
    ''' </summary>
    Public Function mdDBExecString(ByVal SQL As String) As Boolean
        Try
            If Not mdSQLOpenConnection() Then Return False

            If Cmd Is Nothing Then
                Cmd = New System.Data.SqlClient.SqlCommand(SQL, Conn)
            Else
                Cmd.CommandText = SQL
            End If


            ' The setting is read on every call; with the default "210" the timeout is 210
            ' seconds.
            Cmd.CommandTimeout = CInt(mdVal(mdRegGetLocalMachineString("SQLExecTimeout", "210")))

            Dim Ret As Boolean = subDBExecString()

            mdSQLCloseConnection()

            Return Ret


        Catch ex As Exception
            mdLogException(ex, False, False, "SQL: " & If(Cmd Is Nothing, "", Cmd.CommandText))
            Throw New Exception("mdDBExecString", ex)
        End Try
    End Function

    ''' <summary>
    ''' Relies on Cmd having been set up by the caller, and turns any execution error into a logged
    ''' False.
    ''' </summary>
    Private Function subDBExecString() As Boolean

        Try
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            mdLogException(ex, False, False, "SQL: " & Cmd.CommandText)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Loads query results into DataFill through the adapter's Fill, with srcTableName as the
    ''' optional target table name. Any exception is logged, shown in a message box and returned as
    ''' False instead of being rethrown.
    ''' </summary>
    Public Function mdSQLFillData(ByVal SQL As String, ByVal DataFill As Object, Optional ByVal srcTableName As String = Nothing) As Boolean
        Try

            If Not mdSQLOpenConnection() Then Return False

            If Adapter Is Nothing Then Adapter = New SqlClient.SqlDataAdapter()

            If Cmd Is Nothing Then
                Cmd = New System.Data.SqlClient.SqlCommand(SQL, Conn)
            Else
                Cmd.CommandText = SQL
            End If


            Cmd.CommandTimeout = CInt(mdVal(mdRegGetLocalMachineString("SQLExecTimeout", "210")))

            Adapter.SelectCommand = Cmd

            Dim Ret As Boolean = subSQLFillData(DataFill, srcTableName)
            ' subSQLFillData catches its own errors, so this close is reached after a failed fill
            ' as well.
            mdSQLCloseConnection()

            Return Ret

        Catch ex As Exception
            mdLogException(ex, False, False, "SQL: " & If(Cmd Is Nothing, "", Cmd.CommandText))
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try

    End Function


    Private Function subSQLFillData(ByRef DataFill As Object, Optional ByVal srcTableName As String = Nothing) As Boolean

        Try
            If srcTableName Is Nothing Then
                Adapter.Fill(DataFill)
            Else
                Adapter.Fill(DataFill, srcTableName)
            End If
        Catch ex As Exception
            mdLogException(ex, False, False, "SQL: " & Cmd.CommandText)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns column 0 of the last row read, or Nothing when there are no rows, the value is NULL
    ''' or the query fails. A failure to open the connection throws, because it happens outside the
    ''' Try.
    ''' </summary>
    Public Function mdSQLTransEndRet(ByRef SQL As String) As Object
        Dim B As Boolean
        Dim RetVal As Object = Nothing
        Dim Reader As SqlClient.SqlDataReader = Nothing
        If Not mdSQLOpenConnection() Then Return Nothing

        If Cmd Is Nothing Then
            Cmd = New System.Data.SqlClient.SqlCommand(SQL, Conn)
        Else
            Cmd.CommandText = SQL
        End If

        Cmd.CommandTimeout = CInt(mdVal(mdRegGetLocalMachineString("SQLExecTimeout", "210")))
        B = subSQLReader(Reader)
        Try
            If B Then
                ' Each row overwrites RetVal, so rows holding 5 and then 7 return 7.
                Do While Reader.Read()
                    If Reader.IsDBNull(0) Then
                        RetVal = Nothing
                    Else
                        RetVal = Reader.GetValue(0)
                    End If
                Loop
                Reader.Close()

            End If
        Finally
            ' Runs even if Read throws, so the shared objects are always released.
            mdSQLCloseConnection()
        End Try
        Return RetVal

    End Function

    ''' <summary>
    ''' On failure Reader stays Nothing and False tells the caller to skip reading.
    ''' </summary>
    Private Function subSQLReader(ByRef Reader As SqlClient.SqlDataReader) As Boolean

        Try
            Reader = Cmd.ExecuteReader(CommandBehavior.SequentialAccess)
        Catch ex As Exception
            mdLogException(ex, False, False, "SQL: " & Cmd.CommandText)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Prepares the shared command without opening the connection, so the caller can adjust it
    ''' before passing it to mdSQLExecSQLCmd.
    ''' </summary>
    Public Function mdSQLGetSQLCmd(ByRef SQL As String) As System.Data.SqlClient.SqlCommand
        If Conn Is Nothing Then
            Try
                Conn = New SqlClient.SqlConnection(mdGetSQLConnectString)
            Catch ex As Exception
                Throw New Exception("mdSQLGetSQLCmd", ex)
            End Try
        End If

        If Cmd Is Nothing Then
            Cmd = New System.Data.SqlClient.SqlCommand(SQL, Conn)
        Else
            Cmd.CommandText = SQL
        End If
        Return Cmd
    End Function

    ''' <summary>
    ''' Opens the shared Conn, not the argument's own connection, so the two match only when SQLCmd
    ''' came from mdSQLGetSQLCmd. Afterwards both fields are cleared so the next call builds new
    ''' objects.
    ''' </summary>
    Public Sub mdSQLExecSQLCmd(ByRef SQLCmd As System.Data.SqlClient.SqlCommand)
        Conn.Open()
        SQLCmd.ExecuteNonQuery()
        Conn.Close()
        Conn = Nothing
        Cmd = Nothing
    End Sub
    ''' <summary>
    ''' nWaitSecond is a budget in seconds: each failed open sleeps 5 seconds and subtracts 5. The
    ''' default 1 allows one attempt (1-5=-4), 12 allows three attempts (12, 7, 2), and 0 or less
    ''' makes none and returns False.
    ''' </summary>
    Public Function mdSQLTestConn(Optional ByVal nWaitSecond As Integer = 1) As Boolean
        Dim mConnected As Boolean = False
        Dim comm As SqlClient.SqlCommand
        Dim connex As New SqlClient.SqlConnection(mdGetSQLConnectString & "; Connection Timeout=100;")
        Dim Ret As Integer
        While nWaitSecond > 0
            Dim exMsg As String = ""
            Try
                connex.Open()
            Catch ex As Exception
                exMsg = ex.Message
            End Try
            If exMsg = "" Then
                mConnected = True
                Exit While
            End If


            Threading.Thread.Sleep(5 * 1000)
            nWaitSecond -= 5
        End While

        If Not mConnected Then
            Return False
        End If

        ' A successful open is not enough: the result is True only if "Select 1" actually returns
        ' 1.
        comm = New SqlClient.SqlCommand("Select 1", connex)
        Try
            Ret = CInt(comm.ExecuteScalar)
        Catch ex As Exception
            connex.Close()
            Return False
        End Try
        comm.Dispose()
        connex.Close()
        connex.Dispose()

        If Ret = 1 Then
            Return True
        End If

        Return False
    End Function
End Module
