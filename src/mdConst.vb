Public Module mdConst

    Public gbDebug As Boolean = False

    ' The logged-on user, set by mdLogon.DoLogon.
    Public glUsrid As Integer
    Public glUsrName As String = ""
    Public glUsrCom As String = ""

    ' The key code read by clsKeyCode.GetKeyCode, kept after the first read.
    Public gszKeyCode As String = ""

    Public Enum enumProjType
        ProjNon
        ProjmPos
        ProjmPoint
    End Enum
    Public gProjType As enumProjType = enumProjType.ProjNon

    ' TCommon.comid values.
    Public Enum enumCommon
        Common_KeyCode
        Common_Module
    End Enum

    ' TPntInfo.piType values.
    Public Enum EnumPntType
        POS_Terminal
    End Enum

    ' 0 means unset; 1 is the default startup type.
    Public Enum enumStartUpType
        POS_Rtl_PLU = 1
        POS_Barcode
        POS_Retail
        POS_WithProp
    End Enum

    ' The licence settings, set by clsKeyCode.IsRegMatch and PresetPkgModule.
    Public gLicenseNumMobile As Integer
    Public gStartUpType As Integer
    Public gModuleType As Integer
    Public gnBchid As Integer

    Public gbUseAdvanceSearch As Boolean = False

End Module
