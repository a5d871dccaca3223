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
                Assert.Equal({7, 0}, dt.Rows.Cast(Of DataRow).Single.ItemArray.Cast(Of Integer))
                Assert.Equal(1, conn.ExecuteScalar("SELECT count(*) FROM TPntInfo"))
            Finally
                Assert.True(conn.ExecString("DELETE FROM TPntInfo"))
            End Try
            Assert.Equal(0, conn.ExecuteScalar("SELECT count(*) FROM TPntInfo"))
        End Using
    End Sub

    ' A bad statement raises from each call.
    <Fact>
    Public Sub BadStatementRaises()
        Using conn As New clsSQLConn(ConnString())
            Assert.Equal("ExecString", Assert.Throws(Of Exception)(Sub() conn.ExecString("DELETE FROM NoSuchTable")).Message)
            Assert.Equal("FillData", Assert.Throws(Of Exception)(Sub() conn.FillData("SELECT * FROM NoSuchTable", New DataTable)).Message)
            Assert.Equal("ExecuteScalar", Assert.Throws(Of Exception)(Sub() conn.ExecuteScalar("SELECT * FROM NoSuchTable")).Message)
            Assert.Equal("ExecuteCommand", Assert.Throws(Of Exception)(Sub() conn.ExecuteCommand(New SqlClient.SqlCommand("DELETE FROM NoSuchTable"))).Message)
        End Using
    End Sub

    ' IsConnOK is True where the server answers and False where nothing listens.
    <Fact>
    Public Sub IsConnOKTellsWhetherTheServerAnswers()
        Using conn As New clsSQLConn(ConnString())
            Assert.True(conn.IsConnOK())
        End Using
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim nPort As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Using conn As New clsSQLConn("Data Source=127.0.0.1," & nPort & ";User ID=sa;Password=")
            Assert.False(conn.IsConnOK())
        End Using
    End Sub

End Class
