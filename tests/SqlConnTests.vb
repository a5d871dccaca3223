''' <summary>
''' Exercises clsSQLConn and the mdSQL/mdDB module helpers against the TPntInfo table and against a
''' local port where nothing listens. Tests that insert rows delete them in Finally, and the counts
''' they assert assume TPntInfo starts empty. Failures are checked by exception message, which names
''' the failing method, and connection failures by the inner exception.
''' </summary>
Public Class SqlConnTests

    ' clsSQLConn runs statements, fills tables and reads values against the database.
    <Fact>
    Public Sub RunsStatementsAgainstTheDatabase()
        Using conn As New clsSQLConn(ConnString())
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO TPntInfo (piid, piType) VALUES (@id, @type)")
            cmd.Parameters.AddWithValue("@id", 7)
            cmd.Parameters.AddWithValue("@type", CInt(EnumPntType.POS_Terminal))
            Assert.True(conn.ExecuteCommand(cmd))
            Try
                Dim dt As New DataTable
                Assert.True(conn.FillData("SELECT piid, piType FROM TPntInfo", dt))
                ' The row reads back as {7, 0}, so EnumPntType.POS_Terminal converts to 0; each
                ' column is cast to Integer for the comparison.
                Assert.Equal({7, 0}, dt.Rows.Cast(Of DataRow).Single.ItemArray.Cast(Of Integer))
                Assert.Equal(1, conn.ExecuteScalar("SELECT count(*) FROM TPntInfo"))
            Finally
                ' Runs even when an assertion above fails, so later tests find TPntInfo empty.
                Assert.True(conn.ExecString("DELETE FROM TPntInfo"))
            End Try
            Assert.Equal(0, conn.ExecuteScalar("SELECT count(*) FROM TPntInfo"))
        End Using
    End Sub

    ' A bad statement raises from each call.
    <Fact>
    Public Sub BadStatementRaises()
        Using conn As New clsSQLConn(ConnString())
            ' Each call raises an Exception whose Message is the failing method's name rather than
            ' the server's error text.
            Assert.Equal("ExecString", Assert.Throws(Of Exception)(Sub() conn.ExecString("DELETE FROM NoSuchTable")).Message)
            Assert.Equal("FillData", Assert.Throws(Of Exception)(Sub() conn.FillData("SELECT * FROM NoSuchTable", New DataTable)).Message)
            Assert.Equal("ExecuteScalar", Assert.Throws(Of Exception)(Sub() conn.ExecuteScalar("SELECT * FROM NoSuchTable")).Message)
            Assert.Equal("ExecuteCommand", Assert.Throws(Of Exception)(Sub() conn.ExecuteCommand(New SqlClient.SqlCommand("DELETE FROM NoSuchTable"))).Message)
        End Using
    End Sub

    ' A server that does not answer is reported as the failure to connect.
    <Fact>
    Public Sub FailedConnectionIsReported()
        ' Setting _nConnTimeOut to 1 keeps the failed connect attempt short.
        Using conn As New clsSQLConn("Data Source=127.0.0.1," & FreePort() & ";User ID=sa;Password=") With {._nConnTimeOut = 1}
            ' The outer exception comes from the called method, while its InnerException names the
            ' open step, SQLOpenConnection.
            Assert.Equal("SQLOpenConnection", Assert.Throws(Of Exception)(Sub() conn.FillData("SELECT 1", New DataTable)).InnerException.Message)
            Assert.Equal("SQLOpenConnection", Assert.Throws(Of Exception)(Sub() conn.ExecuteScalar("SELECT 1")).InnerException.Message)
        End Using
    End Sub

    ' mdSqlComm's commands run one after another, and a failed statement gives False.
    <Fact>
    Public Sub ModuleCommandsRunInTurn()
        Try
            For Each nId As Integer In {7, 8}
                Dim cmd As SqlClient.SqlCommand = mdSQLGetSQLCmd("INSERT INTO TPntInfo (piid, piType) VALUES (@id, 0)")
                cmd.Parameters.AddWithValue("@id", nId)
                mdSQLExecSQLCmd(cmd)
            Next
            ' A count of 2 shows both ids, 7 then 8, were inserted before mdSQLTransEndRet read
            ' the count.
            Assert.Equal(2, mdSQLTransEndRet("SELECT count(*) FROM TPntInfo"))
            Dim bRet As Boolean = True
            ' RunModal's result must be empty: the failure is reported only through the False
            ' return.
            Assert.Empty(RunModal(Sub() bRet = mdDBExecString("DELETE FROM NoSuchTable")))
            Assert.False(bRet)
        Finally
            ' Removes both rows whatever failed above.
            Exec("DELETE FROM TPntInfo")
        End Try
    End Sub

    ' Numbers go into SQL with a decimal point whatever the culture.
    <Fact>
    Public Sub NumbersGoIntoSqlWithADecimalPoint()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 1.5 as "1,5", so the expected "1.5" shows mdDBInstString formats numbers
        ' independently of the culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim szField As String = "", szValue As String = "", szSet As String = ""
            mdDBInstString(szField, szValue, "Price", 1.5, szSet)
            Assert.Equal("1.5 Price=1.5", szValue & " " & szSet)
            Dim sbField As New Text.StringBuilder, sbValue As New Text.StringBuilder, sbSet As New Text.StringBuilder
            ' The StringBuilder overload with a Decimal must give the same text as the String
            ' overload with a Double.
            mdDBInstString(sbField, sbValue, "Price", 2.5D, sbSet)
            Assert.Equal("2.5 Price=2.5", sbValue.ToString & " " & sbSet.ToString)
        Finally
            ' Restores the thread culture so later tests on this thread do not run under de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ' IsConnOK is True where the server answers and False where nothing listens.
    <Fact>
    Public Sub IsConnOKTellsWhetherTheServerAnswers()
        Using conn As New clsSQLConn(ConnString())
            Assert.True(conn.IsConnOK())
        End Using
        Using conn As New clsSQLConn("Data Source=127.0.0.1," & FreePort() & ";User ID=sa;Password=")
            Assert.False(conn.IsConnOK())
        End Using
    End Sub

End Class
