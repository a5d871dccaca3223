' Reads and writes named settings under a product registry key whose path comes from mdRegGetPath,
' which looks in HKEY_LOCAL_MACHINE for REG_PATH_2 and then REG_PATH_1. The per-user getters and
' setters work in HKEY_CURRENT_USER under that path or under a path the caller passes in. The
' LocalMachine getters try the per-user value first and read the machine hive only when that
' result equals the default. Each call opens and closes its own key, so no state is kept between
' calls. The date helpers store dates as formatted strings through mdRegSetString and parse them
' back.
Option Explicit On
Option Strict On
Imports System
Imports Microsoft.Win32
Module mdRegistry

    Public Const REG_PATH_1 As String = "Software\\Fenleria\\Restant\\1.0"
    Public Const REG_PATH_2 As String = "Software\\Fenleria\\mPos\\1.0"

    ''' <summary>
    ''' Whether the key exists in LocalMachine decides the path, even for callers that then use
    ''' CurrentUser. REG_PATH_2 wins when both keys exist, and it is also returned when neither
    ''' exists, so the setters create it.
    ''' </summary>
    Public Function mdRegGetPath() As String
        Dim KEY As RegistryKey
        KEY = Registry.LocalMachine.OpenSubKey(REG_PATH_2, False)
        If Not KEY Is Nothing Then
            KEY.Close()
            Return (REG_PATH_2)
        End If
        KEY = Registry.LocalMachine.OpenSubKey(REG_PATH_1, False)
        If Not KEY Is Nothing Then
            KEY.Close()
            Return (REG_PATH_1)
        End If
        Return (REG_PATH_2)
    End Function

    Public Function mdRegGetValue(ByVal szName As String, ByVal lDefault As Long) As Long
        Dim KEY As RegistryKey
        KEY = Registry.CurrentUser.OpenSubKey(mdRegGetPath, False)
        If Not KEY Is Nothing Then
            Dim lCurr As Long
            ' GetValue returns lDefault when the value is absent. CLng throws if the stored data
            ' cannot convert to Long, for example a non-numeric string.
            lCurr = CLng(KEY.GetValue(szName, lDefault))
            KEY.Close()
            Return (lCurr)
        End If
        Return (lDefault)
    End Function

    Public Function mdRegSetValue(ByVal szName As String, ByVal lVal As Long) As Boolean

        Dim KEY As RegistryKey
        KEY = Registry.CurrentUser.OpenSubKey(mdRegGetPath, True)
        If KEY Is Nothing Then
            ' CreateSubKey opens or creates the key as writable, so the first write for a user who
            ' has no key yet still succeeds.
            KEY = Registry.CurrentUser.CreateSubKey(mdRegGetPath)
        End If
        If Not KEY Is Nothing Then
            ' SetValue stores a non-Int32 value such as this Long as its string form, which CLng
            ' in mdRegGetValue converts back.
            KEY.SetValue(szName, lVal)
            KEY.Close()
            Return (True)
        End If
        Return (False)

    End Function

    Public Function mdRegGetString(ByVal szName As String, ByVal szDefault As String) As String

        Dim KEY As RegistryKey
        KEY = Registry.CurrentUser.OpenSubKey(mdRegGetPath, False)
        If Not KEY Is Nothing Then
            Dim sz As String
            sz = CStr(KEY.GetValue(szName, szDefault))
            KEY.Close()
            Return (sz)
        End If
        Return (szDefault)

    End Function

    Public Function mdRegSetString(ByVal szName As String, ByVal szData As String) As Boolean

        Dim KEY As RegistryKey
        KEY = Registry.CurrentUser.OpenSubKey(mdRegGetPath, True)
        If KEY Is Nothing Then
            KEY = Registry.CurrentUser.CreateSubKey(mdRegGetPath)
        End If
        If Not KEY Is Nothing Then
            KEY.SetValue(szName, szData)
            KEY.Close()
            Return (True)
        End If
        Return (False)

    End Function

    ''' <summary>
    ''' The fallback depends on equality with the default. A per-user value that matches szDefault
    ''' counts as missing, so the LocalMachine value is returned instead. For example, with default
    ''' "" and an empty per-user value, the machine hive is consulted.
    ''' </summary>
    Public Function mdRegGetLocalMachineString(ByVal szName As String, ByVal szDefault As String) As String
        Dim KEY As RegistryKey
        Dim szAns As String
        szAns = mdRegGetString(szName, szDefault)
        If szAns <> szDefault Then
            Return (szAns)
        End If
        KEY = Registry.LocalMachine.OpenSubKey(mdRegGetPath, False)
        If Not KEY Is Nothing Then
            Dim sz As String
            sz = CStr(KEY.GetValue(szName, szDefault))
            KEY.Close()
            Return (sz)
        End If
        Return (szDefault)

    End Function

    ''' <summary>
    ''' nDefault is a string that CInt converts. When the subkey or value is missing, a non-numeric
    ''' default throws instead of returning.
    ''' </summary>
    Public Function mdRegGetLocalMachineSubKeyInt(ByVal szSubkey As String, ByVal szName As String, ByVal nDefault As String) As Integer
        Dim KEY As RegistryKey
        KEY = Registry.LocalMachine.OpenSubKey(mdRegGetPath & "\\" & szSubkey, False)
        If Not KEY Is Nothing Then
            Dim n As Integer
            n = CInt(KEY.GetValue(szName, nDefault))
            KEY.Close()
            Return (n)
        End If
        Return (CInt(nDefault))

    End Function

    ''' <summary>
    ''' This overload takes a full key path in place of mdRegGetPath.
    ''' </summary>
    Public Function mdRegGetString(ByVal szKeyPath As String, ByVal szName As String, ByVal szDefault As String) As String
        Dim KEY As RegistryKey
        KEY = Registry.CurrentUser.OpenSubKey(szKeyPath, False)
        If Not KEY Is Nothing Then
            Dim sz As String
            sz = CStr(KEY.GetValue(szName, szDefault))
            KEY.Close()
            Return (sz)
        End If
        Return (szDefault)
    End Function

    ''' <summary>
    ''' The fallback rule is the same as in the single-path overload, but the caller supplies the
    ''' key path for both hives.
    ''' </summary>
    Public Function mdRegGetLocalMachineString(ByVal szKeyPath As String, ByVal szName As String, ByVal szDefault As String) As String
        Dim KEY As RegistryKey
        Dim szAns As String
        szAns = mdRegGetString(szKeyPath, szName, szDefault)
        If szAns <> szDefault Then
            Return (szAns)
        End If
        KEY = Registry.LocalMachine.OpenSubKey(szKeyPath, False)
        If Not KEY Is Nothing Then
            Dim sz As String
            sz = CStr(KEY.GetValue(szName, szDefault))
            KEY.Close()
            Return (sz)
        End If
        Return (szDefault)
    End Function

    ''' <summary>
    ''' Writing HKEY_LOCAL_MACHINE usually needs elevated rights. Without them, the open or create
    ''' call typically raises an exception instead of returning False.
    ''' </summary>
    Public Function mdRegSetLocalMachineString(ByVal szKeyPath As String, ByVal szName As String, ByVal szData As String) As Boolean
        Dim KEY As RegistryKey
        KEY = Registry.LocalMachine.OpenSubKey(szKeyPath, True)
        If KEY Is Nothing Then
            KEY = Registry.LocalMachine.CreateSubKey(szKeyPath)
        End If
        If Not KEY Is Nothing Then
            KEY.SetValue(szName, szData)
            KEY.Close()
            Return (True)
        End If
        Return (False)
    End Function

    Public Function mdRegSetLocalMachineString(ByVal szName As String, ByVal szData As String) As Boolean
        Dim KEY As RegistryKey
        KEY = Registry.LocalMachine.OpenSubKey(mdRegGetPath(), True)
        If KEY Is Nothing Then
            KEY = Registry.LocalMachine.CreateSubKey(mdRegGetPath)
        End If
        If Not KEY Is Nothing Then
            KEY.SetValue(szName, szData)
            KEY.Close()
            Return (True)
        End If
        Return (False)
    End Function

    Public Function mdRegSetString(ByVal szKeyPath As String, ByVal szName As String, ByVal szData As String) As Boolean
        Dim KEY As RegistryKey
        KEY = Registry.CurrentUser.OpenSubKey(szKeyPath, True)
        If KEY Is Nothing Then
            KEY = Registry.CurrentUser.CreateSubKey(szKeyPath)
        End If
        If Not KEY Is Nothing Then
            KEY.SetValue(szName, szData)
            KEY.Close()
            Return (True)
        End If
        Return (False)
    End Function

    Public Function mdRegSetLastDate(ByVal szName As String, ByVal dtDate As Date) As Boolean
        ' Dates are written with a 12-hour clock, so hour 14 becomes "02" with the PM designator.
        ' The month abbreviation and the designator come from the current culture.
        Return (mdRegSetString(szName, dtDate.ToString("dd-MMM-yyyy hh:mm:ss tt")))
    End Function

    Public Function mdRegGetLastDate(ByVal szName As String) As Date
        Dim dt As String
        dt = mdRegGetString(szName, "")
        ' A missing value reads back as "", and this maps to Date.MinValue as the "no date stored"
        ' result.
        If dt = "" Then
            Return (Date.MinValue)
        Else
            ' Date.Parse uses the current culture to read the string that mdRegSetLastDate wrote.
            Return (Date.Parse(dt))
        End If
    End Function
End Module
