' Prepares and writes terminal clock bookings for the person held in the shared PersonRow, then
' builds the screen messages and clears the shared state. PNR_Buch works out the booking day, cost
' centre and workplace and may refuse a repeat that comes too soon. PNR_Buch3 then writes the
' record with its resolved time type, and PNR_Buch4Clear fills the messages and empties PersonRow,
' WorkplaceRow, CostCentreRow, drta05 and drta06. The order helpers check and close running orders
' through ksmaster functions and procedures, and EndTA51GKCheck leaves the order it finds in
' drFABuch. Because the methods read shared rows that PNR_Buch4Clear clears, that clearing has to
' come after they are done.
Imports SBSTools
Imports SBSTools.SysVar
Imports SBSTools.SqlAccess
Imports SBSTools.DataService
Imports SBSTools.DateFormatter
Imports SBSTools.AppContext

Imports kt002_persnr.kt100_Var

Partial Public Class BookingService


    ''' <summary>
    ''' Returns "" to allow the booking, or "MSG0120" when a K or G follows the last booking within
    ''' the configured seconds. The ByRef arguments come back adjusted: ATagid as the booking day,
    ''' AKst and APlatz as cost centre and workplace, and AKstK as the person's T910_KstK mode; ASa
    ''' may change from K to A.
    ''' </summary>
    Public Shared Function PNR_Buch(ByRef ASa As String, ByRef AKst As String, AT905Nr As String, ATA29Nr As String,
                         ByRef APlatz As String, ByRef ATagid As String, ByRef AKstK As Integer) As String
        PNR_Buch = ""
        Dim lDrT951 As DataRow = Nothing
        Dim lKst As String = ""
        Dim lsekok As Integer = 0
        Dim secDiff As TimeSpan
        Dim lPersNr As Int64
        If Not PersonRow Is Nothing Then
            lPersNr = PersonRow("T910_Nr")
        End If
        ' AKstK is only read from the person row inside the network branch, so offline bookings
        ' always use mode 0 and the person's defaults.
        AKstK = 0

        ' Nothing becomes "" so the later .Length checks on AKst and AT905Nr cannot throw.
        If AKst Is Nothing Then
            AKst = ""
        End If
        If AT905Nr Is Nothing Then
            AT905Nr = ""
        End If

        '---------------------------------------
        If G_Log = 11 Then
            S995Log(JobId, G_TerminalName, "PNR_Buch", "PersNr:" + lPersNr.ToString, PersonRow, Nothing, Nothing)
        End If
        '---------------------------------------
        '20.04.16 NEU: immer Buchen mit der Tagid (change date if necessary)
        ATagid = T951TagIdCalc(Now)
        '--------------------------------
        If G_Log >= 40 Then
            to001_Msg.MsgLog("PNR_Buch :" + lPersNr.ToString + " SA:" + ASa + " T904:" + AKst + " T905:" + AT905Nr, "TermLog", 0)
        End If
        '--------------------------------
        If G_NetworkExist Then
            '17.04.15 nur bei Network !! Jobzeit kann unterschiedlich sein !!
            '---------------------------------------------
            '---Tagid bestimmen
            Dim lconfValue As String
            lconfValue = "0"
            ' PersonRow must be set here; a DBNull or non-numeric T910_KstK leaves the mode at 0.
            If Not PersonRow("T910_KstK") Is DBNull.Value Then
                lconfValue = PersonRow("T910_KstK")
            End If
            AKstK = 0
            If IsNumeric(lconfValue) Then
                AKstK = CInt(lconfValue)
            End If
            '---------------------------------------
            If T951BD1LastSa(lPersNr, Now, lDrT951, ktBuchung.ball, Nothing) Then
                Dim ltagid As String
                ltagid = T951GetTagId(lDrT951, Now, ASa)
                ' Characters 1–2, 4–5 and 7–10 of the day id are passed to SetDate as the three
                ' date parts, so the id must use two-digit, two-digit and four-digit parts with
                ' single separators.
                ATagid = DateFormatter.SetDate(Mid(ltagid, 1, 2), Mid(ltagid, 4, 2), Mid(ltagid, 7, 4), SysVar.G_SepDate, SysVar.G_SepTime, False)
                '----------------------------------------------------
                If G_Log >= 40 Then
                    to001_Msg.MsgLog("PNR_Buch :" + lPersNr.ToString + " SA:" + ASa + " TagId:" + ltagid, "TermLog", 0)
                End If
                '----------------------------------------------------
                '---achtung nur bei G oder K 20.04.2016
                '---Pruefung TA29 des letzen Satzes im Verhaeltniss zu den aktuellen !!
                If ASa = "K" Or ASa = "G" Then
                    lconfValue = clv_TrmParams.GetValue("X998_BOOKPNRDIST")
                    lsekok = 0
                    If IsNumeric(lconfValue) Then
                        lsekok = CInt(lconfValue)
                    End If
                    ' A setting of -1 or lower turns the check off, and a missing or non-numeric
                    ' setting gives 0. Example: a setting of 60 with the last booking 45 s ago
                    ' gives 45 <= 60, so the result is MSG0120; 75 s ago passes. The code only
                    ' sets the result code, and the arguments below are still adjusted.
                    If lsekok > -1 Then
                        secDiff = Now.Subtract(lDrT951("T951_DatumTS"))
                        If secDiff.TotalSeconds <= lsekok Then
                            PNR_Buch = "MSG0120"        '---- Keine Buchung registriert gefunden! innerhalb buchungsrasper 29.04.19
                        End If
                    End If
                End If

            End If

            ' Reloads lDrT951 with the last bsa booking of the resolved day, replacing the row
            ' found above, and the K branch reads this row. CDate needs ATagid in a form that the
            ' current culture parses.
            Call T951BD1LastSa(lPersNr, CDate(ATagid), lDrT951, ktBuchung.bsa, Nothing)

        End If
        '---------------------------------------------

        If ASa = "A" Then
            '-----------------------------------------------
            '---verbieten !! Anwesenheit
            If (AT905Nr.Length > 0) Then
                APlatz = AT905Nr
            End If
        End If

        ' Later rules override earlier ones for the workplace: person default, then the last
        ' booking (mode 1), then the terminal's t905nrterm (mode 3), and finally an explicit
        ' AT905Nr. The cost centre comes from the person, or from the last booking in mode 1.
        If ASa = "K" Then
            '-----------------------------------------------
            lKst = PersonRow("T910_KST")
            APlatz = PersonRow("T910_Platz")
            '---------------------------------------
            If AKstK = 1 Then
                '---Kostenstelle aus der letzen Buchung !!
                If Not lDrT951 Is Nothing Then
                    lKst = lDrT951("T951_KST")
                    If Not lDrT951("T951_ArbIst") Is DBNull.Value Then
                        APlatz = lDrT951("T951_ArbIst")
                    End If
                End If
            End If

            If AKstK = 3 And t905nrterm.Length > 0 Then
                APlatz = t905nrterm
            End If

            If AT905Nr.Length > 0 Then
                APlatz = AT905Nr
            End If
            '---------------------------------
            If AKst.Length > 0 Then
                ' A cost centre given by the caller turns the come booking into an attendance A,
                ' which the caller sees through ByRef; without one the resolved lKst is returned.
                ASa = "A"
            End If
            If (AKst.Length = 0) Then
                AKst = lKst
            End If
        End If


        ' Go bookings take cost centre and workplace from the last bgeht-type booking when the
        ' lookup yields a row, overriding anything set above.
        If ASa = "G" Then
            '----------------------------------------------------------------
            '---20.01.2020 GEHT Buchung -> Kst. laut der Gelenten Buchung
            '---diese Kst und Anw sollte die Buchung zugeweisen !!
            Call T951BD1LastSa(lPersNr, Now, lDrT951, ktBuchung.bgeht, Nothing)
            If lDrT951 IsNot Nothing Then
                AKst = lDrT951("T951_KST")
                If Not lDrT951("T951_ArbIst") Is DBNull.Value Then
                    APlatz = lDrT951("T951_ArbIst")
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns "" unless the shared gkendcheck flag is set; then it returns EndTA51GKCheck's
    ''' message key, "" or "MSG0178".
    ''' </summary>
    Public Shared Function PNR_Buch2Geht() As String
        Dim lret As String = ""
        Dim lPersNr As Int64

        If Not PersonRow Is Nothing Then
            lPersNr = PersonRow("T910_Nr")
        End If

        '---------------------------------
        If gkendcheck = True Then
            lret = EndTA51GKCheck()
        End If
        Return lret
    End Function


    ''' <summary>
    ''' Writes one booking record and always returns "". It writes only when G_NetworkExist is set
    ''' and DBCon exists and is open; otherwise it only logs.
    ''' </summary>
    Public Shared Function PNR_Buch3(ATagId As String, ASatzArt As String, AKst As String,
                               APlatz As String, ATA29Nr As String, ARueckNr As String, AMengeIst As Double) As String
        PNR_Buch3 = ""
        Dim lkommenDB As Boolean = True
        Dim litem As String = "0"
        Dim loptLog As Integer = 0
        Dim lZeitart As String = ""
        Dim lDrT905 As DataRow = Nothing
        Dim lDrT910 As DataRow = Nothing
        ' The time is taken once, so the record timestamp does not depend on how long the lookups
        ' below take.
        Dim lSybDaTime As Date = Now
        Dim lPersNr As Int64

        If Not PersonRow Is Nothing Then
            lPersNr = PersonRow("T910_Nr")
        End If

        '----------------------------------
        If G_Log = 11 Then
            S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP Start", "PersNr:" + lPersNr.ToString, Nothing, Nothing, Nothing)
        End If
        If G_Log >= 40 Then
            to001_Msg.MsgLog("kt001_T951_WriteKGP PersNr:" + lPersNr.ToString + " SA:" + ASatzArt + " AKst:" + AKst + " Platz:" + APlatz + " Taetigkeit:" + ATA29Nr, "TermLog", 0)
        End If
        '---------------------------------
        lkommenDB = G_NetworkExist
        If DBCon Is Nothing Then
            lkommenDB = False
        Else
            If DBCon.State <> ConnectionState.Open Then
                lkommenDB = False
            End If
        End If
        If lkommenDB Then
            '---Netzwerkverbundung noch vorhanden
            '---------------------------------
            If G_Log = 11 Then
                S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP T905_Read", lPersNr.ToString, Nothing, Nothing, Nothing)
            End If
            ' The first time-type candidate combines the workplace's T905_TA25Kn with the person's
            ' T910_Entlohnung, read fresh through T910Read into PersonTable.
            If kt001_T905_Read(G_TerminalServer, APlatz, lDrT905) Then
                If Not lDrT905("T905_TA25Kn") Is DBNull.Value Then
                    If lDrT905("T905_TA25Kn").length > 0 Then
                        If G_Log = 11 Then
                            S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP T910_Read", lPersNr.ToString, Nothing, Nothing, Nothing)
                        End If
                        If T910Read(G_TerminalServer, False, lPersNr, PersonTable, lDrT910) Then
                            lZeitart = TA25Get(lDrT905("T905_TA25Kn"), lDrT910("T910_Entlohnung"))
                        End If
                    End If
                End If
            End If
            ' A given activity overrides the workplace time type, and an empty result falls back
            ' to the T900 value "ZeitartArbeit". ATA29Nr must not be Nothing here.
            If ATA29Nr.Length > 0 Then
                lZeitart = TA29GetZeitart(ATA29Nr)
            End If
            If lZeitart.Length = 0 Then
                lZeitart = T900GetValue("ZeitartArbeit")
            End If
            ' A X998_WRITELOG value of 1 only adds a trace entry when G_Log is 11; it does not
            ' change what is written.
            If Not clv_TrmParams.GetValue("X998_WRITELOG") Is Nothing Then
                litem = clv_TrmParams.GetValue("X998_WRITELOG")
                If IsNumeric(litem) Then
                    loptLog = CInt(litem)
                End If
            End If
            '---Log
            If loptLog = 1 Then
                If G_Log = 11 Then
                    S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP T950_WriteTextFile", lPersNr.ToString, Nothing, Nothing, Nothing)
                End If
            End If
            ' Record types starting with Z go to T939Insert with only time, day, person and type.
            ' All others go to T951BD1InsertN with cost centre, workplace, quantity and time type.
            If Mid(ASatzArt, 1, 1) = "Z" Then
                '-----------------------------
                T939Insert(lSybDaTime, CDate(ATagId), lPersNr, ASatzArt, "", Nothing)
            Else
                If G_Log = 11 Then
                    S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP T951Insert", lPersNr.ToString, Nothing, Nothing, Nothing)
                End If

                T951BD1InsertN(lSybDaTime, CDate(ATagId), lPersNr, ASatzArt, AKst, APlatz, ARueckNr, AMengeIst, lZeitart, "", "UE", ATA29Nr, 0, "")
            End If
        Else

            '---Log
            If G_Log = 11 Then
                S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP T950_WriteTextFile", lPersNr.ToString, Nothing, Nothing, Nothing)
            End If
        End If
        '----------------------------------
        If G_Log = 11 Then
            S995Log(JobId, G_TerminalName, "kt001_T951_WriteKGP Ende", "PersNr:" + lPersNr.ToString, Nothing, Nothing, Nothing)
        End If

    End Function
    ''' <summary>
    ''' Only ktacAdmin, ktacBuchung, ktacTA06FA and ktacTA06GK with ADlgPos above 0, and
    ''' ktacTA06END, return True; ktacIgnore and any other action return False and change nothing.
    ''' </summary>
    Public Shared Function PNR_Buch4Clear(ADlgPos As Integer, AScanValue As String, ASA As String, AT905Nr As String,
                                  ByRef AktAction As Integer, AGKEnd As Boolean, ByRef AActiveFkt1 As String,
                                  ByRef AMsgFkt As String, ByRef AMsgBuch As String,
                                  ByRef AMsgZeit As String, ByRef AMsgPers As String) As Boolean
        ' lSa is a copy, so the Z branch can rewrite the displayed type without changing ASA,
        ' which the later checks still use.
        PNR_Buch4Clear = False
        Dim lLastBuchung As String = ""
        Dim lLastGK As String = ""
        Dim lSa As String = ASA
        '---------------------------------

        If G_Log = 11 Then
            to001_Msg.MsgLog("kt001_Pruef_PNr - Speicher bereinigen:" + AScanValue, "TermLog", 0)
        End If
        If G_Log = 11 Then
            S995Log(JobId, G_TerminalName, "Pruef_PNr_ClearMem", AActiveFkt1 + " " + AktAction.ToString + " " + T905_NrSelected, PersonRow, Nothing, Nothing)
        End If
        Select Case AktAction
            Case ktAction.ktacAdmin, ktAction.ktacBuchung, ktAction.ktacTA06FA, ktAction.ktacTA06GK
                '---Terminal Msg loeschen
                ' - ADlgPos > 0 ----------------------
                If ADlgPos > 0 Then
                    '-----------------------------
                    If ASA = "K" And G_NetworkExist Then
                        ' A message key found here for a K booking keeps _Msg1 from being cleared,
                        ' and its text is appended to AMsgPers.
                        lLastGK = T951CheckLastDay(PersonRow("T910_Nr"))
                    End If
                    '--- 20.05.2013 sa"Z%"
                    If Mid(ASA, 1, 1) = "Z" And G_NetworkExist Then
                        lLastBuchung = T939CheckLastBook(PersonRow("T910_Nr"))
                        If Len(lLastBuchung) > 2 Then
                            lLastGK = lLastBuchung
                            lSa = ""                        '---wird nicht verarbeitet !!! 15.02.12
                            lLastBuchung = ""
                        End If
                        lSa += lLastBuchung
                    End If
                    '---------------------------------------
                    '----------lMsg..... löschen
                    Call GCLV_Msg.Put("", "_Msg2")
                    Call GCLV_Msg.Put("", "_Msg3")
                    If lLastGK.Length = 0 Then
                        Call GCLV_Msg.Put("", "_Msg1")
                    End If
                    lLastBuchung = ""

                    ' _Msg1 receives the raw type code before it is translated below. For G, the
                    ' workplace number, description and MSG0175 text are not added.
                    If lSa.Length > 0 Then
                        '-----------------------------------------
                        Call GCLV_Msg.Put(lSa, "_Msg1")
                        If lSa <> "G" Then
                            '---------------------------------------
                            '--- 28.10.12 der Namen von Arbeitsplatz
                            WorkplaceRow = T905Terminal(AT905Nr, Nothing, Nothing)
                            Call GCLV_Msg.Put(AT905Nr, "_Msg2")
                            If Not WorkplaceRow Is Nothing Then
                                Call GCLV_Msg.Put(WorkplaceRow("T905_Bez").ToString, "_Msg3")
                            End If
                            lLastBuchung = GetText(Gs_LANG, "MSGSYS", "MSG0175", XmlConfigS903, Nothing, "")
                            '---------------------------------------
                        End If
                        ' The translation key is built from the upper-cased type, for example "k"
                        ' becomes SA_K.
                        lSa = GetText(Gs_LANG, "SYSTEM", "SA_" + lSa.ToUpper, XmlConfigS903, Nothing, "")
                    End If
                    lLastBuchung = ParseVar(lLastBuchung, GCL_Vars)

                    ' The message is built here, before PersonRow is cleared further down; moving
                    ' the clearing above this line would make these reads fail.
                    AMsgBuch = PersonRow("T910_Name") + ", " + PersonRow("T910_Vorname") + " " + lSa + " " + lLastBuchung
                    AMsgZeit = GetDate(16, Now, G_SepDate, G_SepTime, True)
                    ' AMsgPers is replaced only when no order rows are held; otherwise the
                    ' caller's text is kept and only extended.
                    If drta05 Is Nothing And drta06 Is Nothing Then
                        If Not PersonRow Is Nothing Then
                            AMsgPers = T957_Read(PersonRow("T910_Nr"))
                        End If
                    End If
                    If lLastGK.Length > 0 Then
                        AMsgPers += "   " + GetText(Gs_LANG, "MSGSYS", lLastGK, XmlConfigS903, Nothing, "")
                    End If
                    AMsgPers = ParseVar(AMsgPers, GCL_Vars)
                    '---------------------------------
                    drta05 = Nothing
                    drta06 = Nothing
                    WorkplaceRow = Nothing
                    CostCentreRow = Nothing
                    PersonRow = Nothing
                    AActiveFkt1 = ""
                    PNR_Buch4Clear = True
                End If
                ' This runs for all four actions even when ADlgPos is 0 or less, in which case the
                ' function still returns False.
                clv_FktParams.Clear()
                '----------------exit ------------------------
            Case ktAction.ktacTA06END
                AMsgFkt = ""
                ' The result is True even when AGKEnd is False; then only AMsgFkt is cleared.
                If AGKEnd = True Then
                    ' PersonRow must be set when AGKEnd is True.
                    AMsgBuch = PersonRow("T910_Name") + ", " + PersonRow("T910_Vorname") + " GK-Auftrag beendet "
                    AMsgZeit = GetDate(16, Now, G_SepDate, G_SepTime, True)
                End If
                PNR_Buch4Clear = True
            Case ktAction.ktacIgnore
        End Select

        '---------------------------------
        If G_Log >= 11 Then
            to001_Msg.MsgLog("kt001_Pruef_PNr - End:" + AScanValue, "TermLog", 0)
        End If
        If G_Log >= 11 Then
            ' PersonRow may already be Nothing here after the clearing above.
            S995Log(JobId, G_TerminalName, "Pruef_PNr_End", T905_NrSelected, PersonRow, Nothing, Nothing)
        End If

    End Function

    ''' <summary>
    ''' Returns "MSG0178" when the workplace of the person's last bgeht booking has a running order
    ''' (status 10 or 11) other than the one selected in drta06, and "" otherwise. Example: selected
    ''' BelegNr "A1" with running "A2" gives MSG0178, and "A1" against "A1" gives "".
    ''' </summary>
    Public Shared Function EndTA51GKCheck() As String
        EndTA51GKCheck = ""
        Dim ldrT951 As DataRow = Nothing
        Dim lInsert As Boolean = False
        Dim lGKNrSelect As String = ""

        ' Reset first so no row from an earlier person stays; the row found below is left in
        ' drFABuch for callers.
        drFABuch = Nothing

        Dim lPersNr As Int64
        If Not PersonRow Is Nothing Then
            lPersNr = PersonRow("T910_Nr")
        End If

        '---Letzte Buchung ueberpruefen falls diese Auftrag ist ist dieser zu beenden!
        If Not drta06 Is Nothing Then
            lGKNrSelect = drta06("TA06_BelegNr")
        End If
        If T951BD1LastSa(lPersNr, Now, ldrT951, ktBuchung.bgeht, Nothing) Then

            ' ToString turns a DBNull workplace into "" before it is passed to the order lookup.
            drFABuch = PNR_TA_LastFARunGK(lPersNr, ldrT951("T951_ArbIst").ToString)

            If Not drFABuch Is Nothing Then
                If drFABuch("AufStat") = "10" Or drFABuch("AufStat") = "11" Then
                    ' With no selected order, any running order on that workplace triggers the
                    ' message.
                    If lGKNrSelect.Length > 0 Then
                        If lGKNrSelect <> drFABuch("BelegNr") Then
                            lInsert = True
                        End If
                    Else
                        lInsert = True
                    End If
                End If
            End If
        End If
        '---------------------------------------
        If lInsert = False Then Return EndTA51GKCheck

        Return "MSG0178"

    End Function

    ''' <summary>
    ''' Closes the group order through a stored procedure; a missing PersonRow or WorkplaceRow sends
    ''' person 0 or an empty workplace.
    ''' </summary>
    Public Shared Sub EndTA51GKSave()
        Dim lCMD As String = ""
        Dim lDatum As String
        Dim lPersnr As Int64
        Dim lt905nr As String = ""
        If Not PersonRow Is Nothing Then
            lPersnr = PersonRow("T910_Nr")
        End If
        If Not WorkplaceRow Is Nothing Then
            lt905nr = WorkplaceRow("T905_Nr")
        End If
        lDatum = GetDate(3, Now, G_SepDate, G_SepTime, True)

        lCMD = "exec ksmaster.dbo.kspr_TA51UpdateFAEndGKFB1"   ' 09.03.2018 FB1-Variante
        ' Doubling single quotes keeps each text value inside its SQL string literal; the numeric
        ' person number is inserted without quotes.
        lCMD += " '" + Replace(G_Comp.Nr, "'", "''") + "'"
        lCMD += ",'" + lDatum + "'"
        lCMD += "," + lPersnr.ToString
        lCMD += ",'" + Replace(lt905nr, "'", "''") + "'"
        lCMD += ",'" + Replace(Gs_User, "'", "''") + "'"
        lCMD += ",'" + Replace(G_HostName, "'", "''") + "'"
        SQLDirect(lCMD, "", Nothing, "", False)

    End Sub

    ''' <summary>
    ''' Appends the workplaces returned by kstf_TA51FAGKEND to AFA and puts a group workplace into
    ''' AGK; both stay unchanged when no rows come back.
    ''' </summary>
    Public Shared Sub EndTA51FACheck(ByRef AFA As String, ByRef AGK As String)
        Dim dstmp As DataSet
        Dim dttmp As DataTable
        Dim lresult As Object
        Dim lDrTA51 As DataRow

        Dim lsql As String = ""
        Dim lPersnr As Int64
        Dim lt905nr As String = ""
        If Not PersonRow Is Nothing Then
            lPersnr = PersonRow("T910_Nr")
        End If
        If Not WorkplaceRow Is Nothing Then
            lt905nr = WorkplaceRow("T905_Nr")
        End If
        lsql = "Select * from ksmaster.dbo.kstf_TA51FAGKEND("
        lsql += "'" + Replace(G_Comp.Nr, "'", "''") + "'"
        lsql += "," + lPersnr.ToString
        lsql += ",'" + Replace(lt905nr, "'", "''") + "'"
        lsql += ")"
        dstmp = GetDataSql("TA51_FAB1", lsql, lresult, Nothing, "", Nothing)
        If dstmp Is Nothing Then
            Return
        End If
        dttmp = dstmp.Tables("TA51_FAB1")
        If dttmp Is Nothing Then
            Return
        End If
        If dttmp.Rows.Count <= 0 Then
            Return
        End If

        For i As Integer = 0 To dttmp.Rows.Count - 1
            lDrTA51 = dttmp.Rows(i)
            ' Rows qualify when not type 3, or type 3 with StartAgain 1. A workplace already found
            ' as a substring of AFA is not added again; for example rows P1, P2, P1 give "P1, P2".
            If lDrTA51("TA21_Typ") <> "3" Or lDrTA51("TA21_StartAgain") = 1 Then
                If InStr(AFA, lDrTA51("TA51_Platz_Ist")) = 0 Then
                    If AFA.Length > 0 Then
                        AFA += ", "
                    End If
                    AFA += lDrTA51("TA51_Platz_Ist")
                End If
            End If
            '---Arbeitsgang#1
            If lDrTA51("TA21_Typ") = 3 Then
                AGK = lDrTA51("TA51_Platz_Ist")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Closes the person's orders through a different procedure than EndTA51GKSave, with the same
    ''' parameter order.
    ''' </summary>
    Public Shared Sub EndTA51FASave()
        Dim lCMD As String = ""
        Dim lDatum As String
        Dim lPersnr As Int64

        If Not PersonRow Is Nothing Then
            lPersnr = PersonRow("T910_Nr")
        End If

        lDatum = GetDate(3, Now, G_SepDate, G_SepTime, True)

        lCMD = "exec ksmaster.dbo.kspr_TA51UpdateFAEndWBFB1"    ' 09.03.2018 FB1-Variante
        lCMD += " '" + Replace(G_Comp.Nr, "'", "''") + "'"
        lCMD += ",'" + lDatum + "'"
        lCMD += "," + lPersnr.ToString
        ' WorkplaceRow must be set here; concatenating with "" turns a DBNull workplace into an
        ' empty string.
        lCMD += ",'" + Replace("" & WorkplaceRow("T905_Nr"), "'", "''") + "'"
        lCMD += ",'" + Replace(Gs_User, "'", "''") + "'"
        lCMD += ",'" + Replace(G_HostName, "'", "''") + "'"
        SQLDirect(lCMD, "", Nothing, "", False)

    End Sub


    ''' <summary>
    ''' Only the first returned row is checked. It is returned when BuArt is "P" and AufStat is 10
    ''' or 11, and Nothing is returned in every other case, including no data.
    ''' </summary>
    Private Shared Function PNR_TA_LastFARunGK(APersNr As Int64, APlatz As String) As DataRow
        PNR_TA_LastFARunGK = Nothing
        Dim lsql As String
        Dim lresult As Object = Nothing
        Dim lDataSet As DataSet = Nothing
        Dim lDataTabl As DataTable = Nothing
        Dim lDrAuf As DataRow = Nothing
        '-----------------------------------------------
        '---
        lsql = "Select * from ksmaster.dbo.kstf_TA5_LastFARunGK2FB1("
        lsql += "'" + Replace(G_Comp.Nr, "'", "''") + "'"
        lsql += ",'" + Replace(APlatz, "'", "''") + "'"
        lsql += "," + APersNr.ToString + ")"

        lDataSet = GetDataSql("TA51_FAB1", lsql, lresult, Nothing, "", Nothing)
        If Not lDataSet Is Nothing Then
            lDataTabl = lDataSet.Tables("TA51_FAB1")
            If Not lDataTabl Is Nothing Then
                If lDataTabl.Rows.Count > 0 Then
                    lDrAuf = lDataTabl.Rows(0)
                    If lDrAuf("BuArt") = "P" And (lDrAuf("AufStat") = "10" Or lDrAuf("AufStat") = "11") Then
                        PNR_TA_LastFARunGK = lDrAuf
                    End If
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' When the last booking of the day was on another workplace, writes an attendance booking on
    ''' that booking's day with this terminal's cost centre and workplace. Always returns an empty
    ''' string; PersonRow and WorkplaceRow must be set.
    ''' </summary>
    Public Shared Function ChangeBookingIfDifferentTerminal(ATA29Nr As String) As String
        ChangeBookingIfDifferentTerminal = ""
        Dim lDrT951 As DataRow = Nothing
        If T951BD1LastSa(PersonRow("T910_Nr"), Now, lDrT951, ktBuchung.bsa, Nothing) Then
            If Not lDrT951 Is Nothing Then
                '--- Letzte Buchung andere TerminalNr.
                If lDrT951("T951_ArbIst").ToString <> WorkplaceRow("T905_Nr") Then
                    If G_Log >= 11 Then
                        to001_Msg.MsgLog("kt001_Pruef_PNr - Auto Wechselbuchung! TA55:" + WorkplaceRow("T905_Nr"), "TermLog", 0)
                    End If
                    ' Uses the last booking's day, so the change lands on that day, with no return
                    ' number and quantity 0. PNR_Buch3 writes it only when the database connection
                    ' is open.
                    Call PNR_Buch3(lDrT951("T951_TagId"), "A", WorkplaceRow("T905_KstNr"), WorkplaceRow("T905_Nr"), ATA29Nr, "", 0)
                End If
            End If
        End If

    End Function

End Class
