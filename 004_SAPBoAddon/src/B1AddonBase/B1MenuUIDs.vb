' Holds menu UIDs as String constants, matching the String type of a menu event's MenuUID so they
' can be compared with it directly. Constants prefixed sys_ hold numeric UID strings for built-in
' menus. Those prefixed ado_ hold the add-on's own textual UIDs.
Namespace B1AddonBase
    Public Class B1MenuUIDs

        '系统
        Public Const sys_Main As String = "43520"
        Public Const sys_Manager As String = "3328"
        Public Const sys_Tools As String = "4864"

        ''' <summary>
        ''' Record and mode commands are grouped here, separate from the row-level commands below.
        ''' </summary>
        Public Const sys_Find As String = "1281"
        Public Const sys_Add As String = "1282"
        Public Const sys_NextRecord As String = "1288"
        Public Const sys_PreviousRecord As String = "1289"
        Public Const sys_FirstRecord As String = "1290"
        Public Const sys_LastRecord As String = "1291"


        ''' <summary>
        ''' These act on document rows; the grouping is only by name, since every constant is an
        ''' independent string.
        ''' </summary>
        Public Const sys_AddLine As String = "1292"
        Public Const sys_DelLine As String = "1293"
        Public Const sys_CloseLine As String = "1299"
        Public Const sys_BalanceLine As String = "1286"
        Public Const sys_Copy As String = "1287"
        Public Const sys_CancelLine As String = "1284"
        Public Const sys_CopyLine As String = "1294"

        '窗体设置
        Public Const sys_FormSetting As String = "5890"
        '外设设置
        Public Const sys_Setting As String = "43525"
        '用户权限
        Public Const sys_Authorisation As String = "43521"

        ''' <summary>
        ''' Every ado_ UID shares one text prefix, which keeps the add-on's own entries apart from
        ''' the numeric built-in UIDs. New add-on menus should reuse the prefix to avoid UID
        ''' collisions.
        ''' </summary>
        Public Const ado_Addon_Setting As String = "PELVIVIO_Addon_Setting"
        Public Const ado_Authorisation_Setting As String = "PELVIVIO_Setting_Authorise"
        Public Const ado_Authorisation_Target As String = "PELVIVIO_AU_AuTarget"
        Public Const ado_Authorisation_Authorise As String = "PELVIVIO_AU_Authorise"


        Public Const ado_Printer As String = "PELVIVIO_PT_Printer"
        Public Const ado_FormTypes As String = "PELVIVIO_FormTypes"
        Public Const ado_PrinterManage As String = "PELVIVIO_PT_Manage"

        Public Const sys_Print As String = "520"
        Public Const sys_PrintView As String = "519"

        '仓库设置
        Public Const sys_WarehouseSetting As String = "11520"
        Public Const sys_StockTrade As String = "43540"

        '帮助菜单
        Public Const sys_Help As String = "43564"
        Public Const sys_UserDefinedWindows As String = "51200"

        '缺省输入菜单
        Public Const sys_DefaultForm As String = "47616"

        Public Const ado_DbSetPassword As String = "PELVIVIO_DbSetPassword"
        Public Const ado_SYS_ABOUT As String = "PELVIVIO_SYS_ABOUT"
        ''' <summary>
        ''' The name is spelled SEPERATOR as it stands. It is a UID like the others, for a separator
        ''' entry next to the about entry.
        ''' </summary>
        Public Const ado_SYS_ABOUT_SEPERATOR As String = "PELVIVIO_SYS_ABOUT_SEPERATOR"
    End Class
End Namespace
