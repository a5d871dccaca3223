Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>
''' Runs the program's own application object, so the startup form and the handling of unhandled UI
''' exceptions are the ones the program uses.
''' </summary>
Public Class AppTests

    ' My.Application opens frmMain, and an exception that a UI event leaves unhandled is
    ' logged in WorkFolder and shown.
    <Fact>
    Public Sub StartOpensMainWindowAndHandlesUiExceptions()
        Dim szDir As String = NewWorkFolder()
        ' Activator with nonPublic set to True reaches the MyApplication type through the
        ' program's assembly, so Run starts the program as its own entry point would.
        Dim app = CType(Activator.CreateInstance(GetType(frmMain).Assembly.GetType("RegisterKey.My.MyApplication"), True), WindowsFormsApplicationBase)
        Dim bThrown As Boolean = False
        Dim shown As New List(Of String)
        ' The timer ticks on the UI thread inside the loop that app.Run starts. On its first sight
        ' of frmMain it arms a failing Paint handler, records and closes each message box, and
        ' then closes frmMain once a message was seen and frmMain is the only form left, which
        ' ends Run.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' The list is a snapshot, because closing forms changes OpenForms while it is
                ' being walked.
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                    If TypeOf f Is frmMain AndAlso shown.Count > 0 AndAlso Application.OpenForms.Count = 1 Then
                        f.Close()
                    ElseIf TypeOf f Is frmMain AndAlso Not bThrown Then
                        bThrown = True
                        Dim onPaint As PaintEventHandler = Nothing
                        onPaint = Sub()
                                      ' The handler removes itself before throwing, so the repaint
                                      ' after the message box closes does not raise a second
                                      ' fault.
                                      RemoveHandler f.Paint, onPaint
                                      Throw New InvalidOperationException("UI fault " & szDir)
                                  End Sub
                        AddHandler f.Paint, onPaint
                        f.Invalidate()
                    ElseIf Not TypeOf f Is frmMain Then
                        ' The message box text sits in the private field msgbox_text, and ?. gives
                        ' Nothing when a form has no such field.
                        shown.Add(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)))
                        f.Close()
                    End If
                Next
            End Sub
        timer.Start()
        app.Run(New String() {})
        timer.Dispose()

        Assert.True(bThrown, "frmMain was not opened")
        ' Single fails unless exactly one message box was shown.
        Assert.StartsWith("UI fault " & szDir, shown.Single)
        Assert.Contains("UI fault " & szDir, IO.File.ReadAllText(IO.Path.Combine(szDir, "LogmPos.txt")))
    End Sub

End Class
