Imports System.Reflection
Imports Microsoft.Win32

' The tests share the program's module state, its database connection and one Windows Forms
' thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Ui

    ' Runs act on this thread and closes each message box that it shows, keeping its text. A
    ' modal dialog that it opens is handed to onDialog once, which runs from the dialog's own loop.
    Function RunModal(ByVal act As Action, Optional ByVal onDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim seen As New List(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                    If f.GetType.Name = "MessageBoxForm" Then
                        messages.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                        f.Close()
                    ElseIf f.Modal AndAlso onDialog IsNot Nothing AndAlso Not seen.Contains(f) Then
                        seen.Add(f)
                        f.BeginInvoke(onDialog, f)
                    End If
                Next
            End Sub
        timer.Start()
        Try
            act()
        Finally
            timer.Dispose()
        End Try
        Return messages
    End Function

    Function Ctl(Of T As Control)(ByVal frm As Form, ByVal szName As String) As T
        Return CType(frm.Controls.Find(szName, True).Single, T)
    End Function

    Function Click(ByVal frm As Form, ByVal szButton As String, Optional ByVal onDialog As Action(Of Form) = Nothing) As List(Of String)
        Return RunModal(Sub() Ctl(Of Button)(frm, szButton).PerformClick(), onDialog)
    End Function

    ' frmMain, shown, after logging on with the given user; the messages that the logon showed.
    Function LogonMain(ByVal frm As Form, ByVal szUser As String, ByVal szPw As String) As List(Of String)
        If Not frm.Visible Then frm.Show()
        Ctl(Of TextBox)(frm, "txtUserName").Text = szUser
        Ctl(Of TextBox)(frm, "txtPassword").Text = szPw
        Return Click(frm, "btnLogon")
    End Function

End Module

Module Settings

    ' The program's registry key (mdRegistry.REG_PATH_2), written as that module writes it.
    Const KEY_PATH As String = "Software\\Fenleria\\mPos\\1.0"

    ' Sets a setting of the current user, or removes it when szValue is Nothing.
    Sub SetSetting(ByVal szName As String, ByVal szValue As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KEY_PATH)
            If szValue Is Nothing Then key.DeleteValue(szName, False) Else key.SetValue(szName, szValue)
        End Using
    End Sub

    ' A new, empty folder set as WorkFolder.
    Function NewWorkFolder() As String
        Dim szDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "RegisterKey.Tests." & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(szDir)
        SetSetting("WorkFolder", szDir)
        Return szDir
    End Function

End Module

Module Db

    ' A port of this machine on which nothing listens.
    Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Function ConnString() As String
        Return CStr(GetType(clsKeyCode).Assembly.GetType("RegisterKey.mdSqlComm").GetMethod("mdGetSQLConnectString").Invoke(Nothing, Nothing))
    End Function

    ' Runs SQL through clsSQLConn, the values as @p0, @p1, ...
    Sub Exec(ByVal szSQL As String, ByVal ParamArray values() As Object)
        Dim cmd As New SqlClient.SqlCommand(szSQL)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Using conn As New clsSQLConn(ConnString())
            conn.ExecuteCommand(cmd)
        End Using
    End Sub

    Public Const SHOP As String = "Kedai Maju"
    Public Const SHOP_ADDR As String = "12, Jalan Satu" & vbCrLf & "Kuala Lumpur"
    Public Const SHOP_COMPANY As String = "Maju Sdn. Bhd."

    ' Runs act with one company in TCompany, then puts TCompany and TCommon back as seeded.
    Sub WithCompany(ByVal act As Action)
        Exec("INSERT INTO TCompany (cmpName, cmpFullAddr, cmpActComName) VALUES (@p0, @p1, @p2)", SHOP, SHOP_ADDR, SHOP_COMPANY)
        Try
            act()
        Finally
            Exec("DELETE FROM TCompany")
            Exec("UPDATE TCommon SET comString = @p0, comInt32 = NULL", "")
            Exec("DELETE FROM TTrnHdr")
        End Try
    End Sub

End Module
