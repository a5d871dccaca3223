Imports System
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports System.Diagnostics

Public Class clsExceptionHandler
    ''' <summary>
    ''' The handler finds the first of up to 21 frames that has a source file name, which needs
    ''' debug symbols. It appends that file name and line to the logged message, shows a message box
    ''' and does not exit.
    ''' </summary>
    Public Sub OnThreadException(ByVal sender As Object, ByVal t As ThreadExceptionEventArgs)
        Dim trace As StackTrace = New StackTrace(t.Exception, True)
        Dim stackFrameIndex As Integer = -1
        For ndx As Integer = 0 To 20
            ' GetFrame returns Nothing past the last frame, which ends the search early.
            If trace.GetFrame(ndx) Is Nothing Then
                Exit For
            End If
            If trace.GetFrame(ndx).GetFileName() IsNot Nothing Then
                stackFrameIndex = ndx
                Exit For
            End If
        Next
        If stackFrameIndex = -1 Then
            'No file in the stack.
            'Let's just pass the entire exception
            mdExceptionHandler.mdLogException(t.Exception, True, False, "")
        Else
            'log only the relevant portions
            Dim filename As String = Path.GetFileName(trace.GetFrame(stackFrameIndex).GetFileName())
            mdExceptionHandler.mdLogException(t.Exception, True, False, ". File:" & filename & ". Line:" & trace.GetFrame(stackFrameIndex).GetFileLineNumber().ToString())
        End If
    End Sub

End Class
