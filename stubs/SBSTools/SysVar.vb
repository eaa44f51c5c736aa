' Stand-in for the maker's SBSTools.SysVar: the shared settings and connections. AppContext.Init
' fills it from the settings file.
Namespace SBSTools

    Public Module SysVar
        Public Gs_DATAPATH As String = ""
        Public Gs_LANG As String = "D"
        Public Gs_Company As String = ""
        Public Gs_User As String = ""
        Public G_TerminalName As String = ""
        Public G_HostName As String = ""
        Public G_KUNDENKN As String = ""
        Public G_SepDate As String = "."
        Public G_SepTime As String = ":"
        Public G_Log As Integer = 0
        Public G_NetworkExist As Boolean = False
        Public G_TerminalServer As Boolean = False
        Public G_CfgFromHost As Boolean = False
        Public G_ScanCardNo As Boolean = False
        Public G_MsgSuppress As MsgSuppress = MsgSuppress.z00MsgSichtbar

        ''' <summary>
        ''' The stand-in database: a folder of table files (see SqlAccess).
        ''' </summary>
        Public DBConnectionString As String = ""
        Public DBConnectionStringERP As String = ""
        Public DBConTyp As String = ""
        Public DBConTypERP As String = ""
        Public DBCon As IDbConnection
        Public DBConERP As IDbConnection
    End Module

End Namespace
