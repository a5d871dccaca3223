Option Explicit On
Imports System
Imports System.Windows.Forms
Imports System.Diagnostics

Module mdExceptionHandler

    ''' <summary>
    ''' The text is logged with no exception object, and a message box is added only when
    ''' mdConst.gbDebug is set.
    ''' </summary>
    Public Sub mdLogMsg(ByVal szLogMsg As String)
        clsCommon.LogException(szLogMsg, Nothing)
        If mdConst.gbDebug = True Then
            MsgBox("Debug break." & vbCrLf & vbCrLf & szLogMsg)
        End If
    End Sub

    ''' <summary>
    ''' The logged and displayed text is ex.Message, ", " and szLogMsg. Application.Exit runs only
    ''' after logging and any message box.
    ''' </summary>
    Public Sub mdLogException(ByVal ex As Exception, Optional ByVal bMsgBox As Boolean = False, Optional ByVal bExit As Boolean = False, Optional ByVal szLogMsg As String = "")
        clsCommon.LogException(ex.Message & ", " & szLogMsg, ex)
        If bMsgBox Then MsgBox(ex.Message & ", " & szLogMsg, MsgBoxStyle.Critical)
        If bExit Then Application.Exit()
    End Sub

End Module
