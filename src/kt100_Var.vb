' Module of shared definitions used across the terminal program: string codes for terminal
' functions, key names for terminal program parameters, module-wide tables and rows, and the enums
' for modes, screens, actions and booking functions. The tables, rows and connection strings are
' declared here but filled elsewhere, so code reading them depends on having run after that
' assignment. The one function reads the scanner key from a parameter collection and turns it into
' a ktScanTyp value.
Imports SBSTools


Public Module kt100_Var
    ''' <summary>
    ''' Plain string codes for terminal functions. Two entries, GKZUO and WEBPIC, use a different
    ''' naming style from the rest, so search by value as well as by constant name when tracing
    ''' where a code is used.
    ''' </summary>
    Public Const cTrmFkt1Info = "INFO"
    Public Const cTrmFkt1Status = "STATUS"
    Public Const TerminalFunctionGKZuo = "GKZUO"
    Public Const cTrmFkt1Admin = "ADMIN"
    Public Const cTrmFkt1Exec = "EXEC"
    Public Const cTrmFkt1Appl = "APPL"
    Public Const cTrmFkt1InfoPrint = "TRM_PRTINFO"
    Public Const cTrmFkt1Funktion1 = "FUNKTION1"
    Public Const cTrmFkt1FASerie = "FASERIE"
    Public Const cTrmFkt1FABD = "FABUDAU"
    Public Const cTrmFkt1WEBINTRA = "WEBINTRA"
    Public Const TerminalFunctionWebPic = "WEBPIC"
    Public Const cTRMFkt1WEBACT = "WEBBTNACT"
    Public Const cTrmFkt1FAADMINGK = "FAADMINGK"
    Public Const cTrmFkt1FAADMIN = "FAADMIN"


    'Terminal Programmparameter
    Public Const ParamNumber As String = "X998_NR"
    Public Const ParamDescription = "X998_BEZ"
    Public Const ctppr_screen = "X998_SCREEN"
    Public Const ctppr_scanner = "X998_SCANNER"
    Public Const ctppr_printer = "X998_PRINTER"
    Public Const ctppr_startscr1 = "X998_STARTSCREEN1"
    Public Const ctppr_startscr2 = "X998_STARTSCREEN2"
    Public Const ctppr_startscr3 = "X998_STARTSCREEN3"
    Public Const ctppr_addmodus = "X998_ADDMODUS"
    Public Const ParamDirectKg = "X998_KGDIREKT"
    Public Const ctppr_sizeable = "X998_SIZEABLE"
    Public Const ctppr_ShowClock = "X998_SHOWCLOCK"
    Public Const ctppr_TimeSync As String = "X998_TIMESYNC"
    Public Const ParamSoftNum As String = "X998_SOFTNUM"
    Public Const ParamSoftNumRight As String = "X998_SOFTNUMRIGHT"
    Public Const ctppr_msginfo = "X998_MSGINFO"
    Public Const ctppr_mainfo = "X998_MAINFO"
    Public Const ParamKgCome = "X998_KGKOMMT"
    Public Const ParamKgGone = "X998_KGGEHT"
    Public Const ParamCostCenter = "X998_KST"
    Public Const ctppr_pause = "X998_PAUSE"
    Public Const ctppr_arbmas = "X998_ARBMAS"
    Public Const ParamOrder = "X998_FA"
    Public Const ParamGkOrder = "X998_GKAUF"
    Public Const ctppr_UpdNetwork = "X998_NETWORK"
    Public Const ctppr_UpdStamm As String = "X998_UPDSTAMM"
    Public Const ctppr_UpdConfig As String = "X998_UPDCONFIG"
    Public Const ctppr_TimeScreen2 As String = "X998_TIMESCREEN2"
    Public Const ctppr_TimeScr16 As String = "X998_TIMESCR16"
    Public Const ctppr_TimeScr17 As String = "X998_TIMESCR17"
    Public Const ctppr_GrpPlatz As String = "X998_GRPPLATZ"
    Public Const ctppr_BookTime As String = "X998_BOOKTIME"
    Public Const ctppr_BookPNRDist As String = "X998_BOOKPNRDIST"
    Public Const ctppr_BookExt As String = "X998_BOOKEXT"
    Public Const ctppr_BookInp As String = "X998_BOOKINP"
    Public Const ctppr_aenderung = "X998_AENDERUNG"
    Public Const ctppr_writelog = "X998_WRITELOG"
    Public Const ctppr_F1Btn As String = "X998_F1BTN"
    Public Const ctppr_ShowInfo As String = "X998_SHOWINFO"
    Public Const ctppr_FAEnde As String = "X998_FAENDE"
    Public Const ctppr_FATAB As String = "X998_FATAB"
    Public Const ctppr_PfxInfo As String = "X998_INFO"
    Public Const ctppr_Password As String = "X998_PASSWORD"
    Public Const ctppr_PersCard As String = "X998_PERSCARD"
    Public Const ctppr_Taetigkeit As String = "X998_TAETIGKEIT"
    Public Const ctppr_Platz As String = "X998_PLATZ"
    Public Const ctppr_ShowMDE As String = "X998_ShowMDE"
    Public Const ctppr_ShowMsgGeht As String = "X998_ShowMsgGeht"
    Public Const ctppr_LagerOrt As String = "X998_LagerOrt"
    Public Const ctppr_AllowRoute As String = "X998_AllowRoute"
    Public Const ctppr_LogOff As String = "X998_LogOff"
    Public Const ctppr_ShowAllPlatz As String = "X998_ShowAllPlatz"
    Public Const ctppr_InfoStatusFull As String = "X998_InfoPZEFull"
    Public Const ctppr_InfoBDEFull As String = "X998_InfoBDEFull"
    Public Const ctppr_Beep As String = "X998_Beep"
    Public Const ctppr_ShowTag As String = "X998_ShowTag"
    Public Const ctppr_RouteDialog As String = "X998_RouteMsg"
    Public Const ctppr_RunSingle As String = "X998_RunSingle"
    Public Const ctppr_GKEndCheck As String = "X998_GKEndCheck"
    Public Const ctppr_FarbeGK As String = "X998_FarbeGK"
    Public Const ctppr_FarbePlatz As String = "X998_FarbePlatz"
    Public Const ctppr_RueckEndFA As String = "X998_FARueckEnd"
    Public Const ctppr_GLog As String = "X998_Log"
    Public Const ctppr_ScanCardNo As String = "X998_ScanCardNo"

    ''' <summary>
    ''' Module-wide tables and rows with no initializer. Each stays Nothing until some caller
    ''' assigns it and is then shared by every user of the module.
    ''' </summary>
    Public GlobalParamTable As DataTable
    Public CardTable As DataTable
    Public CostCentreTable As DataTable
    Public WorkplaceTable As DataTable
    Public TerminalGroupTable As DataTable
    Public PersonInfoTable As DataTable
    Public ParameterTable As DataTable
    Public PersonTable As DataTable
    Public PersonRow As DataRow
    Public CostCentreRow As DataRow
    Public WorkplaceRow As DataRow
    Public drta05 As DataRow
    Public drta06 As DataRow
    Public drta06buch As DataRow
    Public drta06buchnew As DataRow
    Public drta56 As System.Data.DataRow
    Public RowT951 As DataRow
    Public drFABuch As System.Data.DataRow
    'Programmparameter
    Public x998xmmlfapplmodus
    Public XmlConfigS903

    Public path As String
    Public terminalname As String
    Public hostname As String
    Public dbconnect As String

    ''' <summary>
    ''' clv_TrmParams starts as Nothing, and kt001_GetScannerTyp returns ktscNone while it is still
    ''' unset. clv_FktParams, by contrast, is constructed once with an empty string when the module
    ''' is first initialised.
    ''' </summary>
    Public clv_TrmParams As CollectionVars = Nothing
    Public clv_FktParams As New CollectionVars("")

    ''' <summary>
    ''' Default value, used until some caller assigns the real execution path.
    ''' </summary>
    Public AppExecPath As String = "c:\"

    Public ModusDevel As Boolean = False

    ''' <summary>
    ''' ktscNone is declared last, so its value is 3 and TsScanner is 0. An unassigned ktScanTyp
    ''' variable, such as ScanTyp below, therefore reads as TsScanner, not ktscNone.
    ''' </summary>
    Public Enum ktScanTyp
        TsScanner
        CsScanner
        TpScanner
        ktscNone
    End Enum

    Public ScanTyp As ktScanTyp

    Public JobId As String

    ''' <summary>
    ''' Maps the scanner parameter to a ktScanTyp. Only the exact values TS, CS and TP give a
    ''' scanner type; a Nothing collection or any other value gives ktscNone. Under the default
    ''' binary comparison, "ts" gives ktscNone. The argument is passed ByRef but is never
    ''' reassigned.
    ''' </summary>
    Function kt001_GetScannerTyp(ByRef Aclv_Params As CollectionVars) As ktScanTyp
        Dim ltScanner As String

        ' Setting the fallback first means every path that matches no Case still returns ktscNone.
        kt001_GetScannerTyp = ktScanTyp.ktscNone

        If (Not Aclv_Params Is Nothing) Then
            ltScanner = Aclv_Params.GetValue(ctppr_scanner)

                Select Case ltScanner
                    Case "TS"
                        kt001_GetScannerTyp = ktScanTyp.TsScanner
                    Case "CS"
                        kt001_GetScannerTyp = ktScanTyp.CsScanner
                    Case "TP"
                        kt001_GetScannerTyp = ktScanTyp.TpScanner
                End Select
        End If
    End Function


    ''' <summary>
    ''' Values follow declaration order, as the trailing comments show: T905LastFA is 24 and
    ''' ParameterAdminFive is 26. Inserting or reordering members shifts every later value, which
    ''' breaks any stored or compared numbers.
    ''' </summary>
    Public Enum ApplModus
        Anmeldung                   '0
        Admin                       '1
        AgAdmin   'Arbeitsgang admin (select)    2
        FAAdmin                     '3
        KstAdmin                    '4
        GemKstAdmin                 '5
        Info                        '6
        PauseAdmin                  '7
        AgZuschlag                  '8
        AgRuest                     '9
        T905Select                  '10 T905 Select
        ParameterAdmin              '11
        ParameterAdminOne           '12
        ParameterAdminTwo           '13
        InfoPrint                   '14 Info Print
        ParameterAdminThree         '15
        AgAdminFa                   '16
        AgAdminTA02                 '17
        ParameterAdminFour          '18
        TA55                        '19
        AgAdminAGr                  '20
        AgAdminTAVW                 '21
        AdminTA03                   '22 TA03
        AdminTA55                   '23 TA55
        T905LastFA
        TASAM                       '25
        ParameterAdminFive
    End Enum

    ''' <summary>
    ''' none is 0, so an unassigned ktActScreen reads as none.
    ''' </summary>
    Public Enum ktActScreen
        none
        Screen001
        Screen002
        Screen800
    End Enum

    ''' <summary>
    ''' Values follow declaration order. ktacAdmin is 0, so an unassigned ktAction reads as
    ''' ktacAdmin rather than ktacIgnore.
    ''' </summary>
    Public Enum ktAction
        ktacAdmin
        ktacBuchung
        ktacZuschlag
        ktacRuest
        ktacInfo
        ktacStatus
        ktacInfoPrint
        ktacIgnore
        ktacTA06FA
        ktacTA06GK
        ktacTA06END
        ktacGKZuo
        ktacFABuch
        ktacFASerie
        ktacFABD
        ktacWEB
        ktacWEBAct
        ktacList
        ktacFAAdminGK
        ktacFAAdmin
        ktacNextPNr
    End Enum

    ''' <summary>
    ''' KgFunction is 0, so an unassigned BuFunction reads as KgFunction; acfNone is 6, not the
    ''' default.
    ''' </summary>
    Public Enum BuFunction
        KgFunction
        KstFunction
        T905Function
        TA05Function
        TA02Function
        acfPause
        acfNone
        acfInfo
        OrderFunction
        acfFAEnd
        acfWeBtnbAct
        acFAAdminGK
        acFAAdmin
    End Enum

End Module
