' Handles scans at a booking terminal: it loads the terminal's X998 settings, checks a scanned
' person or order number and chooses the next action. InitTermConfig fills
' kt100_Var.clv_TrmParams. HandleKgFunction later reads X998_KGDIREKT from it, so the settings
' must be loaded before scans are checked. Pruef_PNrFkt sends KgFunction scans to HandleKgFunction
' and TA05Function scans to PruefPnr_TA05, which looks up TA05 and then TA06 rows. If the
' resulting action is a booking, Pruef_PNrFkt derives a status code. BuAkt_Buchung prepares the
' workplace and cost centre rows for that booking. The methods share state through kt100_Var
' (PersonRow, drta05, drta06, WorkplaceRow, CostCentreRow) and pass message keys back through
' ByRef strings and the _Msg1 slot of AppContext.GCLV_Msg.
Option Explicit On 
Option Strict Off

Imports System.Xml
Imports SBSTools

Partial Public Class BookingService

    ''' <summary>
    ''' Scanner Typ Handscanner, CardScanner, Touchpanel ermitteln
    ''' </summary>
    ''' <param name="Aclv_Params"></param>
    ''' <returns></returns>
    Public Shared Function GetScannerTyp(ByRef Aclv_Params As CollectionVars) As Integer
        ' The result starts at ktscNone, so an empty, missing or unknown X998_SCANNER value keeps
        ' ktscNone; only the three codes below change it, for example "CS" gives CsScanner.
        GetScannerTyp = kt100_Var.ktScanTyp.ktscNone

        Dim lv_Value As String = CStr(Aclv_Params.GetValue("X998_SCANNER"))
        Select Case lv_Value
            Case "TS"
                GetScannerTyp = kt100_Var.ktScanTyp.TsScanner
            Case "CS"
                GetScannerTyp = kt100_Var.ktScanTyp.CsScanner
            Case "TP"
                GetScannerTyp = kt100_Var.ktScanTyp.TpScanner
        End Select

    End Function

    ''' <summary>
    ''' Opens SysVar.DBCon from the stored connection string and type, and returns an empty string
    ''' on success or one fixed failure text.
    ''' </summary>
    Private Shared Function OpenDB() As String
        Dim lv_Msg As String
        Dim lv_ErrMsg As String
        Dim lv_Text As String

        lv_ErrMsg = ""
        ' Any non-empty DBOpen result counts as failure; the caller never receives the DBOpen text
        ' itself, only the short message set below.
        lv_Msg = SqlAccess.DBOpen(SysVar.DBCon, SysVar.DBConnectionString, SysVar.DBConTyp)
        If lv_Msg.Length > 0 Then
            lv_Text = "Anmeldung an "
            lv_Text += " Server: " + AppContext.GCLV_Global.GetValue("DBSERVER") + Chr(13)
            lv_Text += " Instanz: " + AppContext.GCLV_Global.GetValue("DBDATASRC") + Chr(13)
            lv_Text += " Datenbank: " + AppContext.GCLV_Global.GetValue("DBNAME") + Chr(13)
            lv_Text += " Windows Authentifizierung: " + AppContext.GCLV_Global.GetValue("DBIS") + Chr(13)
            lv_Text += " Benutzer: " + AppContext.GCLV_Global.GetValue("DBUSER")
            lv_Text += vbCr & "war nicht erfolgreich!"
            lv_ErrMsg = "Anmeldung war nicht erfolgreich"
        End If
        OpenDB = lv_ErrMsg

    End Function

    ''' <summary>
    ''' Einlesen der X998 Konfigurationswerte 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function InitTermConfig() As String
        Dim lv_Dauer As Date = Now
        Dim lv_ret As String = ""
        Dim lv_drX998 As DataRow = Nothing
        Dim bXmlExist As Boolean
        Dim lv_fromTab As Boolean = False


        '****************************************************************
        If SysVar.G_TerminalServer Then
            lv_drX998 = DataAccess.X998Read(SysVar.G_TerminalServer, SysVar.G_TerminalName)
            ' Only a found row replaces the parameters; without one the method returns early,
            ' neither clearing clv_TrmParams nor calling InitTermConfigVars, so the previous
            ' settings stay in use.
            If Not lv_drX998 Is Nothing Then
                lv_ret = DataAccess.X998Create
                lv_Dauer = Now
                'create die Konfigvariablen in die Session-CLV
                If Not kt100_Var.clv_TrmParams Is Nothing Then
                    kt100_Var.clv_TrmParams.Clear()
                    kt100_Var.clv_TrmParams = Nothing
                End If
                kt100_Var.clv_TrmParams = DataService.FillDataList(lv_drX998)


                ' InitTermConfigVars is called after clv_TrmParams has been replaced, so any
                ' values it reads come from the new row; the fixed text returned here does not
                ' include lv_ret from X998Create.
                InitTermConfigVars()
                Return "True hier ich bin?"
            Else
                lv_drX998 = Nothing
                Return "nicht neu geladen"
            End If
        Else
            bXmlExist = System.IO.File.Exists(SysVar.Gs_DATAPATH & "\" & MasterDataSync.x998xml)
            ' If the file exists but gives no row, clv_TrmParams keeps its earlier content;
            ' X998Create runs only when the file is missing.
            If bXmlExist Then
                lv_drX998 = DataAccess.X998Read(SysVar.G_TerminalServer, SysVar.G_TerminalName)
                If Not lv_drX998 Is Nothing Then
                    kt100_Var.clv_TrmParams = DataService.FillDataList(lv_drX998)
                    lv_fromTab = True
                Else
                    bXmlExist = False
                End If
            Else
                lv_ret = DataAccess.X998Create
            End If


            ' Unlike the terminal server path, this path calls InitTermConfigVars in every case,
            ' even when no parameters were loaded.
            InitTermConfigVars()

            ' lv_ret stays empty unless X998Create ran because the XML file was missing.
            Return lv_ret
        End If

    End Function

    Public Shared Function Pruef_PNrFkt(ByVal AScanValue As String, _
                                        ByVal ABuFunction As Integer, _
                                        ByVal AScanTyp As Integer, _
                                        ByRef ASA As String, _
                                        ByRef AktAction As Integer, _
                                        ByVal AppModScreen2 As Integer, _
                                        ByRef ASerial As Boolean, _
                                        ByRef AActiveFkt1 As String, _
                                        ByRef AMsg As String, _
                                        ByRef AMsgFkt As String, _
                                        ByRef AMsgDlg As String) As Boolean

        ' Only the KgFunction branch sets the result, so for every other function it is False even
        ' when a booking follows.
        Pruef_PNrFkt = False

        ' Only KgFunction and TA05Function set AktAction. For every other value it keeps what the
        ' caller passed in, and the result stays False.
        Select Case ABuFunction
            Case kt100_Var.BuFunction.KgFunction 'Kommen Gehen, erzeugen Status M
                Pruef_PNrFkt = HandleKgFunction(AActiveFkt1, ASerial, AktAction, AScanTyp, AMsg)
            Case kt100_Var.BuFunction.KstFunction
            Case kt100_Var.BuFunction.T905Function
            Case kt100_Var.BuFunction.TA05Function 'FA ANr scannen
                ' The scan value is checked as an order number against the selected workplace
                ' T905_NrSelected, with the grid check turned off.
                AktAction = PruefPnr_TA05(AScanValue, T905_NrSelected, "TA05NR", AppModScreen2, False, AActiveFkt1, AMsgFkt, AMsg, AMsgDlg)
            Case kt100_Var.BuFunction.acfPause
            Case kt100_Var.BuFunction.acfInfo
            Case kt100_Var.BuFunction.acfFAEnd
            Case kt100_Var.BuFunction.acfWeBtnbAct
            Case kt100_Var.BuFunction.acFAAdminGK
            Case kt100_Var.BuFunction.acFAAdmin
        End Select


        '*******************************************************************************************
        'Status der Aktion auswerten und weiter steuern: Datenbank speichern, Screen anpassen , Action steuern
        Select Case AktAction
            ' Every action other than ktacBuchung leaves ASA exactly as the caller passed it.
            Case kt100_Var.ktAction.ktacIgnore

            Case kt100_Var.ktAction.ktacBuchung

                ' A status is derived only when a connection exists and is open and ASA is empty;
                ' a status the caller supplied is kept unchanged.
                If Not SysVar.DBCon Is Nothing Then
                    If SysVar.DBCon.State = ConnectionState.Open And ASA.Length = 0 Then
                        ASA = GetSA(kt100_Var.PersonRow, ASA)

                        ' These rules run in order and each may overwrite the status from GetSA.
                        ' For example, drta05 set, no drta06 and a workplace row present gives
                        ' "A".
                        If Not kt100_Var.drta05 Is Nothing And kt100_Var.drta06 Is Nothing And Not kt100_Var.WorkplaceRow Is Nothing Then
                            ASA = "A"
                        End If
                        ' With neither an order row nor a work step row, a workplace or cost
                        ' centre row alone is enough; for example, only CostCentreRow loaded gives
                        ' "A" whatever GetSA returned.
                        If kt100_Var.drta05 Is Nothing And kt100_Var.drta06 Is Nothing And (Not kt100_Var.WorkplaceRow Is Nothing Or Not kt100_Var.CostCentreRow Is Nothing) Then
                            ASA = "A"
                        End If
                        ' The earlier rules only ever set "A", so a "G" here can only come from
                        ' GetSA; with a work step row loaded it becomes "A".
                        If Not kt100_Var.drta06 Is Nothing And ASA = "G" Then
                            ASA = "A"
                        End If
                        ' This rule runs last, so a work step booking (drta06 set) without a
                        ' loaded workplace row always ends with an empty ASA, even after the "G"
                        ' to "A" change above.
                        If Not kt100_Var.drta06 Is Nothing And kt100_Var.WorkplaceRow Is Nothing Then
                            ASA = ""
                        End If

                    End If
                End If


        End Select

    End Function
    ''' <summary>
    ''' Checks the scanned person and picks the next action from the prefix, the X998_KGDIREKT
    ''' setting and the active function. It returns False for a missing or inactive person or a
    ''' failed S993_Check, with a message key in AMsg.
    ''' </summary>
    Public Shared Function HandleKgFunction(ByVal AActiveFkt1 As String, ByRef ASerial As Boolean, ByRef AktAction As Integer, ByVal AScanTyp As Integer, ByRef AMsg As String) As Boolean
        '********************************************************************************
        '*** Pers Nr scannen für Kommen Gehen und Pausen
        '********************************************************************************
        Dim lv_INNr As Long
        Dim lv_Prefix As String
        Dim lv_KgDirekt As String

        HandleKgFunction = True
        ' The person must exist and have T910_Aktiv equal to 1; a missing person gives a card or a
        ' non-card message key, depending on G_ScanCardNo.
        If Not kt100_Var.PersonRow Is Nothing Then
            lv_INNr = CLng(kt100_Var.PersonRow("T910_Nr"))
            If kt100_Var.PersonRow("T910_Aktiv") <> 1 Then
                AMsg = "MSG0162"
                HandleKgFunction = False
            End If
        Else
            HandleKgFunction = False
            If SysVar.G_ScanCardNo Then
                AMsg = "MSG0067C"
            Else
                AMsg = "MSG0067"
            End If
        End If

        ' Both settings are read even when the person check failed. lv_KgDirekt is a string that
        ' is compared with 1 and 0 below, which Option Strict Off allows as a numeric comparison.
        lv_Prefix = CStr(kt100_Var.clv_FktParams.GetValue("Prefix"))
        lv_KgDirekt = CStr(kt100_Var.clv_TrmParams.GetValue("X998_KGDIREKT"))

        If HandleKgFunction Then
            HandleKgFunction = True
            AMsg = ""


            If SysVar.G_Log = 11 Then
                to001_Msg.MsgLog("Start Timer acfKG carFkt/carText - TSFktPers", "TermLog", 0)
            End If


            Select Case SysVar.G_KUNDENKN.ToUpper
                Case "CYDENIA", "MIVENIA"
                    If AScanTyp = 0 And lv_Prefix.Length = 0 Then
                        ASerial = False
                    End If
                    ' For these customers, a scan of type 1 while ScanOn is set flips ASerial, so
                    ' a second such scan switches back.
                    If AScanTyp = 1 And ScanOn Then
                        ASerial = Not ASerial   'man kann wieder zurück als Reset
                    End If
                Case Else

            End Select

            ' This runs for every customer after the customer rules, so scan type 0 with a prefix
            ' always ends in serial mode.
            If AScanTyp = 0 And lv_Prefix.Length > 0 Then
                ASerial = True
            End If

            ' Outside serial mode, a booking happens only with a prefix together with
            ' X998_KGDIREKT equal to 1; every other combination, including no prefix with either
            ' setting, gives ktacIgnore.
            If Not ASerial Then
                If lv_Prefix.Length > 0 Then
                    If lv_KgDirekt = 1 Then
                        AktAction = kt100_Var.ktAction.ktacBuchung  'Aktion buchen
                    Else
                        AktAction = kt100_Var.ktAction.ktacIgnore   'Aktion ignorieren, da Funktionsuebergabe zu erwarten
                    End If
                End If
                If lv_Prefix.Length = 0 Then
                    If lv_KgDirekt = 1 Then
                        AktAction = kt100_Var.ktAction.ktacIgnore   'Aktion ignorieren, da Funktionsuebergabe zu erwarten
                    Else
                        AktAction = kt100_Var.ktAction.ktacIgnore   'Aktion ignorieren, da Funktionsuebergabe zu erwarten
                    End If
                End If

            End If


            ' In serial mode with X998_KGDIREKT equal to 1, the active function name chooses the
            ' action and any unlisted name books. With 0 the scan is ignored, and any other value
            ' leaves AktAction as passed in. Example: prefix set, scan type 0, KGDIREKT 1 and
            ' function "STATUS" give ktacStatus.
            If ASerial Then
                'Start new with this Functions
                If lv_KgDirekt = 1 Then
                    Select Case AActiveFkt1.ToUpper
                        Case "INFO"
                            AktAction = kt100_Var.ktAction.ktacInfo
                        Case "FUNKTION1"
                            AktAction = kt100_Var.ktAction.ktacInfo
                        Case "STATUS"
                            AktAction = kt100_Var.ktAction.ktacStatus
                        Case "GKZUO"
                            AktAction = kt100_Var.ktAction.ktacGKZuo
                        Case "TRM_PRTINFO"
                            AktAction = kt100_Var.ktAction.ktacInfoPrint
                        Case "ADMIN"
                            AktAction = kt100_Var.ktAction.ktacIgnore
                        Case "TA06GK"
                            AktAction = kt100_Var.ktAction.ktacTA06GK
                        Case "TA06END"
                            AktAction = kt100_Var.ktAction.ktacTA06End
                        Case "TA06FA"
                            AktAction = kt100_Var.ktAction.ktacTA06FA
                        Case "FASERIE"
                            AktAction = kt100_Var.ktAction.ktacFAserie
                        Case "FABUDAU" 'Buchung inkl Dauerbuchung
                            AktAction = kt100_Var.ktAction.ktacFABD
                        Case "WEBINTRA", "WEBPIC"
                            AktAction = kt100_Var.ktAction.ktacWEB
                        Case "WEBBTNACT"
                            AktAction = kt100_Var.ktAction.ktacWEBAct
                        Case "FKTLST"
                            AktAction = kt100_Var.ktAction.ktacList
                        Case "FAADMINGK"
                            AktAction = kt100_Var.ktAction.ktacFAAdminGK
                        Case "FAADMIN"
                            AktAction = kt100_Var.ktAction.ktacFAAdmin
                        Case Else
                            AktAction = kt100_Var.ktAction.ktacBuchung

                    End Select
                End If

                If lv_KgDirekt = 0 Then
                    AktAction = kt100_Var.ktAction.ktacIgnore
                End If

            End If


            ' Only a booking runs S993_Check. A failed check turns the action into ktacNextPNr,
            ' puts the person's name and first name into _Msg1 for MSG0085, and makes the method
            ' return False.
            If AktAction = kt100_Var.ktAction.ktacBuchung Then

                If SysVar.G_Log >= 11 Then
                    kt100_Var.JobId = DateFormatter.GetDate(20, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
                    S995Log(kt100_Var.JobId, SysVar.G_TerminalName, "Pruef_PNr_Buch", T905_NrSelected, kt100_Var.PersonRow, kt100_Var.drta05, kt100_Var.drta06)
                End If
                If SysVar.G_Log >= 11 Then
                    to001_Msg.MsgLog("kt001_Pruef_PNr - S993_Check Start:" & lv_INNr.ToString, "TermLog", 0)
                End If
                If Not S993_Check(SysVar.G_TerminalServer, kt100_Var.PersonRow) Then
                    AktAction = kt100_Var.ktAction.ktacNextPNr
                    AppContext.GCLV_Msg.Put(kt100_Var.PersonRow("T910_Name") + ", " + kt100_Var.PersonRow("T910_Vorname"), "_Msg1")
                    AMsg = "MSG0085"
                    HandleKgFunction = False
                End If

                If SysVar.G_Log >= 11 Then
                    to001_Msg.MsgLog("kt001_Pruef_PNr - S993_Check End:" & lv_INNr.ToString, "TermLog", 0)
                End If

            End If

        Else

            ' After a failed person check, _Msg1 gets the person number, which is 0 when no person
            ' row was loaded.
            AppContext.GCLV_Msg.Put(lv_INNr.ToString, "_Msg1")
        End If

    End Function


    ''' <summary>
    ''' Scannen von P-Nr und Auftragsnummer für Funktionen
    ''' </summary>
    ''' <param name="AFANr"></param>
    ''' <param name="AT905Nr"></param>
    ''' <param name="ATA05Nr"></param>
    ''' <param name="AScreen2"></param>
    ''' <param name="ACheckGrid"></param>
    ''' <param name="AActFunction"></param>
    ''' <param name="AMsgFkt"></param>
    ''' <param name="AMsg"></param>
    ''' <param name="AMsgDlg"></param>
    ''' <returns></returns>
    Private Shared Function PruefPnr_TA05(ByVal AFANr As String, _
                                     ByVal AT905Nr As String, _
                                     ByVal ATA05Nr As String, _
                                     ByVal AScreen2 As Integer, _
                                     ByVal ACheckGrid As Boolean, _
                                     ByRef AActFunction As String, _
                                     ByRef AMsgFkt As String, _
                                     ByRef AMsg As String, _
                                     ByRef AMsgDlg As String) As kt100_Var.ktAction
        '********************************************************************************
        '*** Pruef FANr
        '****************************************************************************
        PruefPnr_TA05 = kt100_Var.ktAction.ktacIgnore


        Dim lv_Retval As Boolean = False
        Dim lv_T905Nr As String = AT905Nr

        If SysVar.G_Log = 11 Then
            to001_Msg.MsgLog("Start Timer PruefPnr_TA05 carFkt - TSFktPers", "TermLog", 0)
        End If
        If SysVar.G_Log = 11 Then
            S995Log(kt100_Var.JobId, SysVar.G_TerminalName, "PruefPnr_TA05", "FANr:" & AFANr & "Platz: " & AT905Nr, kt100_Var.PersonRow)
        End If

        ' TA05 is looked up first, and TA06 only when no TA05 row is found. On both found paths
        ' the result stays ktacIgnore; only the PRILETO rule below can turn it into a booking.
        kt100_Var.drta05 = DataService.TA05Get(AFANr, Nothing)
        Select Case SysVar.G_KUNDENKN.ToUpper
            Case "WELNONIX"
                If TA05Row Is Nothing Then
                    ' For WELNONIX, records are created only for a number of exactly 16
                    ' characters.
                    If AFANr.Length = 16 Then
                        kt100_Var.drta05 = CreateTA05TA06(AFANr, "")
                    End If
                End If

            Case Else

        End Select

        ' AActFunction is a String, so 3 is stored as "3", alongside the "6" used for failures
        ' below. _Msg1 gets the order number and article text, and the MSG0094 text is passed
        ' through ParseVar with GCL_Vars.
        If Not kt100_Var.drta05 Is Nothing Then
            AActFunction = 3
            AppContext.GCLV_Msg.Put(TA05Row("TA05_FA_Nr") + " " + TA05Row("TA05_ArtikelBez"), "_Msg1")
            AMsgFkt = DataService.GetText(SysVar.Gs_LANG, "MSGSYS", "MSG0094", kt100_Var.XmlConfigS903, Nothing, "") & vbCr
            AMsgFkt = DateFormatter.ParseVar(AMsgFkt, AppContext.GCL_Vars)
            AMsg = ""
            If SysVar.G_ScanCardNo Then
                AMsg = "MSG0147C"
            Else
                AMsg = "MSG0147"
            End If
            PruefPnr_TA05 = kt100_Var.ktAction.ktacIgnore
            lv_Retval = True
        End If

        ' drta06 is read only when no TA05 row was found, so on the TA05 path it keeps whatever it
        ' held before.
        If kt100_Var.drta05 Is Nothing Then
            kt100_Var.drta06 = DataService.TA06Get(AFANr, Nothing)
            If Not kt100_Var.drta06 Is Nothing Then
                AActFunction = 3
                AppContext.GCLV_Msg.Put(kt100_Var.drta06("TA06_BelegNr") + " " + kt100_Var.drta06("TA06_AgBez"), "_Msg1")
                AMsgFkt = DataService.GetText(SysVar.Gs_LANG, "MSGSYS", "MSG0094", kt100_Var.XmlConfigS903, Nothing, "") & vbCr
                AMsgFkt = DateFormatter.ParseVar(AMsgFkt, AppContext.GCL_Vars)
                AMsg = ""
                If SysVar.G_ScanCardNo Then
                    AMsg = "MSG0147C"
                Else
                    AMsg = "MSG0147"
                End If
                PruefPnr_TA05 = kt100_Var.ktAction.ktacIgnore


                ' The work step is accepted only when Pruef_FANr_Ag returns no message; otherwise
                ' the scanned number goes to _Msg1 and AActFunction becomes "6".
                AMsgDlg = Pruef_FANr_Ag("1", ACheckGrid)
                If AMsgDlg.Length = 0 Then
                    lv_Retval = True
                Else
                    AppContext.GCLV_Msg.Put(AFANr, "_Msg1")
                    AActFunction = "6"
                End If
            Else
                ' Neither table knows the number, so MSG0095 is returned as the dialog key, with
                ' the scanned number in _Msg1.
                AppContext.GCLV_Msg.Put(AFANr, "_Msg1")
                AMsgDlg = "MSG0095"
                AActFunction = "6"
            End If
        End If


        ' lv_Retval is set when a TA05 row was found or the TA06 status check passed; for every
        ' customer except PRILETO the result then stays ktacIgnore.
        If lv_Retval Then
            Select Case SysVar.G_KUNDENKN.ToUpper
                Case "PRILETO"
                    ' For PRILETO, the booking goes ahead only when a person at the workplace
                    ' passes CheckKommt. Otherwise MSG0182 is shown with the workplace in _Msg1.
                    If kt001_PruefPnr_GetPersNr(lv_T905Nr) Then
                        PruefPnr_TA05 = kt100_Var.ktAction.ktacBuchung
                    Else
                        AppContext.GCLV_Msg.Put(lv_T905Nr, "_Msg1")
                        AMsgDlg = "MSG0182"
                    End If
                Case Else


            End Select

        End If


        If SysVar.G_Log = 11 Then
            S995Log(kt100_Var.JobId, SysVar.G_TerminalName, "PruefPnr_TA05", "Ende", kt100_Var.PersonRow)
        End If

    End Function
    ''' <summary>
    ''' Returns True as soon as one person listed by kstf_T951AktPerson for workplace APlatz can be
    ''' read and passes CheckKommt. No rows, no readable person or no passing person gives False.
    ''' </summary>
    Private Shared Function kt001_PruefPnr_GetPersNr(ByVal APlatz As String) As Boolean

        Dim lv_Select As String
        Dim lv_ret As String
        Dim lv_dsRes As DataSet = Nothing
        Dim lv_dtRes As DataTable
        Dim lv_dr As DataRow
        Dim lv_P As Object = Nothing
        Dim i As Integer
        Dim lv_Sa As String = ""
        Dim lv_Kst As String = ""
        Dim lv_KstLast As String = ""
        Dim lv_TSLast As String = ""
        Dim lv_T905Last As String = ""
        Dim lv_TA29Last As String = ""


        kt001_PruefPnr_GetPersNr = False
        ' Single quotes in the company number and the workplace are doubled, so each value stays a
        ' single SQL string literal.
        lv_Select = " select * from ksmaster.dbo.kstf_T951AktPerson('" & Replace(AppContext.G_Comp.Nr, "'", "''") & "'"
        lv_Select += ",'" & Replace(APlatz, "'", "''") & "'"
        lv_Select += ")"
        lv_dsRes = SqlAccess.GetDataSql("T951", lv_Select, lv_P, Nothing, "", Nothing)
        If Not lv_dsRes Is Nothing Then
            lv_dtRes = lv_dsRes.Tables("T951")
            If Not lv_dtRes Is Nothing Then
                If lv_dtRes.Rows.Count > 0 Then
                    For i = 0 To lv_dtRes.Rows.Count - 1


                        lv_dr = lv_dtRes.Rows(i)

                        ' T910Read is given kt100_Var.PersonTable and PersonRow, so after this
                        ' search PersonRow can hold a person from this list instead of the one
                        ' scanned earlier.
                        If T910Read(SysVar.G_TerminalServer, False, lv_dr("T951_PersNr"), kt100_Var.PersonTable, kt100_Var.PersonRow) Then

                            ' An empty CheckKommt result counts as passed, and the loop stops at
                            ' the first person who passes, so later rows are not read.
                            lv_ret = CheckKommt(lv_Sa, lv_Kst, lv_Sa, lv_KstLast, lv_TSLast, lv_T905Last, lv_TA29Last)
                            If lv_ret.Length = 0 Then
                                kt001_PruefPnr_GetPersNr = True
                                Exit For
                            End If

                        End If

                    Next i
                End If
            End If
        End If

    End Function
#Disable Warning BC42105 ' Funktion gibt nicht für alle Codepfade einen Wert zurück
    ''' <summary>
    ''' Checks the loaded work step row: status "3" in TA06_Auf_Stat gives a beep and MSG0076, and
    ''' any other status gives an empty string. drta06 must be set before the call, which
    ''' PruefPnr_TA05 ensures.
    ''' </summary>
    Private Shared Function Pruef_FANr_Ag(ByVal ATA22Typ As String, ByVal ACheckGrid As Boolean) As String
#Enable Warning BC42105 ' Funktion gibt nicht für alle Codepfade einen Wert zurück

        Dim lv_Msg As String = ""

        If kt100_Var.drta06("TA06_Auf_Stat") <> "3" Then
            If ACheckGrid Then
            End If
        Else
            Beep()

            lv_Msg = "MSG0076"
        End If

        Pruef_FANr_Ag = lv_Msg

    End Function
    ''' <summary>
    ''' Prepares a booking. With an order or work step row, it moves the selection to the person's
    ''' last workplace; otherwise it makes sure a cost centre row is loaded for the workplace. AFA
    ''' is reset to 0 and _Msg2 is cleared first.
    ''' </summary>
    Public Shared Function BuAkt_Buchung(ByRef ASa As String, ByVal AScreen2 As Integer, ByVal ATA29Nr As String, _
                          ByRef AktAction As Integer, ByVal AFARueckEnd As Boolean, ByVal APlatzPerson As Boolean, _
                          ByRef ATA22Dauer As Object, ByRef AFA As Integer) As String
        Dim lv_Msg As String = ""
        Dim lv_KstNr As String = ""
        Dim lv_INNr As Long

        If Not kt100_Var.PersonRow Is Nothing Then
            lv_INNr = CLng(kt100_Var.PersonRow("T910_Nr"))
        End If

        AFA = 0                     'Result Anmeldung an Kostenstelle
        AppContext.GCLV_Msg.Put("", "_Msg2")

        If SysVar.G_Log = 11 Then
            S995Log(kt100_Var.JobId, SysVar.G_TerminalName, "BuAkt_Buchung", T905_NrSelected, kt100_Var.PersonRow, kt100_Var.drta05, kt100_Var.drta06)
        End If
        If SysVar.G_Log >= 11 Then
            to001_Msg.MsgLog("kt001_Pruef_PNr - Aktion Buchung:" & lv_INNr.ToString, "TermLog", 0)
        End If


        If Not kt100_Var.drta05 Is Nothing Or Not kt100_Var.drta06 Is Nothing Then
            'Action buchen mit drtA05 oder drTA06

            '*** lesen der aktuellen SA und Auftrag
            If DataService.T951BD1LastSa(CLng(kt100_Var.PersonRow("T910_Nr")), Now, kt100_Var.RowT951, CType(2, ktBuchung), Nothing) Then
                ' The workplace of the last booking becomes the selected workplace, and its
                ' workplace row is loaded.
                T905_NrSelected = kt100_Var.RowT951("T951_ArbIst").ToString
                kt001_T905_Read(SysVar.G_TerminalServer, T905_NrSelected, kt100_Var.WorkplaceRow)

            End If

        Else
            'Pers-Scan an TS ohne aktuelle Aktion 
            If SysVar.G_Log >= 11 Then
                to001_Msg.MsgLog("kt001_Pruef_PNr - Action else:" & lv_INNr.ToString, "TermLog", 0)
            End If

            ' When both the cost centre and the workplace rows are loaded, the cost centre number
            ' is taken as it is.
            If Not kt100_Var.CostCentreRow Is Nothing And Not kt100_Var.WorkplaceRow Is Nothing Then
                lv_KstNr = kt100_Var.CostCentreRow("T904_Nr")

            Else
                ' Without a network the cost centre is not looked up and CostCentreRow keeps its
                ' value. With a network, CostCentreRow is loaded from the workplace row's
                ' T905_KstNr only when it is missing.
                If SysVar.G_NetworkExist Then
                    ' The branch above already handled the case with both rows, so this test
                    ' passes only with a workplace row; for example, a workplace row, no cost
                    ' centre and a network lead to T904Get on T905_KstNr.
                    If Not kt100_Var.CostCentreRow Is Nothing Or Not kt100_Var.WorkplaceRow Is Nothing Then
                        If Not kt100_Var.WorkplaceRow Is Nothing Then
                            If kt100_Var.CostCentreRow Is Nothing Then
                                kt100_Var.CostCentreRow = DataService.T904Get(kt100_Var.WorkplaceRow("T905_KstNr"))
                                If Not kt100_Var.CostCentreRow Is Nothing Then

                                    lv_KstNr = kt100_Var.CostCentreRow("T904_Nr")
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        End If


        If lv_Msg.Length > 0 Then

        End If

        BuAkt_Buchung = lv_Msg

    End Function


End Class
