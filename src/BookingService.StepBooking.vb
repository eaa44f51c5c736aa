Imports to950_Network
Imports to001_Msg
Imports SBSTools

Partial Public Class BookingService

    REM-----------------------------------------------
    REM Buchung TA55 (Typ 0 und 7) Zeiten/Menge ohne Anmeldung
    REM-----------------------------------------------
    Public Shared Function BuchTA55_0(ByRef AInputMenge As Short, ByRef AInputMengeNew As Short,
                                      ByVal AFARueckEnd As Boolean, ByRef AScanFA As Integer, ByRef AFAStatus As String, ByRef AFATS As String, ByRef AFAEndeTS As String,
                                      ByRef AFAMeGut As Double, ByRef AFAMeGes As Double, ByRef AFANewScanFA As Integer, ByRef AFANewStatus As String, ByRef AFANewMeGes As Double, ByRef AFANewMe As Double) As String

        Dim MsgText As String = ""
        Dim drta55Last, drta55 As DataRow
        Dim drta22 As DataRow = Nothing
        Dim AddMe As Double = 0.0
        Dim mengegut As Double = 0.0
        Dim SubMe As Double = 0.0
        Dim dauer As Integer = 0
        Dim platz As String = ""
        Dim T910_Nr As Long = 0

        Dim AnmTS As Date = Now
        Dim AuftragsEndeTS As Date = AnmTS

        AInputMenge = 1
        ' drta06buch starts as the scanned order's row. When a different order is still open on
        ' the workplace, it is replaced below with that open order's row, and BuchTA55_3 later
        ' books against whichever row it holds.
        drta06buch = drta06
        ' The good quantity and the new order's actual quantity are reset on each call. AFAMeGes
        ' keeps the caller's value and feeds the status check for dialog 7.
        AFAMeGut = 0
        AFANewMeGes = 0

        ' Without a person row T910_Nr stays 0, and without a workplace row platz stays "". Both
        ' values are then passed to the lookups below.
        If Not PersonRow Is Nothing Then
            T910_Nr = PersonRow("T910_Nr")
        End If
        If Not WorkplaceRow Is Nothing Then
            platz = WorkplaceRow("T905_Nr")
        End If

        If SBSTools.G_Log = 11 Then S995Log(JobID, G_TerminalName, "TA06BuchTA55Menge_Typ7",
                         drta06buch("TA06_BelegNr"), Nothing)
        AFAStatus = "30"
        If drta06buch("TA22_FAEnde") = 0 Then AFAStatus = "25"

        ' dauer selects the mode: 1 dates the start just after the person's last booking, and 2
        ' ends production and may switch orders. Other values skip both blocks.
        dauer = CInt(drta06buch("TA22_Dauer"))

        If G_Log = 11 Then S995Log(JobID, G_TerminalName, "TA06BuchTA55Menge_Typ7 TA55GetLastOrder",
                                        drta06buch("TA06_BelegNr"), Nothing)
        ' Gets the last order booked on this workplace. Nothing means no open order there, which
        ' leads to the branch that only registers the scanned order as new.
        drta55 = SBSTools.DataService.TA55GetLastOrder(platz)

        REM Beginn der aktuellen Buchung
        If dauer = 1 Then
            REM Letzte Buchung ermitteln
            If G_Log = 11 Then S995Log(JobID, G_TerminalName, "TA06BuchTA55Menge_Typ7 TA55LastBook",
                                            drta06buch("TA06_BelegNr"), Nothing)
            ' The new booking starts one second after the last booking on this workplace for this
            ' person. For example, a last booking at 08:15:30 gives a start of 08:15:31. If none
            ' is found, AnmTS stays at the call time.
            drta55Last = TA55LastBook(platz, T910_Nr)
            If Not drta55Last Is Nothing Then
                AnmTS = drta55Last("DatumTS")
                AnmTS = AnmTS.AddSeconds(1)
            End If
        End If


        ' Dialog 7 books one piece at a time. The status becomes "30" once the existing quantity
        ' plus 1 reaches the target. For example, AFAMeGes 9 with TA06_Soll_Me 10 gives 10 >= 10,
        ' so "30", while AFAMeGes 5 gives "10".
        Select Case drta06buch("TA22_Dialog")
            Case 7
                REM Eingabe Menge
                SubMe = 1
                If AFAMeGes + SubMe >= drta06buch("TA06_Soll_Me") Then
                    AFAStatus = "30"
                Else
                    AFAStatus = "10"
                End If
            Case Else
                AFAStatus = "30"
        End Select

        If dauer = 2 Then
            REM Fertigung beendet
            AInputMenge = 0
            ' When production ends, dialogs 2 and 7 start from status "10", and every other dialog
            ' from "30".
            Select Case drta06buch("TA22_Dialog")
                Case 2, 7
                    AFAStatus = "10"
                Case Else
                    AFAStatus = "30"
            End Select

            If Not drta55 Is Nothing Then


                ' The open order on the workplace is the scanned one, so it is reported back
                ' rather than switched.
                If drta55("TA55_BelegNr") = drta06buch("TA06_BelegNr") Then


                    ' Statuses "10", "11" and "21" mean the order is still running. Its start time
                    ' and ScanFA value are taken from the open record, and a quantity is asked for
                    ' again.
                    If drta55("TA55_Auf_Stat") = "10" Or
                       drta55("TA55_Auf_Stat") = "11" Or
                       drta55("TA55_Auf_Stat") = "21" Then
                        AInputMenge = 1
                        REM Rückmeldung, Me erfragen
                        AnmTS = drta55("TA55_DatumTS")
                        AScanFA = drta55("TA55_ScanFA")
                        ' Only statuses "10" and "11" reload the booked quantity from GetIstMenge.
                        ' Dialog 7 then checks whether one more piece reaches the target.
                        If drta55("TA55_Auf_Stat") = "10" Or
                           drta55("TA55_Auf_Stat") = "11" Then
                            REM Eingabe Menge
                            AFAMeGes = GetIstMenge(drta55("TA55_BelegNr"))
                            Select Case drta06buch("TA22_Dialog")
                                Case 7
                                    REM Eingabe Menge
                                    SubMe = 1
                                    If AFAMeGes + SubMe >= drta06buch("TA06_Soll_Me") Then
                                        AFAStatus = "30"
                                    Else
                                        AFAStatus = "10"
                                    End If
                                Case Else
                                    AFAStatus = "30"
                            End Select
                        End If

                    End If
                Else
                    REM anders 
                    If drta55("TA55_Auf_Stat") = "10" Or
                       drta55("TA55_Auf_Stat") = "11" Then
                        REM 1 beenden und 2 anmelden
                        REM 1 beenden
                        drta06buch = SBSTools.DataService.TA06Get(drta55("TA55_BelegNr"), Nothing)
                        ' The open order's dialog comes from its own TA22 row, looked up by
                        ' TA06_RueckArt, because drta06buch now holds that order. This row does
                        ' not carry the scanned order's dialog.
                        drta22 = SBSTools.DataService.TA22Get(drta06buch("TA06_RueckArt"))
                        AnmTS = drta55("TA55_DatumTS")

                        ' The open order is closed with status "20". For dialog 7 no quantity is
                        ' requested, because AInputMenge is 0, so the quantity step below is
                        ' skipped.
                        Select Case drta22("TA22_Dialog")
                            Case 7
                                SubMe = 0
                                AInputMenge = 0
                                AFAStatus = "20"
                            Case Else
                                AFAStatus = "20"
                        End Select

                        REM 2 anmelden
                        REM Neu anmelden
                        drta06buchnew = drta06

                        ' The new order takes over the ScanFA value passed in by the caller.
                        AFANewScanFA = AScanFA

                        AInputMengeNew = 1
                        ' AFANewMeGes is the quantity already booked on the scanned order. It
                        ' decides whether one more piece completes it.
                        AFANewMeGes = GetIstMenge(drta06buchnew("TA06_BelegNr"))

                        AFANewStatus = "30"

                        Select Case drta06buchnew("TA22_Dialog")
                            Case 7
                                REM Eingabe Menge
                                AInputMengeNew = 1
                                AddMe = 1
                                ' For example, 4 booked with a target of 5 gives 4 + 1 >= 5, so
                                ' the new order gets "30". With 2 booked it stays "10".
                                If AFANewMeGes + AddMe >= drta06buchnew("TA06_Soll_Me") Then
                                    AFANewStatus = "30"
                                Else
                                    AFANewStatus = "10"
                                End If
                            Case Else
                        End Select
                    End If
                End If
            Else
                ' No order is open on the workplace, so only the scanned order is registered.
                ' AFANewMe reports the proposed quantity of 1 to the caller.
                drta06buchnew = drta06
                AFANewScanFA = AScanFA

                AInputMengeNew = 1
                AFANewMeGes = GetIstMenge(drta06buchnew("TA06_BelegNr"))

                AFANewStatus = "30"

                Select Case drta06buchnew("TA22_Dialog")
                    Case 7
                        REM Eingabe Menge
                        AInputMengeNew = 1
                        AFANewMe = 1
                        If AFANewMeGes + AFANewMe >= drta06buchnew("TA06_Soll_Me") Then
                            AFANewStatus = "30"
                        Else
                            AFANewStatus = "10"
                        End If
                    Case Else
                End Select

            End If
        End If

        ' The quantity step runs only when a quantity is still wanted. With the MDE display on,
        ' the good quantity is the workplace's MDE count, otherwise it is 0.
        If AInputMenge = 1 Then

            If showmde Then

                If AInputMenge = 1 Then
                    mengegut = MDEGetIstMenge(platz)
                End If
            End If
            AFAMeGut = mengegut

            Select Case drta06buch("TA22_Dialog")
                Case 7
                    ' For dialog 7 the good quantity is SubMe, normally 1, and any MDE count is
                    ' discarded.
                    AFAMeGut = SubMe
                Case Else
                    AInputMenge = 1
            End Select
        End If

        ' AFATS comes from AnmTS, which may have been moved to the last booking or to the open
        ' order's start. AFAEndeTS always holds the time of the call.
        AFATS = GetDate(3, AnmTS, G_SepDate, G_SepTime, True)
        AFAEndeTS = GetDate(3, AuftragsEndeTS, G_SepDate, G_SepTime, True)

        Return MsgText

    End Function

    REM -----------------------------------------------------------------------------
    REM Routine Kopfdaten ändern
    REM -----------------------------------------------------------------------------
    Public Shared Sub BuchTA55_3(ByVal AAufStat As String, ByVal ADatumTS As String, ByVal AEndeTS As String,
                                 ByVal APlatzIst As String, ByRef APersNr As Long,
                                 ByVal AMengeGut As Double,
                                 ByVal AMengeAus As Double,
                                 ByVal ATE As Double, ByVal ATRMan As Double,
                                 ByVal ATA11Nr As String, ByVal ACharge As String,
                                 ByVal AVal1 As Double, ByVal AVal2 As Double, ByVal AVal3 As Double,
                                 ByVal AVal4 As Double, ByVal AVal5 As Double, ByVal AScanFA As Integer)
        Dim ksql, BuchTagTS, BuchTS, BuchEndeTS As String
        ' This value is passed to the booking procedure as the stack number. It stays 0 unless a
        ' stack list is saved.
        Dim UA51Nr As Long = 0
        Dim dr951BD As DataRow = Nothing
        Dim drUA51 As Collection = Nothing
        ' ADatumTS must be a valid date string, or CDate throws before any database work is done.
        Dim datumTS As DateTime = CDate(ADatumTS)
        Dim dbc As IDbCommand = Nothing

        If SBSTools.G_Log >= 11 Then MsgLog("TA06BuchTA55Menge - kspr_TA55BuchAg",
                        "TermLog")

        BuchTS = ADatumTS
        BuchEndeTS = AEndeTS

        REM Buchungsdatum ggf. ändern
        If DataService.T951BD1LastSa(APersNr, datumTS, dr951BD, ktBuchung.NoVerbuchung, dbc) Then
            REM Tag gefunden, unter diesem Tag einbuchen
            BuchTagTS = GetDate(5, dr951BD("T951_TagId"), G_SepDate, G_SepTime, True)
        Else
            REM kein neuen Buchungssatz anlegen == Nachbuchung 
            BuchTagTS = GetDate(5, datumTS, G_SepDate, G_SepTime, True)
        End If

        If Not drUA51 Is Nothing Then
            REM FA-Stack mit Anbauteil
            UA51Nr = DataService.UA51_SaveMengenList(drUA51)
        End If

        ' The stored procedure takes its arguments by position, so the order of the appended
        ' values must match its parameter list. Text values have their quotes doubled. Doubles are
        ' converted with the current culture and then have the comma changed to a dot, so 12,5
        ' becomes 12.5.
        ksql = "exec KSMaster.dbo.kspr_TA55BuchAgV1 "
        ksql = ksql & "'" & G_Comp.Nr & "'"
        ksql = ksql & ",'" & Replace(BuchTS, "'", "''") & "'"

        REM Alle TA06-Attribute werden mit aktuellen Werten versorgt
        ksql = ksql & ",'" & drta06buch("TA06_FA_Nr") & "'"
        ksql = ksql & ",'" & drta06buch("TA06_FA_AgNr") & "'"
        ksql = ksql & ",'" & drta06buch("TA06_FA_Sort") & "'"
        ksql = ksql & ",'" & drta06buch("TA06_BelegNr") & "'"
        ksql = ksql & ",'" & Replace(APlatzIst, "'", "''") & "'"
        ksql = ksql & "," & APersNr.ToString
        ksql = ksql & ",''"
        ' BuchTagTS is the day of the matching T951 record when one is found, otherwise the day of
        ' the booking time itself.
        ksql = ksql & ",'" & BuchTagTS & "'"
        ksql = ksql & ",'UE'"
        ksql = ksql & ",'" & Replace(BuchEndeTS, "'", "''") & "'"
        ksql = ksql & "," & Replace(AMengeGut, ",", ".")
        ksql = ksql & "," & Replace(AMengeAus, ",", ".")
        ksql = ksql & ",'" & G_TerminalName & "'"
        ksql = ksql & "," & APersNr.ToString
        ksql = ksql & "," & UA51Nr.ToString
        ksql = ksql & "," & Replace(ATE, ",", ".")
        ksql = ksql & "," & Replace(ATRMan, ",", ".")
        ksql = ksql & ",'" & Replace(ATA11Nr, "'", "''") & "'"
        ksql = ksql & ",'" & Replace(ACharge, "'", "''") & "'"
        ksql = ksql & "," & Replace(AVal1, ",", ".")
        ksql = ksql & "," & Replace(AVal2, ",", ".")
        ksql = ksql & "," & Replace(AVal3, ",", ".")
        ksql = ksql & "," & Replace(AVal4, ",", ".")
        ksql = ksql & "," & Replace(AVal5, ",", ".")
        ksql = ksql & ",''"
        ksql = ksql & ",1"
        ksql = ksql & ",'0'"
        ksql = ksql & ",'" & Replace(AAufStat, "'", "''") & "'"
        ksql = ksql & ",'" & G_User.UserId & "'"
        ksql = ksql & "," & AScanFA.ToString

        If SBSTools.G_Log >= 11 Then MsgLog("TA06BuchTA55 - kspr_TA55BuchAg",
                        "TermLog")
        ' The booking runs directly, and there is no transaction spanning it and the follow-up
        ' calls below.
        SBSTools.SqlAccess.SQLDirect(ksql, "TA06BuchTA55Menge")

        ' Each booking is logged to TermLogFA as a line of semicolon-separated fields: time,
        ' person, workplace, document, good, scrap and status.
        Dim c As String = ";" & BuchTS
        c = c & ";" & APersNr.ToString & ";" & APlatzIst & ";" & drta06buch("TA06_Belegnr") & ";" & AMengeGut.ToString & ";" & AMengeAus.ToString & ";" & AAufStat
        MsgLog(c, "TermLogFA")
        If SBSTools.G_Log >= 11 Then MsgLog("TA06BuchTA55 - MSG0166",
                        "TermLog")

        ' ATA11Nr must not be Nothing, because Length is read. A non-empty value also books the
        ' attached part from the shared lagerort field.
        If ATA11Nr.Length > 0 Then
            UA11Insert(lagerort, ATA11Nr, datumTS, AMengeGut, drta06buch("TA06_BelegNr"), APersNr)
        End If

        ' Dialog 7 with a positive good quantity also posts that quantity through
        ' kspr_TA02InsertTrm. A quantity of 0 skips this step.
        If drta06buch("TA22_Dialog") = 7 And AMengeGut > 0 Then
            REM Nachbuchung UE bei Typ 7
            ksql = "exec ksmaster.dbo.kspr_TA02InsertTrm "
            ksql = ksql & "'" & G_Comp.Nr & "'"
            ksql = ksql & ",'" & drta06buch("TA06_FA_Nr") & "'"
            ksql = ksql & ",'" & drta06buch("TA06_FA_AgNr") & "'"
            ksql = ksql & "," & Replace(AMengeGut, ",", ".")
            ksql = ksql & "," & APersNr.ToString
            ksql = ksql & ",'" & G_TerminalName & "'"
            ksql = ksql & ",'" & G_User.UserId & "'"

            SBSTools.SqlAccess.SQLDirect(ksql, "TA06BuchTA55MengeTyp7")
        End If

    End Sub

    REM -----------------------------------------------------------------------------
    REM Routine Kopfdaten ändern
    REM -----------------------------------------------------------------------------
    Public Shared Sub BuchTA55_3_TL(ByVal AEndeTS As DateTime, ByVal AT905Nr As String)
        Dim ksql, BuchEndeTS As String

        ' The end time is formatted in the same style 3 that BuchTA55_0 uses for its timestamps.
        BuchEndeTS = GetDate(3, AEndeTS, G_SepDate, G_SepTime, True)

        ' Updates the workplace record through kspr_TL51Update with the end time, host name and
        ' user. The final argument is always 0.
        ksql = "exec ksmaster.dbo.kspr_TL51Update '" & G_Comp.Nr & "'"
        ksql = ksql & ",'" & Replace(AT905Nr, "'", "''") & "'"
        ksql = ksql & ",'" & BuchEndeTS & "'"
        ksql = ksql & ",'" & G_HostName & "'"
        ksql = ksql & ",'" & G_User.UserId & "'"
        ksql = ksql & ",0"

        SBSTools.SqlAccess.SQLDirect(ksql, "UpdateStörung")

    End Sub

    REM -----------------------------------------------------
    REM TA56 Buchung Zählerdaten bei Serien oder 'echten' Nacharbeit
    REM -----------------------------------------------------
    Public Shared Function BuchTA56_0(ByRef APlatz As String) As String

        Dim MsgText As String = ""
        Dim dialog As Integer = 0

        dialog = drta06("TA22_Dialog")
        If G_Log = 11 Then S995Log(JobID, G_TerminalName, "TA06BuchTA56",
                     drta06("TA06_BelegNr"), Nothing)

        ' Only counter dialogs (8) go on. Any other dialog returns "kein Zähler" and leaves APlatz
        ' and drta56 unchanged.
        If drta06("TA22_Dialog") <> 8 Then
            MsgText = "kein Zähler"
            Return MsgText
        End If

        REM Zählerstand Platz
        If drta06("TA22_Typ") = "9" Then
            MsgText = ""
        End If
        ' Type "99" returns the message code MSG0172, but the workplace and the last counter
        ' record are still loaded below.
        If drta06("TA22_Typ") = "99" Then
            MsgText = "MSG0172"
        End If

        ' APlatz returns the target workplace to the caller. The shared drta56 receives the last
        ' counter record for that workplace and document.
        APlatz = drta06("TA06_Platz_Soll")
        drta56 = TA56Last(APlatz, drta06("TA06_BelegNr"))

        Return MsgText

    End Function

    REM Neuer Zählerwert TA56, Insert in Tabelle
    REM TA56 Buchung Zählerdaten bei Serien oder 'echten' Nacharbeit
    REM -----------------------------------------------------
    Public Shared Sub BuchTA56_3(ByVal AAufStat As String, ByVal ADatumTS As String, ByVal APlatzIst As String, ByRef APersNr As Long,
                                 ByVal AMengeGut As Double,
                                 ByVal AMengeAus As Double,
                                 ByVal ATE As Double, ByVal ATRMan As Double,
                                 ByVal ATA11Nr As String, ByVal ACharge As String,
                                 ByVal AVal1 As Double, ByVal AVal2 As Double, ByVal AVal3 As Double,
                                 ByVal AVal4 As Double, ByVal AVal5 As Double, ByVal AScanFA As Integer)
        Dim ksql, BuchTS, BuchEndeTS As String
        Dim lagerortvon As String
        Dim drUA51 As Collection = Nothing

        ' Attached parts booked here always come from storage location "01", unlike BuchTA55_3,
        ' which uses the shared lagerort.
        lagerortvon = "01"

        REM Buchungsdatum ggf. ändern
        BuchTS = GetDate(3, CDate(ADatumTS), G_SepDate, G_SepTime, True)
        ' BuchEndeTS uses style 5, the same as BuchTagTS in BuchTA55_3. It serves as the end value
        ' here and as the T951_TagId key below.
        BuchEndeTS = GetDate(5, CDate(ADatumTS), G_SepDate, G_SepTime, True)

        ' AVal1 is stored as the counter value next to the good quantity. The other value
        ' parameters are only used by the quantity booking below.
        ksql = "exec ksmaster.dbo.kspr_TA56Insert "
        ksql = ksql & "'" & G_Comp.Nr & "'"
        ksql = ksql & ",'" & Replace(APlatzIst, "'", "''") & "'"
        ksql = ksql & ",'" & drta06("TA06_BelegNr") & "'"
        ksql = ksql & ",'" & BuchTS & "'"
        ksql = ksql & ",'" & BuchEndeTS & "'"
        ksql = ksql & "," & Replace(AVal1, ",", ".")
        ksql = ksql & "," & Replace(AMengeGut, ",", ".")
        ksql = ksql & "," & APersNr.ToString
        ksql = ksql & ",'" & G_TerminalName & "'"
        ksql = ksql & ",'" & G_User.UserId & "'"

        If G_Log >= 11 Then MsgLog("TA06BuchTA56 - kspr_TA56Insert",
                         "TermLog")
        SBSTools.SqlAccess.SQLDirect(ksql, "TA06BuchTA56  kspr_TA56Insert")

        ' Counter bookings go to their own log, TermLogZA, with the counter value written out.
        Dim c As String = ";" & ADatumTS
        c = c & ";" & APersNr.ToString & ";" & APlatzIst & ";" & drta06("TA06_Belegnr") & "; Menge=" & AMengeGut.ToString & "; ZaehlerWert (Val1) =" & AVal1.ToString
        MsgLog(c, "TermLogZA")

        ' Steps run in order: book the quantity with the same time as start and end, book any
        ' attached part, then mark the day's records.
        If Not drta06 Is Nothing Then

            REM Buchung der Menge
            TA06BuchTA55Menge_TA56(drta06, drUA51, AAufStat, CDate(ADatumTS), CDate(ADatumTS), APlatzIst, APersNr, AMengeGut, AMengeAus,
                                   ATE, ATRMan, ATA11Nr, ACharge, AVal1, AVal2, AVal3, AVal4, AVal5, AScanFA)

            REM Buchung des Anbauteils
            If ATA11Nr.Length > 0 Then
                UA11Insert(lagerortvon, ATA11Nr, CDate(ADatumTS), AMengeGut, drta06("TA06_BelegNr"), APersNr)
            End If
            REM T951 nach UE
            ksql = "update T951_Buchungsdaten set T951_Status = 'UE' where "
            ' This marks every T951 row of the company, day key and workplace as UE, whoever
            ' booked it.
            ksql = ksql & "T951_FirmaNr = '" & G_Comp.Nr & "'"
            ksql = ksql & " and T951_TagId ='" & BuchEndeTS & "'"
            ksql = ksql & " and T951_Arbist ='" & Replace(APlatzIst, "'", "''") & "'"
            If G_Log >= 11 Then MsgLog("TA06BuchTA56 - T951 Status=UE",
                             "TermLog")
            SBSTools.SqlAccess.SQLDirect(ksql, "TA06BuchTA56 T951 Status=UE")


        End If

    End Sub


End Class
