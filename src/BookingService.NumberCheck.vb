' Turns a number typed or scanned at a terminal into a booking function and looks up the matching
' employee record. ShowNumber runs first: it refreshes the database connection flag, handles
' shortcut commands by raising events, and decides whether document numbers are to be checked.
' Pruef_PNr then reopens the database, lets GetNr strip a configured prefix and pick the booking
' function, and resolves the remaining number through T910Read, either on the server or against a
' locally loaded personnel table. The shared fields PersonRow, drta05, drta06 and G_NetworkExist
' carry results between these calls, and S995Log writes trace rows only while the network flag is
' set.
Imports SBSTools

Imports System.IO
Imports to001_Msg

Partial Public Class BookingService

#Region "Methods"

    ''' <summary>
    ''' Returns "" for blank input and for the END, #SHOWINFO and #SETLOG commands, and the number
    ''' unchanged for other shortcut commands. For any other input it returns the number, possibly
    ''' with a key code removed, and reports through ACheckFA whether document numbers are to be
    ''' checked.
    ''' </summary>
    Public Shared Function ShowNumber(ByVal ANumber As String, ByVal AActiveFkt1 As String, ByVal AktscanTyp As Integer, ByVal AShowHost As Boolean, ByVal AScanOn As Boolean, ByVal AKeyCodeCompEnde As String, ByRef ACheckFA As Boolean, ByRef ASA As String) As String
        '   ARückgabe = Folgefunktion, die in "NumberProc" ausgeführt wird

        '  AScanOn bedeutet, das die Nummer vom Scanner kommt

        Dim RetFkt As String = ANumber

        Dim bmKey As Boolean = False                             'kommt die Nummer von der Tastatur od. aus Masken-Programm

        Dim tmpScanOn As Boolean = AScanOn
        ACheckFA = False                                  'wird auf True gesetzt, wenn die eingelesene Nummer ein Belegnummer ist (Polynummer od. BCL) 

        Dim NetzwerkOk As String

        ' JobId is set here and reused by the S995Log calls in this method and in Pruef_PNr, so
        ' their trace rows share one id.
        JobId = SBSTools.DateFormatter.GetDate(20, Now, G_SepDate, G_SepTime, True)

        ' The connection is only rechecked while the flag is set, and this block can only clear
        ' the flag, never set it.
        If G_NetworkExist Then
            NetzwerkOk = OpenDB()
            If DBCon IsNot Nothing Then
                If DBCon.State <> ConnectionState.Open Then G_NetworkExist = False

            Else
                G_NetworkExist = False
            End If
        End If

        If CheckNetwork() Then
            RaiseEvent DoSKNetwork(Nothing, G_NetworkExist)
        End If



        ' Whitespace-only input returns "" before any shortcut or scan handling, so ACheckFA stays
        ' False.
        If Trim(ANumber).Length = 0 Then
            RetFkt = ""

            Return RetFkt
        End If
        bmKey = Checknumber_isshortkey(ANumber)

        If bmKey = True Then

            Select Case ANumber.ToUpper
                Case "END"
                    RetFkt = ""
                    RaiseEvent DoSKEnd(Nothing)

                Case "TA06END"
                    RaiseEvent DoSKTA06End(Nothing)

                Case "#SCANON"
                    RaiseEvent DoSKScan(Nothing, True)
                Case "#SCANOFF"
                    RaiseEvent DoSKScan(Nothing, False)

                Case "#MANON"
                    RaiseEvent DoSKMan(Nothing, True)
                Case "#MANOFF"
                    RaiseEvent DoSKMan(Nothing, False)

                Case "#VERSION"
                    RaiseEvent DoSKVersion(Nothing)

                Case "#SHOWINFO"
                    RaiseEvent DoSKShowInfo(Nothing, Not AShowHost)

                    RetFkt = ""
                Case "#SHOWLOG"
                    RaiseEvent DoSKShowLog(Nothing)

                Case "#KORE"
                    RaiseEvent DoSKKorr(Nothing)

                Case "#HELP"
                    RaiseEvent DoSKShowHelp(Nothing)

            End Select

            ' Bereich ermitteln
            If Mid(ANumber.ToUpper, 1, 7).ToUpper = "#SETLOG" Then
                ' #SETLOG is matched on its first seven characters and the next three are passed
                ' as the argument, e.g. "#SETLOG040" passes "040"; a shorter tail passes fewer
                ' characters.
                RaiseEvent DoSKSetLog(Nothing, Mid(ANumber.ToUpper, 8, 3))
                RetFkt = ""

            End If

            ' Mid yields at most four characters, so a three-letter code such as "#SB" matches
            ' only when the whole input is exactly "#SB", while "#SBS12" matches "#SBS".
            Select Case Mid(ANumber.ToUpper, 1, 4)
                Case "#SBS", "#ADM", "#CSU", "#BGR", "#FGR", "#SB", "#AD", "#CS", "#BG", "#FG"

                    RaiseEvent DoSKUser(Nothing, ANumber)
            End Select

            ' Shortcut input returns here and never reaches the scan-type handling below.
            Return RetFkt

        End If

        ' A scanned number turns the document check on; scan type 0 below may still override this.
        If AScanOn = True Then ACheckFA = True

        If G_Log >= 40 Then to001_Msg.MsgLog(" ScanTyp:" & AktscanTyp.ToString, "TermLog", 0)

        ' With scan type 0 the document check is on unless a follow-up function is active. The
        ' customer switch after it has the last word: CYDENIA is always off.
        If AktscanTyp = 0 Then                        '1.9.10: nur für KST und KG                
            ACheckFA = True    'hier kann die Barcode-Leseeinheit umgestellt werden
            If AActiveFkt1.Length > 0 Then
                tmpScanOn = True               ' 13.3.14
                ACheckFA = False
            End If

            If G_Log >= 40 Then to001_Msg.MsgLog("Kundenkn:" & G_KUNDENKN.ToUpper & " KeyCodeCompEnde:" & AKeyCodeCompEnde & " Number:" & ANumber, "TermLog", 0)

            Select Case G_KUNDENKN.ToUpper
                Case "CYDENIA"
                    ACheckFA = False
                Case "DEMO"
                    ' For the demo customer key, every occurrence of the lower-cased end key code
                    ' is removed from the number, and that shortened number is what the method
                    ' returns.
                    ANumber = Replace(ANumber, AKeyCodeCompEnde.ToLower, "")
            End Select
        End If


        If G_Log >= 11 Then to001_Msg.MsgLog("ShowNumber:" & ANumber & " ActiveFkt1:" & AActiveFkt1.ToString, "TermLog", 0)
        If G_Log = 10 Then
            ' Byte counts are divided by 1024^3 and rounded to three places, e.g. 8589934592 bytes
            ' gives 8; the used figure is the difference of the two rounded values.
            Dim totalMem As Double = Math.Round(New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory / (1024 ^ 3), 3)
            Dim availmem As Double = Math.Round(New Microsoft.VisualBasic.Devices.ComputerInfo().AvailablePhysicalMemory / (1024 ^ 3), 3)
            Dim usedmem As Double = totalMem - availmem
            S995Log(JobId, G_TerminalName, "ShowNumber Start MEM ", "MEM Max:" & totalMem.ToString & " GB" &
                                                                " Used:" & usedmem.ToString & " GB" &
                                                                " Free:" & availmem.ToString & " GB", Nothing, Nothing, Nothing)

        End If

        ' The caller gets the number itself; the scan decision travels back only through ACheckFA.
        Return ANumber
    End Function

#Region "Prüfungen und Ermittlung Funktion etc"
    ''' <summary>
    ''' Mit Global gültige Nummern-Bereiche abprüfen (incl. Schlüssel)
    ''' </summary>
    ''' <returns>
    ''' Folgefunktion oder ungültig (leere Rückgabe) </returns>
    Public Shared Function Pruef_PNr(ByVal ACheckFA As Boolean, ByVal ANR As String, ByRef ASA As String, ByRef ABuFunction As Integer) As Boolean
        '   Sa (Pers wie Kostenstelle aber Sa aus Terminaldaten)

        Dim RetVal As Boolean = False

        ' bmFunktion receives the prefix-stripped number returned by GetNr, not a function code,
        ' and is the key handed to T910Read.
        Dim bmFunktion As String = ""
        Dim bmSa As String
        Dim tmpSA As String = ASA
        Dim tmpFANummer As String
        Dim tmpT904_Nr As String = ""
        Dim tmpT905_Nr As String = ""
        Dim tmpTA06_BelegNr As String = ""
        Dim bmScantyp As ktScanTyp
        Dim tmpNr As String = ""

        ' A table that T910Read loads ends up in this local only; PersonTable itself is not
        ' reassigned.
        Dim Testdt910 As DataTable = PersonTable
        ' Clearing PersonRow first means a failed lookup never leaves the previous employee in
        ' place.
        PersonRow = Nothing

        If G_Log >= 11 Then S995Log(JobId, G_TerminalName, "Pruef_PNr", ANR, Nothing, Nothing, Nothing)

        Dim bmPause As String = clv_TrmParams.GetValue("X998_PAUSE")    'wg Satzheader 07 und 08

        ' Reachability is tested against the DBSERVER setting, and the file move and database open
        ' run only when that test passes.
        If G_NetworkExist Then G_NetworkExist = to950Net.CheckNetzwerk(CStr(SBSTools.AppContext.GCLV_Global.GetValue("DBSERVER")))

        If G_NetworkExist Then
            to950Net.MoveFile()

            SBSTools.SqlAccess.DBOpen(SBSTools.SysVar.DBCon, SBSTools.SysVar.DBConnectionString, SBSTools.SysVar.DBConTyp)
        End If

        ' Whatever the checks above reported, a missing or closed connection clears the flag,
        ' which also turns S995Log into a no-op.
        If SBSTools.SysVar.DBCon IsNot Nothing Then
            If SBSTools.SysVar.DBCon.State <> ConnectionState.Open Then SBSTools.SysVar.G_NetworkExist = False

        Else
            SBSTools.SysVar.G_NetworkExist = False

        End If


        If G_NetworkExist Then SBSTools.DataService.SL90Living(0, "Terminal", AppExecPath, Nothing)

        If G_Log >= 11 Then to001_Msg.MsgLog("kt001_Pruef_PNr - Funktion ermitteln:" & bmFunktion & " Funktion:" & ABuFunction.ToString, "TermLog", 0)

        ' GetNr may change ASA, ABuFunction, tmpNr (set to the matched prefix) and the shared
        ' drta05/drta06 rows; its return value is the number with that prefix removed.
        bmFunktion = GetNr(ACheckFA, ANR, ASA, tmpNr, ABuFunction)
        If bmFunktion Is Nothing Then RetVal = False
        If G_Log >= 11 Then to001_Msg.MsgLog("kt001_Pruef_PNr - ermittelte Funktion:" & bmFunktion & " Funktion:" & ABuFunction.ToString, "TermLog", 0)

        If Mid(ASA, 1, 1) = "Z" Then bmSa = tmpSA Else bmSa = clv_FktParams.GetValue("Satzart")   'Sa immer Satzart aus den Terminal-Parametern

        If Not CostCentreRow Is Nothing Then
            tmpT904_Nr = CostCentreRow("T904_Nr")
        Else
            tmpT904_Nr = ""
        End If

        If Not WorkplaceRow Is Nothing Then
            tmpT905_Nr = WorkplaceRow("T905_Nr")
        Else
            tmpT905_Nr = ""
        End If

        If Not drta05 Is Nothing Then                                 '20.11.17
            tmpFANummer = drta05("TA05_FA_NR")
        Else
            tmpFANummer = ""
        End If

        If Not drta06 Is Nothing Then                                 '20.11.17
            tmpTA06_BelegNr = drta06("TA06_BelegNr")
        Else
            tmpTA06_BelegNr = ""
        End If

        bmScantyp = GetScannerTyp(clv_TrmParams)


        ' For WELNONIX a "$G" prefix returns True before any employee lookup. PersonRow stays
        ' Nothing and the function from GetNr is kept.
        Select Case G_KUNDENKN.ToUpper
            Case "WELNONIX"
                If tmpNr = "$G" Then
                    Return True
                End If
        End Select


        ' On a hit the function is reset to KgFunction. On a miss the result is still True unless
        ' the function is acfNone.
        If T910Read(G_TerminalServer, G_ScanCardNo, bmFunktion, Testdt910, PersonRow) Then
            RetVal = True

            ABuFunction = kt100_Var.BuFunction.KgFunction


            If G_Log >= 11 Then to001_Msg.MsgLog("kt001_Pruef_PNr - T910Read gefunden ScanCard:" & G_ScanCardNo.ToString & " Nr:" & bmFunktion, "TermLog", 0)

        Else
            RetVal = False
            ' GetNr always replaces acfNone with another function, so a miss still returns True;
            ' callers must check PersonRow to know whether an employee was found. Example: a pause
            ' number "Z12" is not numeric, T910Read rejects it, and the result is True with
            ' ABuFunction = acfPause.
            If ABuFunction <> kt100_Var.BuFunction.acfNone Then RetVal = True

            PersonRow = Nothing
            If G_Log >= 11 Then to001_Msg.MsgLog("kt001_Pruef_PNr - T910Read gefunden ScanCard:" & G_ScanCardNo.ToString & " Nr:" & bmFunktion, "TermLog", 0)

        End If

        Return RetVal
    End Function


    ''' <summary>
    ''' liefert die Personalnummer und testet, obe eine Kostenstellenumbuchung oder Pausen-Umbuchung vorliegt
    ''' </summary>
    Private Shared Function GetNr(ByVal ACheckFA As Boolean, ByVal ANR As String, ByRef ASA As String, ByRef APref As String, ByRef AFunktion As kt100_Var.BuFunction) As String
        '   ASa = Scanner 1 .. n

        Dim RetNr As String = ""
        ' Working copy of the input without carriage returns; each matching prefix block below
        ' shortens it.
        Dim bmNr As String
        Dim drResult As DataRow
        Dim PrefGeht As String

        Dim istKGBuchung As Boolean = False
        ' isKG becomes True once a come or go prefix is configured, and it later suppresses the
        ' document-table lookups.
        Dim isKG As Boolean = False

        Dim Pref As String

        ' Pref - Number = Prefix

        '29.3.19
        bmNr = Replace(ANR, vbCr, "")

        Pref = clv_TrmParams.GetValue("X998_KGKOMMT")
        PrefGeht = clv_TrmParams.GetValue("X998_KGGEHT")

        If Pref.Length > 0 Then isKG = True    '8.6.18

        ' Example: with come prefix "K" and go prefix "G", "K1234" yields ASA "K", APref "K",
        ' KgFunction and the number "1234". All later blocks are skipped because the function is
        ' no longer acfNone.
        If (Pref.Length > 0) And (Mid(bmNr, 1, Pref.Length) = Pref) Then   'Kommt-Buchung erkannt bei Nummer, DATEV-konform NEU 26.11.18
            istKGBuchung = True     '26.11.18 ???
        End If

        ' Without a come prefix, any number not starting with "$" counts as a come/go booking and
        ' keeps all its characters, since Mid(bmNr, 1) returns the whole string.
        If (Pref.Length = 0) And (Mid(bmNr, 1, 1) <> "$") Then                   'Kommt-Buchung erkannt bei Nummer
            istKGBuchung = True
        End If

        If istKGBuchung Then            '8.6.18 neu

            ASA = ""
            ' ASA becomes "A" when the incoming function is cost-centre booking, and "K" when a
            ' come prefix exists. It is left empty when the come and go prefixes are equal, so the
            ' direction stays open.
            If AFunktion = kt100_Var.BuFunction.KstFunction Then
                ASA = "A"
            Else
                If Pref.Length > 0 Then
                    ASA = "K"
                    If Pref = PrefGeht Then ASA = ""

                End If

                Select Case G_KUNDENKN.ToUpper
                    Case "WELNONIX"
                        ASA = ""

                End Select
            End If

            APref = Pref

            bmNr = Mid(bmNr, Pref.Length + 1)
            AFunktion = kt100_Var.BuFunction.KgFunction
        End If

        '   2.    Gehen-Buchung ?

        If AFunktion = kt100_Var.BuFunction.acfNone Then
            ' Reached only when no come booking was recognised; a match sets ASA to "G".
            Pref = clv_TrmParams.GetValue("X998_KGGEHT")              ' Pref 2 CLV 998

            If Pref.Length > 0 Then isKG = True

            If Pref.Length > 0 And Mid(bmNr, 1, Pref.Length) = Pref Then   'Prefix für Kommt oder Gehen Buchung ???? NEU 26.11.18
                istKGBuchung = True
            End If

            If Pref.Length = 0 And Mid(bmNr, 1, 1) <> "$" Then                   'Kommt-Buchung erkannt bei Nummer
                istKGBuchung = True
            End If

            If istKGBuchung Then
                If Mid(bmNr, 1, Pref.Length) = Pref Then

                    AFunktion = kt100_Var.BuFunction.KgFunction
                    APref = Pref
                    ASA = "G"
                    bmNr = Mid(bmNr, Pref.Length + 1)

                End If

            End If
        End If

        If AFunktion = kt100_Var.BuFunction.acfNone Then
            Pref = clv_TrmParams.GetValue("X998_KST")   ' Pref 3 CLV 998
            If Pref.Length > 0 _
                    And Mid(bmNr, 1, Pref.Length) = Pref Then
                AFunktion = kt100_Var.BuFunction.KstFunction
                APref = Pref
                ' Cost-centre prefix: ASA "A", and the remaining number is the cost-centre number.
                ASA = "A"
                bmNr = Mid(bmNr, Pref.Length + 1)
            End If
        End If

        If AFunktion = kt100_Var.BuFunction.acfNone Then

            Pref = clv_TrmParams.GetValue("X998_ARBMAS")    'SA Satzart für TA 950
            If Pref.Length > 0 _
                    And Mid(bmNr, 1, Pref.Length) = Pref Then
                ' For the workplace prefix, ASA keeps the value passed in.
                AFunktion = kt100_Var.BuFunction.T905Function            ' hier kein Kommt/Gehen-Buchung, sondern die 905 aufrufen
                APref = Pref
                bmNr = Mid(bmNr, Pref.Length + 1)
                RetNr = bmNr
            End If
        End If


        If AFunktion = kt100_Var.BuFunction.acfNone Then
            Pref = clv_TrmParams.GetValue("X998_PAUSE")   ' NEU 27.1.14, Handling neu

            If Pref.Length > 0 _
            And Mid(bmNr, 1, Pref.Length) = Pref Then
                AFunktion = kt100_Var.BuFunction.acfPause
                APref = Pref
                bmNr = Mid(bmNr, Pref.Length + 1)

                ' Example: pause prefix "P" and input "P12" give "Z12" as both ASA and the result;
                ' Pruef_PNr tests ASA for the leading "Z", and T910Read rejects the number as
                ' non-numeric.
                RetNr = "Z" & bmNr.ToString
                bmNr = RetNr
                ASA = bmNr
            End If
        End If

        If AFunktion = kt100_Var.BuFunction.acfNone Then
            Pref = clv_TrmParams.GetValue("X998_INFO")   ' NEU 27.1.14, Handling neu

            If Pref.Length > 0 _
            And Mid(bmNr, 1, Pref.Length) = Pref Then
                AFunktion = kt100_Var.BuFunction.acfInfo                  ' 18.1.19 vorher Z = Pause
                APref = Pref
                bmNr = Mid(bmNr, Pref.Length + 1)

                ' Info numbers get an "I" prefix in the same way, which also makes T910Read reject
                ' them.
                RetNr = "I" & bmNr.ToString
                bmNr = RetNr
                ASA = bmNr
            End If
        End If

        If ACheckFA Then
            ' 3. Prefix für FA-Nummer ?
            If AFunktion = kt100_Var.BuFunction.acfNone Then 'Prefix für FA-Nummer 
                Pref = clv_TrmParams.GetValue("X998_FA")
                ' An empty X998_FA makes Mid return "", so the test is true and any remaining
                ' number becomes a document number.
                If Mid(bmNr, 1, Pref.Length) = Pref Then
                    APref = Pref
                    ASA = ""
                    bmNr = Mid(bmNr, Pref.Length + 1)
                    AFunktion = kt100_Var.BuFunction.TA05Function
                Else

                    ' With come/go prefixes configured but no document prefix match, the number is
                    ' still treated as a document number, with an empty prefix.
                    If (isKG) Then
                        APref = ""
                        ASA = ""
                        AFunktion = kt100_Var.BuFunction.TA05Function
                    End If
                End If
            End If

            ' Database lookups run only when no come/go prefix is configured. TA06 is tried first,
            ' and TA05 only if the function is not already TA05Function, so a matched document
            ' prefix skips the TA05 lookup. drta05 and drta06 are overwritten only on a hit and
            ' never cleared here.
            If ACheckFA And Not isKG Then

                drResult = SBSTools.DataService.TA06Get(bmNr, Nothing)
                If Not drResult Is Nothing Then
                    drta06 = drResult
                    AFunktion = kt100_Var.BuFunction.TA05Function
                End If

                If AFunktion <> kt100_Var.BuFunction.TA05Function Then
                    drResult = SBSTools.DataService.TA05Get(bmNr, Nothing)

                    If Not drResult Is Nothing Then
                        drta05 = drResult
                        AFunktion = kt100_Var.BuFunction.TA05Function
                    End If
                End If
            End If

        End If


        If AFunktion = kt100_Var.BuFunction.acfNone Then
            Pref = clv_TrmParams.GetValue("X998_GKAUF")      'Groß-/Kleinauftrag
            ' An empty X998_GKAUF matches every number here.
            If Mid(bmNr, 1, Pref.Length) = Pref Then
                APref = Pref
                AFunktion = kt100_Var.BuFunction.KgFunction
                ASA = ""
                bmNr = Mid(bmNr, Pref.Length + 1)
            End If
        End If

        If AFunktion = kt100_Var.BuFunction.acfNone Then
            ' Fallback, so the function never leaves this method as acfNone.
            AFunktion = kt100_Var.BuFunction.KgFunction
            APref = ""
            ASA = ""
        End If

        ' The result is always the working number; the RetNr values assigned above are replaced
        ' here.
        RetNr = bmNr
        Return RetNr

    End Function


#End Region



    ''' <summary>
    ''' T910 - Personalstammdaten lesen
    ''' </summary>
    Public Shared Function T910Read(ByVal ATerminalServer As Boolean, ByVal ACheckCardNo As Boolean, ByVal ANr As String, ByRef AdtT910 As DataTable, ByRef AdrT910 As DataRow) As Boolean

        Dim RetVal As Boolean = False

        Dim Filset As FileStream

        Dim drFil As DataRow()
        Dim a_pnr As Long = 0
        Dim aPnrStr As String
        Dim Selection As String
        Dim x_checkCardNo As Boolean

        ' Local copy of the card flag, so one customer key can force lookup by personnel number in
        ' the local table.
        x_checkCardNo = ACheckCardNo

        Select Case SBSTools.SysVar.G_KUNDENKN.ToUpper
            Case "TELRODOR"
                x_checkCardNo = False
        End Select

        ' Rejects the "Z" and "I" numbers built by GetNr.
        If Not IsNumeric(ANr) Then
            AdrT910 = Nothing
            Return RetVal
        End If

        ' On a terminal server the lookup goes to the database. In card mode the card number is
        ' first mapped to a personnel number, and a result of 0 or less gives False. This branch
        ' returns before the row-clearing at the end.
        If ATerminalServer = True Then
            If ACheckCardNo = False Then
                RetVal = SBSTools.DataService.T910Read(CLng(ANr), AdrT910)

            Else
                a_pnr = SBSTools.DataService.T912GetPersNr(CLng(ANr))
                If a_pnr > 0 Then
                    RetVal = SBSTools.DataService.T910Read(a_pnr, AdrT910)
                End If
            End If

            Return RetVal
        End If

        ' Without a passed-in table, T910.xml in the data path is read. The stream only confirms
        ' that the file exists and supplies its name, and the XML is read by path after the stream
        ' is closed.
        If AdtT910 Is Nothing Then

            Dim tstds = New DataSet
            Filset = to001_GetFile("T910.xml", SysVar.Gs_DATAPATH, False)
            If Not Filset Is Nothing Then
                Filset.Close()

                tstds.ReadXml(Filset.Name)

                AdtT910 = tstds.Tables("T910_Personalliste")
            End If

        End If

        ' Falls back to a database export when the file is missing or lacks the expected table.
        If AdtT910 Is Nothing Then
            AdtT910 = SBSTools.DataService.T910Export(CDate("01.01.2000"))
        End If

        ' Normalises the number, e.g. "00123" becomes 123 and then "123", so the filter and the
        ' check below use the form without leading zeros.
        a_pnr = CLng(ANr)
        aPnrStr = a_pnr.ToString
        If x_checkCardNo = False Then        ' 14.7.12
            Selection = "T910_Nr = '" & aPnrStr & "'"

            If AdtT910 IsNot Nothing Then
                drFil = AdtT910.Select(Selection)
                If drFil.Length > 0 Then
                    AdrT910 = drFil(0)
                    RetVal = True

                    ' A row counts only if its stored number equals that normalised text exactly.
                    If AdrT910("T910_Nr") <> aPnrStr Then
                        RetVal = False
                    End If
                End If
            End If

            ' For TELRODOR the card number column is tried as well, and a hit there replaces the
            ' row found by personnel number.
            Select Case SBSTools.SysVar.G_KUNDENKN.ToUpper
                Case "TELRODOR"
                    Selection = "T912_Nr = '" & aPnrStr & "'"

                    If AdtT910 IsNot Nothing Then
                        drFil = AdtT910.Select(Selection)
                        If drFil.Length > 0 Then
                            AdrT910 = drFil(0)
                            RetVal = True

                            If AdrT910("T912_Nr") <> aPnrStr Then
                                RetVal = False
                            End If
                        End If
                    End If
            End Select


        Else
            ' In card mode the card-number column T912_Nr is searched instead of the personnel
            ' number.
            Selection = "T912_Nr = '" & aPnrStr & "'"

            If AdtT910 IsNot Nothing Then
                drFil = AdtT910.Select(Selection)
                If drFil.Length > 0 Then
                    AdrT910 = drFil(0)
                    RetVal = True

                    If AdrT910("T912_Nr") <> aPnrStr Then
                        RetVal = False
                    End If
                End If
            End If
        End If

        ' Any local miss clears the row, so callers never see a stale match.
        If RetVal = False Then
            AdrT910 = Nothing
        End If
        Return RetVal


    End Function

    ''' <summary>
    ''' PersonTable is passed by reference, so a table loaded from file or export is kept there for
    ''' later calls, and the found row lands in PersonRow.
    ''' </summary>
    Public Shared Function T910Load(ByVal ANr As String) As Boolean
        Return T910Read(G_TerminalServer, G_ScanCardNo, ANr, PersonTable, PersonRow)
    End Function

    ''' <summary>
    ''' Writes one trace row through a stored procedure; it returns at once without network.
    ''' </summary>
    Public Shared Sub S995Log(ByVal AJobId As String, ByVal ATerminal As String, ByVal ATrace As String, ByVal APlatz As String,
                              ByVal adrt910 As DataRow, ByVal adrTA05 As DataRow, ByVal adrTA06 As DataRow)

        ' Name    varchar (8), 
        '    @@terminal  varchar(8), 
        '    @i_art      varchar (10), 
        '    @i_platz    varchar(20), 
        '    @i_trace    varchar (16),
        '     @@user_id   varchar(8)

        Dim sqltext As String
        ' ls holds the document number, lt the place and lp the personnel number, each with a
        ' leading space except lp.
        Dim ls As String = ""
        Dim lt As String = ""
        Dim lp As String = ""

        If G_NetworkExist = False Then Exit Sub

        If Not adrt910 Is Nothing Then
            lp = adrt910("T910_Nr").ToString
        End If

        If Not APlatz Is Nothing Then
            lt = " " & APlatz
        End If


        If Not adrTA05 Is Nothing Then
            ls = " " + adrTA05("TA05_FA_Nr")
        End If

        ' When both rows are given, the TA06 document number replaces the TA05 one.
        If Not adrTA06 Is Nothing Then
            ls = " " + adrTA06("TA06_FA_Nr")
        End If

        ' Errors raised while building or running the statement are caught and discarded, so
        ' tracing does not interrupt booking.
        Try

            ' Single quotes in each value are doubled. Example: lp "123", place "W1" and TA05
            ' number "FA9" send "123 W1" and "123 W1 FA9" as the two text arguments.
            sqltext = "exec " & "ksmaster" & ".dbo.kspr_S995Terminal 'TE','ADM','" & Replace(ATerminal, "'", "''") & "','TRMLFZ','" & Replace(ATrace, "'", "''") & "','" & Replace(lp & lt, "'", "''") & "','" & Replace(lp & lt & ls, "'", "''") & "'  ,'ADM','" & Replace(AJobId, "'", "''") & "'"

            SBSTools.SqlAccess.SQLDirect(sqltext, "S995Log", Nothing, "", False)

        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
