' Stand-in for the maker's SBSTools.AppContext: Init reads one plain settings file and sets up
' SysVar, the company, the user and the shared value sets.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Threading

Namespace SBSTools

    Public Module AppContext
        Public G_Comp As New O_Company
        Public G_User As New O_User
        Public GCL_Vars As New List(Of CollectionVars)
        Public GCLV_Global As New CollectionVars("GLOBAL")
        Public GCLV As New CollectionVars("VAR")
        Public GCLV_Msg As New CollectionVars("MSG")
        Public GCLV_Print As New CollectionVars("PRINT")
        Public GCLV_Hlp As New CollectionVars("HLP")

        ''' <summary>
        ''' Reads the settings file named by the environment variable SBSTOOLS_SETTINGS, or
        ''' SBSTools.ini beside the program: one "Key=Value" a line, "#" starts a comment. Relative
        ''' paths are taken from the settings file's folder. A terminal name passed in wins over
        ''' the file's.
        ''' </summary>
        Public Sub Init(ByVal AService As Boolean, ByVal ATerminalName As String)
            Dim lFile As String = Environment.GetEnvironmentVariable("SBSTOOLS_SETTINGS")
            If String.IsNullOrEmpty(lFile) Then
                lFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SBSTools.ini")
            End If
            lFile = IO.Path.GetFullPath(lFile)
            Dim lDir As String = IO.Path.GetDirectoryName(lFile)
            Dim lSet As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If IO.File.Exists(lFile) Then
                For Each lLine As String In IO.File.ReadAllLines(lFile)
                    Dim lPos As Integer = lLine.IndexOf("="c)
                    If lPos > 0 And Not lLine.TrimStart.StartsWith("#") Then
                        lSet(lLine.Substring(0, lPos).Trim) = lLine.Substring(lPos + 1).Trim
                    End If
                Next
            End If
            Dim Value = Function(AKey As String, ADefault As String) As String
                            Dim lValue As String = Nothing
                            If lSet.TryGetValue(AKey, lValue) Then Return lValue
                            Return ADefault
                        End Function
            Dim PathValue = Function(AKey As String) As String
                                Dim lValue As String = Value(AKey, "")
                                If lValue.Length = 0 Then Return ""
                                Return IO.Path.GetFullPath(IO.Path.Combine(lDir, lValue))
                            End Function

            If Value("Culture", "").Length > 0 Then
                CultureInfo.DefaultThreadCurrentCulture = New CultureInfo(Value("Culture", ""))
                Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
            End If
            Gs_DATAPATH = PathValue("DataPath")
            If Gs_DATAPATH.Length = 0 Then Gs_DATAPATH = lDir
            IO.Directory.CreateDirectory(Gs_DATAPATH)
            G_TerminalName = Value("TerminalName", Environment.MachineName)
            If Not String.IsNullOrEmpty(ATerminalName) Then G_TerminalName = ATerminalName
            G_HostName = Value("HostName", Environment.MachineName)
            G_KUNDENKN = Value("KundenKn", "")
            G_Log = CInt(Val(Value("Log", "0")))
            G_SepDate = Value("SepDate", ".")
            G_SepTime = Value("SepTime", ":")
            Gs_LANG = Value("Lang", "D")
            Gs_Company = Value("Company", "")
            Gs_User = Value("User", "ADM")
            G_TerminalServer = BoolConverter.StrToBool(Value("TerminalServer", "0"))
            G_CfgFromHost = BoolConverter.StrToBool(Value("CfgFromHost", "0"))
            G_ScanCardNo = False
            DBConnectionString = PathValue("DBConnectionString")
            DBConTyp = Value("DBConTyp", "XML")
            DBConnectionStringERP = PathValue("DBConnectionStringERP")
            DBConTypERP = Value("DBConTypERP", "XML")
            G_NetworkExist = DBConnectionString.Length > 0

            G_Comp = New O_Company With {.Nr = Gs_Company}
            G_User = New O_User With {.UserId = Gs_User, .Name = Gs_User}
            GCL_Vars = New List(Of CollectionVars)
            GCLV_Global = New CollectionVars("GLOBAL")
            GCLV = New CollectionVars("VAR")
            GCLV_Msg = New CollectionVars("MSG")
            GCLV_Print = New CollectionVars("PRINT")
            GCLV_Hlp = New CollectionVars("HLP")
            GCLV_Global.Put(PathValue("DBSERVER"), "DBSERVER")
            For Each lKey As String In {"DBDATASRC", "DBNAME", "DBIS", "DBUSER"}
                GCLV_Global.Put(Value(lKey, ""), lKey)
            Next
        End Sub
    End Module

End Namespace
