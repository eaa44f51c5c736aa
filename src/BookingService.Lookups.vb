' Holds the shared lookup and booking helpers of BookingService that a terminal uses around
' production order operations and attendance bookings. Most read methods build a call to a
' ksmaster table-valued function as SQL text, run it through SBSTools.SqlAccess.GetDataSql and
' take the first row, or Nothing when there is none. Most string values are quoted with SqlText.
' Several methods store their result in shared kt100_Var fields (drta05, drta06, WorkplaceRow,
' RowT951) instead of returning it, so callers read those fields after the call. TA05Read only
' loads from the service once drta06 is set, for example by TA06Read, TA06ReadPlatz or
' TA06ReadArbGrNr. When not running in terminal-server mode, the workplace and terminal-group
' lists come from local XML files that are cached on first use.
Imports System.IO
Imports SBSTools.SysVar
Imports to001_Msg

Partial Public Class BookingService

    ''' <summary>
    ''' Builds one exec statement for kspr_TA55BuchAgV1 with positional arguments, runs it with
    ''' SQLDirect, then writes a semicolon-separated record to the TermLogFA log. The arguments must
    ''' stay in the procedure's parameter order, because inserting or dropping one shifts every
    ''' later value. APersNr is sent twice: once after the place and again after the terminal name.
    ''' </summary>
    Public Shared Sub TA06BuchTA55Menge_TA56(ByVal AdrTA06 As DataRow, ByRef AClDetails As Collection, ByVal AAufStat As String,
                                             ByVal ADatumTS As DateTime, ByVal AEndeTS As DateTime, ByVal APlatzIst As String,
                                             ByRef APersNr As Long, ByVal AMengeGut As Double, ByVal AMengeAus As Double, ByVal ATE As Double,
                                             ByVal ATRMan As Double, ByVal ATA11Nr As String, ByVal ACharge As String, ByVal AVal1 As Double,
                                             ByVal AVal2 As Double, ByVal AVal3 As Double, ByVal AVal4 As Double, ByVal AVal5 As Double, ByVal AScanFA As Integer)
        Dim LSQL As String
        Dim LDatumTS As String
        Dim LEndeTS As String
        Dim LDatumTsOut As String
        Dim LMengeId As Long = 0
        Dim LBemerkung As String

        If G_Log >= 11 Then
            MsgLog("TA06BuchTA55Menge - kspr_TA55BuchAg", "TermLog", 0)
        End If

        ' Three texts are formatted: the booking time in format 3 for the first timestamp argument
        ' and the log, the same time in format 5 for the later timestamp argument, and the end
        ' time in format 3.
        LDatumTsOut = SBSTools.DateFormatter.GetDate(3, ADatumTS, G_SepDate, G_SepTime, True)
        LDatumTS = SBSTools.DateFormatter.GetDate(5, ADatumTS, G_SepDate, G_SepTime, True)
        LEndeTS = SBSTools.DateFormatter.GetDate(3, AEndeTS, G_SepDate, G_SepTime, True)

        If AClDetails IsNot Nothing Then
            ' Detail quantities are saved first and the returned id is passed as an argument. With
            ' no details the id stays 0.
            LMengeId = SBSTools.DataService.UA51_SaveMengenList(AClDetails)
        End If

        LSQL = "exec KSMaster.dbo.kspr_TA55BuchAgV1 "
        LSQL += "'" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "'"
        LSQL += ",'" & LDatumTsOut & "'"
        LSQL = LSQL + ",'" + SqlText(AdrTA06("TA06_FA_Nr")) + "'"
        LSQL = LSQL + ",'" + SqlText(AdrTA06("TA06_FA_AgNr")) + "'"
        LSQL = LSQL + ",'" + SqlText(AdrTA06("TA06_FA_Sort")) + "'"
        LSQL = LSQL + ",'" + SqlText(AdrTA06("TA06_BelegNr")) + "'"
        LSQL += ",'" & SqlText(APlatzIst) & "'"
        LSQL += "," & APersNr.ToString
        LSQL += ",''"    'PersNr2
        LSQL += ",'" & LDatumTS & "'"
        LSQL += ",'UE'" 'phase
        LSQL += ",'" & LEndeTS & "'"
        ' A Double concatenated into text uses the current culture, so a decimal comma is turned
        ' into a point for SQL. For example, 12,5 becomes 12.5 and 3 stays 3. The same conversion
        ' is applied to every numeric value below.
        LSQL += "," & Replace(AMengeGut, ",", ".")
        LSQL += "," & Replace(AMengeAus, ",", ".")
        LSQL += ",'" & SqlText(G_TerminalName) & "'"
        LSQL += "," & APersNr.ToString
        LSQL += "," & LMengeId.ToString
        LSQL += "," & Replace(ATE, ",", ".")
        LSQL += "," & Replace(ATRMan, ",", ".")
        LSQL += ",'" & SqlText(ATA11Nr) & "'"
        LSQL += ",'" & SqlText(ACharge) & "'"
        LSQL += "," & Replace(AVal1, ",", ".")
        LSQL += "," & Replace(AVal2, ",", ".")
        LSQL += "," & Replace(AVal3, ",", ".")
        LSQL += "," & Replace(AVal4, ",", ".")
        LSQL += "," & Replace(AVal5, ",", ".")
        ' Bemerkung 
        LBemerkung = ""
        LSQL += ",'" & LBemerkung & "'"
        LSQL += ",1"  'letzte Menge
        LSQL += ",'0'" 'SATZFLAG
        LSQL += ",'" & SqlText(AAufStat) & "'" 'Aufstat
        LSQL += ",'" & SqlText(SBSTools.AppContext.G_User.UserId) & "'"
        ' AScanFA goes last as a plain integer, after the user id.
        LSQL += "," & AScanFA.ToString
        If G_Log >= 11 Then
            MsgLog("TA06BuchTA55 - kspr_TA55BuchAg", "TermLog", 0)
        End If
        ' The log record below is written after this call whatever it returns.
        SBSTools.SqlAccess.SQLDirect(LSQL, "TA06BuchTA55TA56", Nothing, "", False)
        ' LSQL is reused to build the log record, which begins with a semicolon followed by the
        ' format-3 time. The values are not escaped, and quantities use ToString, so they keep the
        ' culture's decimal separator, unlike in the SQL text.
        LSQL = ";" & LDatumTsOut

        LSQL = LSQL + ";" + APersNr.ToString + ";" + APlatzIst + ";" + AdrTA06("TA06_Belegnr") +
                    ";" + AMengeGut.ToString + ";" + AMengeAus.ToString + ";" + AAufStat
        MsgLog(LSQL, "TermLogFA", 0)
        If G_Log >= 11 Then '21.08.2012
            MsgLog("TA06BuchTA56 - MSG0166", "TermLog", 0)
        End If

    End Sub


    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string and any other value into
    ''' text. Each single quote is then doubled so the value can sit inside a quoted SQL literal,
    ''' for example ab'c becomes ab''c.
    ''' </summary>
    Private Shared Function SqlText(ByVal AValue As Object) As String
        Return Convert.ToString(AValue).Replace("'", "''")
    End Function


    ''' <summary>
    ''' Calls kstf_TA51LastBookFB1 with the company, the person number and the current time in
    ''' format 3, and returns the first row. It returns Nothing when the query yields no data set,
    ''' no TA51 table or no row. No sort is applied, so which row comes first is up to the function.
    ''' </summary>
    Private Shared Function TA51LastBook(ByVal APersnr As Long) As DataRow
        Dim LdrTA51 As DataRow = Nothing
        Dim LdsPr As DataSet = Nothing
        Dim LRet As Object = Nothing
        Dim LSQL As String = ""
        Dim LTable As DataTable = Nothing
        Dim LDatumTS As String
        LDatumTS = SBSTools.DateFormatter.GetDate(3, Now, G_SepDate, G_SepTime, True)
        LSQL = "Select * from ksmaster.dbo.kstf_TA51LastBookFB1('" & SBSTools.AppContext.G_Comp.Nr & "'," & APersnr.ToString
        LSQL = LSQL & ",'" & LDatumTS & "')"
        LdsPr = SBSTools.SqlAccess.GetDataSql("TA51", LSQL, LRet, Nothing, "", Nothing)
        If LdsPr IsNot Nothing Then
            LTable = LdsPr.Tables("TA51")
            If LTable IsNot Nothing Then
                If LTable.Rows.Count > 0 Then
                    LdrTA51 = LTable.Rows(0)
                End If
            End If
        End If
        Return LdrTA51
    End Function


    ''' <summary>
    ''' The order by DatumTS desc makes the first row the newest TA55 entry for this person at this
    ''' place. The result is Nothing when there is none.
    ''' </summary>
    Private Shared Function TA55LastBook(ByVal APlatz As String, ByVal APersNr As Long) As DataRow
        Dim LdrTA55 As DataRow = Nothing
        Dim LdsPr As DataSet = Nothing
        Dim LRet As Object = Nothing
        Dim LSQL As String = ""
        Dim LTable As DataTable = Nothing

        LSQL = "Select * from KSMaster.dbo.kstf_TA55LastBookFB1('" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "'," & APersNr.ToString
        LSQL = LSQL & ",'" & SqlText(APlatz) & "')"
        LSQL = LSQL + " order by DatumTS desc"
        LdsPr = SBSTools.SqlAccess.GetDataSql("TA55", LSQL, LRet, Nothing, "", Nothing)
        If LdsPr IsNot Nothing Then
            LTable = LdsPr.Tables("TA55")
            If LTable IsNot Nothing Then
                If LTable.Rows.Count > 0 Then
                    LdrTA55 = LTable.Rows(0)
                End If
            End If
        End If
        Return LdrTA55
    End Function


    ''' <summary>
    ''' Reads the Menge column from the first row of kstf_TA55MeSumBelegNr for the document number.
    ''' The result is 0 when there is no data set, no row, or Menge is DBNull. The trace here is
    ''' written only when G_Log equals 11 exactly, not at 11 or above as elsewhere.
    ''' </summary>
    Private Shared Function GetIstMenge(ByVal ABelegNr As String) As Double
        Dim LRet As Double = 0
        Dim LSQL As String
        Dim LObj As Object = Nothing
        Dim LdsPr As DataSet = Nothing
        Dim Ltable As DataTable = Nothing
        Dim LdrTmp As DataRow = Nothing
        If G_Log = 11 Then
            S995Log(kt100_Var.JobId, G_TerminalName, "GetIstMenge", ABelegNr, Nothing)
        End If
        LSQL = "Select * from KSMaster.dbo.kstf_TA55MeSumBelegNr ( '" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "','" & SqlText(ABelegNr) & "')"
        LdsPr = SBSTools.SqlAccess.GetDataSql("TA55", LSQL, LObj, Nothing, "", Nothing)
        If LdsPr IsNot Nothing Then
            Ltable = LdsPr.Tables("TA55")
            If Ltable.Rows.Count > 0 Then
                LdrTmp = Ltable.Rows(0)
            End If
            If LdrTmp IsNot Nothing Then
                If LdrTmp("Menge") IsNot System.DBNull.Value Then   '14.11.2014
                    ' The Object value is converted implicitly to Double.
                    LRet = LdrTmp("Menge")
                End If
            End If
        End If
        Return LRet

    End Function


    ''' <summary>
    ''' Returns "" when the previous day passes the check, otherwise a message code. The day is
    ''' computed in format 5 as a Date. For one customer code, a pending status check via
    ''' T940PruefStatusFehler gives MSG0115. For all others, the last Kommen-type booking is looked
    ''' up, and its bookings for that day id are counted. An odd count such as 1 or 3 gives MSG0111,
    ''' while 0, 2 or 4 give "". If no last booking is found, the result is also "".
    ''' </summary>
    Private Shared Function T951CheckLastDay(ByVal APersNr As Long) As String
        Dim LErr As String = ""
        Dim LTagIDDtl As Date
        Dim LdrT951 As DataRow = Nothing

        LTagIDDtl = SBSTools.DateFormatter.GetDate(5, Now, G_SepDate, G_SepTime, False)

        Select Case G_KUNDENKN.ToUpper
            Case "CYDENIA"
                If SBSTools.DataService.T940PruefStatusFehler(LTagIDDtl, APersNr) Then
                    LErr = "MSG0115" '"Prüfung wird durchgeführt! Bitte Vorgang abschließen"
                End If
            Case Else
                If SBSTools.DataService.T951BD1LastSa(APersNr, LTagIDDtl, LdrT951, SBSTools.ktBuchung.Kommen, Nothing) Then
                    If SBSTools.DataService.T951BD1KGCount(APersNr, LdrT951("T951_TagId")) Mod 2 <> 0 Then
                        LErr = "MSG0111" '"Letzte Buchung vom Vortag entspricht nicht 'Kommen'"
                    End If
                End If
        End Select

        T951CheckLastDay = LErr
    End Function


    ''' <summary>
    ''' Returns one of three kinds of result that callers must tell apart: "A" or "E", the message
    ''' code MSG0065 when no last Kommen-type booking exists, or "" when the count query returns no
    ''' data set, table or row. The letter depends on the parity of active T939_PauseDyn rows for
    ''' the day of that last booking. For example, 1 row gives "A", and 0 or 2 rows give "E".
    ''' </summary>
    Private Shared Function T939CheckLastBook(ByVal APersNr As Long) As String
        Dim LBuchung As String = ""
        Dim LTagIDDtl As Date
        Dim LdrT951 As DataRow = Nothing
        Dim LCount As Integer
        Dim LSQL As String
        Dim LRet As Object = Nothing
        Dim LDs As DataSet = Nothing
        Dim LTable As DataTable = Nothing
        Dim LDr As DataRow = Nothing

        LTagIDDtl = SBSTools.DateFormatter.GetDate(3, Now, G_SepDate, G_SepTime, False)

        If SBSTools.DataService.T951BD1LastSa(APersNr, LTagIDDtl, LdrT951, SBSTools.ktBuchung.Kommen, Nothing) Then
            ' The day is taken from the found row's T951_TagId rather than from today, so a
            ' booking carried over from a previous day is counted against its own day.
            LTagIDDtl = SBSTools.DateFormatter.GetDate(5, LdrT951("T951_TagId"), G_SepDate, G_SepTime, False)
            LSQL = "Select count(*) as Cnt from T939_PauseDyn where "
            LSQL = LSQL & " T939_FirmaNr = '" & SBSTools.AppContext.G_Comp.Nr & "' "
            LSQL = LSQL + " and T939_PersNr = " + APersNr.ToString
            LSQL = LSQL + " and T939_Datum = '" & LTagIDDtl & "' "
            LSQL = LSQL + " and T939_Aktiv = 1"
            LDs = SBSTools.SqlAccess.GetDataSql("T939_PauseDyn", LSQL, LRet, Nothing, "", Nothing)
            If LDs IsNot Nothing Then
                LTable = LDs.Tables("T939_PauseDyn")
                If LTable IsNot Nothing Then
                    If LTable.Rows.Count > 0 Then
                        LDr = LTable.Rows(0)
                        LCount = LDr("Cnt")
                        If LCount Mod 2 <> 0 Then
                            LBuchung = "A"
                        Else
                            LBuchung = "E"
                        End If
                    End If
                End If
            End If
        Else
            LBuchung = "MSG0065" '"Letzte Buchung fehlerhaft !"
        End If

        Return LBuchung
    End Function

    ''' <summary>
    ''' Returns "" when the person may book, otherwise a message code. It starts from MSG0065 and
    ''' only clears it in the cases checked at the end. The person number and home cost center come
    ''' from TerminalRow; without it the person number is 0. The ByRef parameters hand back the last
    ''' record type, timestamp, cost center, workplace and activity for display.
    ''' </summary>
    Public Shared Function CheckKommt(ByVal ASa As String, ByVal AKst As String,
                                      ByRef ASALast As String, ByRef AKstLast As String,
                                      ByRef ATSLast As String, ByRef AT905Last As String,
                                      ByRef ATA29Last As String) As String
        CheckKommt = "MSG0065" '" letzte Buchung fehlerhaft!"
        Dim LdrT951Last As DataRow = Nothing
        Dim LTagIdDtlLast As DateTime
        Dim LTagIdLast As DateTime
        Dim LPersNr As Long = 0
        Dim LKstStamm As String = ""
        If TerminalRow IsNot Nothing Then
            LPersNr = TerminalRow("T910_Nr")
            LKstStamm = TerminalRow("T910_KST")
        End If
        ' The outputs are cleared first, so a caller never keeps values from an earlier call when
        ' no booking is found.
        ASALast = "" : AKstLast = "" : ATSLast = "" : AT905Last = "" : ATA29Last = ""

        ' The first lookup (Kommen) supplies the record type, timestamp and cost center. The
        ' second lookup (AO) can replace the cost center and adds the workplace and activity.
        ' kt100_Var.RowT951 gets the row as it stands after both lookups.
        If SBSTools.DataService.T951BD1LastSa(LPersNr, Now, LdrT951Last, SBSTools.ktBuchung.Kommen, Nothing) Then
            ASALast = LdrT951Last("T951_satzart")
            ATSLast = LdrT951Last("T951_DatumTS")
            LTagIdDtlLast = SBSTools.DateFormatter.GetDate(5, CDate(ATSLast), G_SepDate, G_SepTime, False)
            AKstLast = LdrT951Last("T951_KST")
            ' Hat letzte Buchung zu einem MA kein (T905_AO <> 1,"J") Fehler #6027687
            If SBSTools.DataService.T951BD1LastSa(LPersNr, Now, LdrT951Last, SBSTools.ktBuchung.AO, Nothing) Then
                AKstLast = LdrT951Last("T951_KST")
                AT905Last = LdrT951Last("T951_ArbIst").ToString
                ATA29Last = LdrT951Last("T951_Taetigkeit")
            End If
            kt100_Var.RowT951 = LdrT951Last
        End If
        ' Cost center precedence: a non-empty AKst wins, then the last booking's cost center, then
        ' the home cost center from TerminalRow. For example, AKst "" and no booking found gives
        ' T910_KST.
        If AKst.Length > 0 Then
            AKstLast = AKst
        End If

        If AKstLast.Length = 0 Then
            AKstLast = LKstStamm
        End If
        If ATA29Last.Length > 0 Then
            ATA29Last = ATA29Last
        End If
        If LdrT951Last IsNot Nothing Then
            ' The error can only be cleared when the last record type is "K". TimeSpan.Days
            ' truncates, so 23h59 gives 0 and 30 hours gives 1. At 0 days a K or A row clears the
            ' error. At 1 day the row's TagId must equal the day id that T951TagIdCheck derives
            ' for now, otherwise the result is MSG0066. At 2 or more days MSG0065 remains.
            If ASALast = "K" Then
                Dim LTSLastDtl As String
                Dim LTS_Last As DateTime
                Dim LDif As TimeSpan
                LTSLastDtl = SBSTools.DateFormatter.GetDate(5, LdrT951Last("T951_DatumTs"), G_SepDate, G_SepTime, True)
                LTS_Last = SBSTools.DateFormatter.GetDate(5, LdrT951Last("T951_DatumTs"), G_SepDate, G_SepTime, False)
                LDif = DateAndTime.Now.Subtract(LTS_Last)
                Select Case LDif.Days
                    Case 0
                        Select Case LdrT951Last("T951_Satzart")
                            Case "K", "A"
                                CheckKommt = ""
                        End Select
                    Case 1
                        LTagIdLast = SBSTools.DataService.T951TagIdCheck(LdrT951Last("T951_DatumTS"), LdrT951Last("T951_Satzart"), Now)
                        If LdrT951Last("T951_TagId") = LTagIdLast Then
                            Select Case LdrT951Last("T951_Satzart")
                                Case "K", "A"
                                    CheckKommt = ""
                            End Select
                        Else
                            CheckKommt = "MSG0066" '"letzte Buchung fehlerhaft!"
                        End If
                End Select
                ' This trace is written only at log level 40 or above. LTagIdLast stays at its
                ' default unless the one-day case was reached.
                If G_Log >= 40 Then
                    MsgLog("PNR_CheckKommt :" & LPersNr.ToString & " letzte SA:" & ASALast & " letzte TagId:" & LTagIdLast.ToString & " dtl:" & LTS_Last.ToString & " difdays:" & LDif.Days.ToString, "TermLog", 0)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the first row of kstf_TA56Last for the company, place and document number, or
    ''' Nothing when the query yields nothing.
    ''' </summary>
    Private Shared Function TA56Last(ByVal APlatz As String, ByVal ABelegNr As String) As DataRow
        Dim LdrTA56Last As DataRow = Nothing
        Dim LdsPr As DataSet = Nothing
        Dim LRet As Object = Nothing
        Dim LSQL As String = ""
        Dim LTable As DataTable = Nothing
        LSQL = "Select * from  ksmaster.dbo.kstf_TA56Last("
        LSQL += "'" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "'"
        LSQL = LSQL & ",'" & SqlText(APlatz) & "'"
        LSQL = LSQL & ",'" & SqlText(ABelegNr) & "'"
        LSQL += ")"
        LdsPr = SBSTools.SqlAccess.GetDataSql("TA56", LSQL, LRet, Nothing, "", Nothing)
        If LdsPr IsNot Nothing Then
            LTable = LdsPr.Tables("TA56")
            If LTable IsNot Nothing Then
                If LTable.Rows.Count > 0 Then
                    LdrTA56Last = LTable.Rows(0)
                End If
            End If
        End If
        Return LdrTA56Last
    End Function


    ''' <summary>
    ''' Returns "" for non-numeric input, when no network is available, or when the text has 10 or
    ''' more characters. Otherwise CInt converts the number and T957Get supplies the text. Limiting
    ''' the text to 9 characters keeps values such as 999999999 inside the Integer range.
    ''' </summary>
    Private Shared Function T957_Read(ByVal APersNr As String) As String
        T957_Read = ""
        If Not IsNumeric(APersNr) Then
            Return ""
        End If
        If G_NetworkExist Then
            If APersNr.Length < 10 Then
                Dim LPersnr As Long = CInt(APersNr)
                T957_Read = SBSTools.DataService.T957Get(LPersnr)
            End If
        End If
    End Function
    ''' <summary>
    ''' The found row goes to kt100_Var.WorkplaceRow. In local mode, a number that is not found
    ''' leaves it unchanged.
    ''' </summary>
    Public Shared Sub T905Read(ByVal AT905Nr As String)
        ' G_TerminalServer decides between the cached local file and the server lookup. The
        ' Boolean result is not used here.
        kt001_T905_Read(G_TerminalServer, AT905Nr, kt100_Var.WorkplaceRow)
    End Sub
    ''' <summary>
    ''' Returns True when the workplace number is found. In local mode the cached table is scanned
    ''' row by row and the first row whose T905_Nr equals the text wins. In server mode Adr_T905 is
    ''' always overwritten with the service result, so a miss sets the caller's row to Nothing.
    ''' </summary>
    Private Shared Function kt001_T905_Read(ByVal ATerminalServer As Boolean, ByVal AT905_Nr As String,
                                     ByRef Adr_T905 As DataRow) As Boolean
        kt001_T905_Read = False
        Dim LdrT905 As DataRow = Nothing
        Dim LiT905 As Integer
        If Not ATerminalServer Then
            ' T905.xml is read only once and cached in WorkplaceTable, so later changes to the file
            ' are not seen until the cache is cleared.
            If kt100_Var.WorkplaceTable Is Nothing Then
                Dim LdsTmp As DataSet = New DataSet
                ' The file stream is only used to locate the file. It is closed before ReadXml
                ' opens the file again by name. When no stream comes back, the cache stays Nothing
                ' and the next call tries again.
                Dim LFile As FileStream = to001_GetFile("T905.xml", Gs_DATAPATH, False)
                If LFile IsNot Nothing Then
                    LFile.Close()
                    LdsTmp.ReadXml(LFile.Name)
                    ' If the XML has no table named T905_ArbMasch, the Tables indexer returns
                    ' Nothing and the loop below is skipped.
                    kt100_Var.WorkplaceTable = LdsTmp.Tables("T905_ArbMasch")
                End If
            End If
            If kt100_Var.WorkplaceTable IsNot Nothing Then
                For LiT905 = 0 To kt100_Var.WorkplaceTable.Rows.Count - 1
                    LdrT905 = kt100_Var.WorkplaceTable.Rows(LiT905)
                    If LdrT905("T905_Nr") = AT905_Nr Then
                        '12.12.2014. gefunden
                        Adr_T905 = LdrT905
                        kt001_T905_Read = True
                        Exit For
                    End If
                Next
            End If
        Else
            Adr_T905 = SBSTools.DataService.T905Terminal(AT905_Nr, Nothing, Nothing)
            If Adr_T905 IsNot Nothing Then
                kt001_T905_Read = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Ensures kt100_Var.drta05 holds the order header. It is loaded from the service only when
    ''' drta05 is empty and drta06 is set, and an existing drta05 is kept as it is. If drta05 is set
    ''' afterwards, the result is True. Otherwise a row may be created through CreateTA05TA06, for
    ''' one customer code only when AFANr has exactly 16 characters, and for all others when the
    ''' workplace has T905_CreateFA = 1. On these creation paths the result stays False, so callers
    ''' must check drta05 itself.
    ''' </summary>
    Public Shared Function TA05Read(ByVal AFANr As String, ByVal AKundenKn As String) As Boolean
        TA05Read = False
        If kt100_Var.drta05 Is Nothing And
           kt100_Var.drta06 IsNot Nothing Then
            kt100_Var.drta05 = SBSTools.DataService.TA05Get(AFANr, Nothing)
        End If
        If kt100_Var.drta05 IsNot Nothing Then
            Return True
        End If
        Select Case AKundenKn.ToUpper
            Case "WELNONIX"
                If AFANr.Length = 16 Then
                    kt100_Var.drta05 = CreateTA05TA06(AFANr, "")
                End If
            Case Else
                If kt100_Var.WorkplaceRow IsNot Nothing Then
                    If kt100_Var.WorkplaceRow("T905_CreateFA") = 1 Then
                        kt100_Var.drta05 = CreateTA05TA06(AFANr, "")
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Splits the order number into positional parts, runs the import, then reads the new header
    ''' back with TA05Get. For example, 1234567890123456 gives VorgNr 123456 (characters 1-6), VaAr
    ''' 789012 (7-12), SuTyp 34 (13-14) and AufNr 56 (15-16).
    ''' </summary>
    Private Shared Function CreateTA05TA06(ByVal AFANr As String, ByVal APlatzIst As String) As DataRow
        CreateTA05TA06 = Nothing
        Dim LVorgNr, LVaAr, LSuTyp, LAufNr As String

        LSuTyp = Mid(Right(AFANr, 4), 1, 2)
        LAufNr = Right(AFANr, 2)
        LVorgNr = Mid(AFANr, 1, 6)
        LVaAr = Mid(AFANr, 7, 6)
        CLA_SCHL_FA_Meldetix.ImportTA("", "AUTOX", "", LSuTyp, "", LVorgNr, LVaAr, LAufNr, "0", "0", "0")
        CreateTA05TA06 = SBSTools.DataService.TA05Get(AFANr, Nothing)
    End Function

    ''' <summary>
    ''' Always overwrites kt100_Var.drta06, including with Nothing on a miss, and returns True only
    ''' when a row was found.
    ''' </summary>
    Public Shared Function TA06Read(ByVal ABelegNr As String) As Boolean
        TA06Read = False
        kt100_Var.drta06 = SBSTools.DataService.TA06Get(ABelegNr, Nothing)
        If kt100_Var.drta06 IsNot Nothing Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns 1 and stores the first row of kstf_TA06Platz in kt100_Var.drta06. It returns 0 and
    ''' leaves drta06 unchanged when nothing is found. The table and data set are disposed after the
    ''' row is taken, and the row stays referenced by drta06.
    ''' </summary>
    Public Shared Function TA06ReadPlatz(ByVal ABelegNr As String, ByVal APlatz As String) As Integer
        TA06ReadPlatz = 0
        Dim LSQL As String
        Dim LRet As Object = Nothing
        Dim LTable As DataTable = Nothing
        Dim LDs As DataSet = Nothing

        LSQL = "Select * from ksmaster.dbo.kstf_TA06Platz("
        LSQL += "'" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "'"
        LSQL = LSQL & ",'" & SqlText(APlatz) & "'"
        LSQL = LSQL & ",'" & SqlText(ABelegNr) & "'"
        LSQL += ")"
        LDs = SBSTools.SqlAccess.GetDataSql("TA06_FAD1", LSQL, LRet, Nothing, "", Nothing)
        If LDs IsNot Nothing Then
            LTable = LDs.Tables("TA06_FAD1")
            If LTable IsNot Nothing Then
                If LTable.Rows.Count > 0 Then
                    kt100_Var.drta06 = LTable.Rows(0)
                    TA06ReadPlatz = 1
                End If
                LTable.Dispose()
            End If
            LDs.Dispose()
        End If
        LTable = Nothing
        LDs = Nothing
    End Function
    ''' <summary>
    ''' Tries three lookups in turn and stops at the first hit: by work group (kstf_TA06FAArbGrNr),
    ''' by place (kstf_TA06FAPlatz), then through kstf_TA06T909. The first two sort by TA06_Auf_Stat
    ''' and then TA06_FA_Sort, so the row with the lowest status and then the lowest sort key is
    ''' taken. Returns 1 when drta06 was set, else 0 with drta06 unchanged.
    ''' </summary>
    Public Shared Function TA06ReadArbGrNr(ByVal AFANr As String, ByVal APlatzIst As String) As Integer
        TA06ReadArbGrNr = 0
        Dim LSQL As String
        Dim LRet As Object = Nothing
        Dim LTable As DataTable = Nothing
        Dim LDs As DataSet = Nothing

        LSQL = ""

        LSQL = LSQL & " select * from ksmaster.dbo.kstf_TA06FAArbGrNr ("
        LSQL = LSQL & "'" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "' "
        LSQL = LSQL & ",'" & SqlText(AFANr) & "'"
        LSQL = LSQL & ",'" & SqlText(APlatzIst) & "' )"
        LSQL = LSQL & " order by TA06_Auf_Stat,TA06_FA_Sort "
        LDs = SBSTools.SqlAccess.GetDataSql("TA06_FAD1", LSQL, LRet, Nothing, "", Nothing)
        If LDs IsNot Nothing Then
            LTable = LDs.Tables("TA06_FAD1")
            If LTable IsNot Nothing Then
                If LTable.Rows.Count > 0 Then
                    kt100_Var.drta06 = LTable.Rows(0)
                    TA06ReadArbGrNr = 1
                End If
                LTable.Dispose()
            End If
            LDs.Dispose()
        End If
        ' The fallback runs only when the work-group lookup found no row.
        If TA06ReadArbGrNr = 0 Then
            LSQL = " select * from ksmaster.dbo.kstf_TA06FAPlatz ("
            LSQL = LSQL & "'" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "' "
            LSQL = LSQL & ",'" & SqlText(AFANr) & "'"
            LSQL = LSQL & ",'" & SqlText(APlatzIst) & "' )"
            LSQL = LSQL & " order by TA06_Auf_Stat,TA06_FA_Sort "
            LDs = SBSTools.SqlAccess.GetDataSql("TA06_FAD1", LSQL, LRet, Nothing, "", Nothing)
            If LDs IsNot Nothing Then
                LTable = LDs.Tables("TA06_FAD1")
                If LTable IsNot Nothing Then
                    If LTable.Rows.Count > 0 Then
                        kt100_Var.drta06 = LTable.Rows(0)
                        TA06ReadArbGrNr = 1
                    End If
                    LTable.Dispose()
                End If
                LDs.Dispose()
            End If
        End If
        If TA06ReadArbGrNr = 0 Then
            LSQL = "Select * from ksmaster.dbo.kstf_TA06T909("
            LSQL = LSQL & "'" & SqlText(SBSTools.AppContext.G_Comp.Nr) & "'"
            LSQL = LSQL & ",'" & SqlText(APlatzIst) & "'"
            ' This function takes the place before the order number, the reverse of the two
            ' lookups above.
            LSQL = LSQL & ",'" & SqlText(AFANr) & "')"
            LDs = SBSTools.SqlAccess.GetDataSql("TA06_FAD1", LSQL, LRet, Nothing, "", Nothing)
            If LDs IsNot Nothing Then
                LTable = LDs.Tables("TA06_FAD1")
                If LTable IsNot Nothing Then
                    If LTable.Rows.Count > 0 Then
                        kt100_Var.drta06 = LTable.Rows(0)
                        TA06ReadArbGrNr = 1
                    End If
                    LTable.Dispose()
                End If
                LDs.Dispose()
            End If
        End If
        LTable = Nothing
        LDs = Nothing
    End Function
    ''' <summary>
    ''' Returns True when the terminal row has no group, either DBNull or blank. Otherwise it
    ''' returns True only when a group entry pairs that group number with this TerminalNr. In local
    ''' mode S993.xml is cached in kt100_Var.TerminalGroupTable. In server mode S993Get answers
    ''' directly. Exactly one of the two branches below runs.
    ''' </summary>
    Public Shared Function S993_Check(ByVal ATerminalServer As Boolean, ByRef Adr_T910 As DataRow) As Boolean
        S993_Check = False
        If Adr_T910("T910_TerminalGrp") Is DBNull.Value Then
            Return True
        ElseIf Trim(Adr_T910("T910_TerminalGrp")).Length = 0 Then
            Return True
        End If
        Dim LdrS993 As DataRow = Nothing
        Dim iS993 As Integer
        If Not ATerminalServer Then
            If kt100_Var.TerminalGroupTable Is Nothing Then
                Dim LdsTmp As DataSet = New DataSet
                Dim LFile As FileStream = to001_GetFile("S993.xml", Gs_DATAPATH, False)
                If LFile IsNot Nothing Then
                    LFile.Close()
                    ' A read error is logged. TerminalGroupTable then stays Nothing, the result is
                    ' False, and the file is tried again on the next call.
                    Try
                        LdsTmp.ReadXml(LFile.Name)
                        kt100_Var.TerminalGroupTable = LdsTmp.Tables("S993_TerminalGroups")
                    Catch ex As Exception  '15.12.2014
                        MsgLog("S993_Check S993.xml Error " & ex.Message, "TermLog", 0)
                    End Try

                End If
            End If
            If kt100_Var.TerminalGroupTable IsNot Nothing Then
                For iS993 = 0 To kt100_Var.TerminalGroupTable.Rows.Count - 1
                    LdrS993 = kt100_Var.TerminalGroupTable.Rows(iS993)
                    ' The group number and the terminal must match on the same row, so a group can
                    ' list several terminals as separate rows, and the first matching row ends the
                    ' scan.
                    If LdrS993("S993_Nr") = Adr_T910("T910_TerminalGrp") Then
                        If LdrS993("S993_Terminal") = TerminalNr Then
                            S993_Check = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        If ATerminalServer Then
            ' A non-Nothing row means this terminal belongs to the group. A Nothing row leaves the
            ' result False.
            LdrS993 = SBSTools.DataService.S993Get(Adr_T910("T910_TerminalGrp"), TerminalNr)
            If LdrS993 IsNot Nothing Then
                S993_Check = True
            End If
        End If
    End Function
End Class
