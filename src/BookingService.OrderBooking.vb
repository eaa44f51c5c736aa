' Checks, posts and reverses order bookings. BuFANr0Status works out a message code from the
' current kt100_Var.drta06 row. BuchTA51_0 derives the start timestamp and quantity status from
' the terminal's last booking, and may cancel that booking instead. BuchTA51_3 writes the booking
' through DataService.TA50Write, then updates the document status and quantities, and can insert a
' stock movement. BuchTA51_4_Cancel and TA06BuchCancel add a status "25" correction to a person's
' last booking. Every step logs through S995Log, but only when G_Log is 11.
Imports SBSTools.SysVar
Imports SBSTools.SysVar.CheckOptVar
Imports kt002_persnr.kt002Smart

Imports SBSTools
Imports SBSTools.SysVar.CompVar
Imports System.Data.SqlClient

Partial Public Class BookingService

#Region "Funktionen"
#Region "TAXX_HB+K Neu"

    '---- TA06 ---------------------------------------------

    '   Status berechnen

    Public Shared Function BuFANr0Status(ByRef AGlobal As Integer) As String
        ' An empty result means the checks found nothing to report; otherwise it holds a message
        ' code.
        Dim esg As String = ""


        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchTA55", kt100_Var.drta06("TA06_BelegNr"), Nothing)

        ' Status "0" skips this check. Statuses "1" and "2" give a message only for one specific
        ' customer key, so every other customer passes.
        If kt100_Var.drta06("TA06_Auf_Stat") <> "0" Then
            Select Case kt100_Var.drta06("TA06_Auf_Stat")
                Case "1", "2"

                    Select Case G_KUNDENKN.ToUpper
                        Case "WELNONIX"
                            esg = "MSG0127" ' Auftrag ist noch im offene!
                        Case Else
                    End Select

                Case "3", "9"
                    esg = "MSG0128" ' DocNo kann nicht gebucht werden.
                Case "4"
                    esg = "MSG0170" 'Auftrag wurde im Zuschauermodus abgearbeitet!
            End Select
        End If

        ' This runs after the status check and overrides it. Type "9" clears any message, and "99"
        ' forces MSG0172. For example, status "3" with type "9" returns "".
        Select Case kt100_Var.drta06("TA22_Typ")
            Case "9"
                esg = ""

            Case "99"
                esg = "MSG0172"

        End Select
        ' AGlobal is set on every path, even when a message code is returned.
        AGlobal = kt100_Var.drta06("TA21_Global")
        Return esg

    End Function

    '---- TA52 ---------------------------------------------


    Public Shared Function BuchTA51_0(ATA22Dauer As Integer, ByRef ATSAnf As String, ByRef AStatusMenge As String) As String
        ' Returns "" unless a duration 2 cancellation happens; the real results come back through
        ' ATSAnf and AStatusMenge.
        Dim esg As String = ""
        Dim sErg As String = ""
        Dim dr As DataRow
        ' ATSAnf must be a parseable date string. It is reformatted and written back at the end.
        Dim dtTS As Date = ATSAnf
        AStatusMenge = "10"

        sErg = BookingRow("TA22_Typ")

        ' With a positive duration, a TA22_FAEnde above zero sets the quantity status to "30".
        If ATA22Dauer > 0 Then
            If BookingRow("TA22_FAEnde") > 0 Then
                AStatusMenge = "30"
            Else
                If AStatusMenge = "30" Or AStatusMenge = "31" Then AStatusMenge = "25"
            End If
        End If


        ' Only durations 1 to 3 look up the last booking on the terminal's T910_Nr. Other values
        ' just get ATSAnf reformatted.
        If ATA22Dauer = 1 Or ATA22Dauer = 2 Or ATA22Dauer = 3 Then
            If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA06BuchTA51 TA51LastBook", BookingRow("TA06_BelegNr"), TerminalRow)
            dr = TA51LastBook(TerminalRow("T910_Nr"))

            If Not dr Is Nothing Then
                If ATA22Dauer = 1 Then
                    If ATA22Dauer = 1 Then
                        ' Duration 1 starts one second after the last booking's DatumTS, so
                        ' 08:15:00 becomes 08:15:01. The status is "30", or "25" when TA22_FAEnde
                        ' is 0.
                        dtTS = dr("DatumTS")
                        dtTS = dtTS.AddSeconds(1)
                        AStatusMenge = "30"
                        ATSAnf = DateFormatter.GetDate(3, dtTS, G_SepDate, G_SepTime, True)
                        If BookingRow("TA22_FAEnde") = 0 Then AStatusMenge = "25"
                    End If

                End If

                ' Duration 2 applies when the last terminal booking belongs to the same document
                ' and its status string sorts below "20". That booking is cancelled and a fixed
                ' text is returned at once, so ATSAnf is not reformatted on this path.
                If ATA22Dauer = 2 Then
                    If dr("TA51_BelegNr") = BookingRow("TA06_BelegNr") And
                       dr("TA51_Auf_Stat") < "20" Then
                        TA06BuchCancel(dtTS, TerminalRow("T910_Nr"))
                        'Begrenzung auf Start ist zulässig Buchung wird storniert.
                        esg = "FA Buchen;GK-Buchung beendet;;"
                        Return esg
                    End If
                End If

                ' Duration 3 keeps the given timestamp and only picks status "30" or "25" from
                ' TA22_FAEnde.
                If ATA22Dauer = 3 Then
                    If BookingRow("TA22_FAEnde") > 0 Then
                        AStatusMenge = "30"
                    Else
                        AStatusMenge = "25"
                    End If
                End If

            End If
        End If
        ' ATSAnf is always rewritten in format 3 from dtTS, so callers get a normalised string
        ' even when the time did not change.
        ATSAnf = DateFormatter.GetDate(3, dtTS, G_SepDate, G_SepTime, True)

        Return esg

    End Function

    Public Shared Function BuchTA51_3(ADate As String, APersNr As Long, AFANr As String, ABelegNr As String, AStatus As String, AEntl As String, AArbPlatz As String,
                                      ATE As Double, ATR As Double, AZus As Double, AMengeIstGut As Double, AMengeIstAus As Double, ATRMan As Double,
                                      ATA11Nr As String, ACharge As String, AVal1 As Double, AVal2 As Double, AVal3 As Double, AVal4 As Double, AVal5 As Double,
                                      AFAArt As String, AAnfangTS As String) As String
        ' The result is always "". Failures in the called writers are not turned into a message
        ' here.
        Dim esg As String = ""
        Dim bs As MsgSuppress

        Dim BuArt As String = "P"
        Dim dr As DataRow

        Dim sqlcmdd As String = ""

        Dim sLager As String = lagerort
        Dim dr1 As DataRow = Nothing
        Dim tsdatum As String
        Dim tsdat As DateTime
        Dim MglID As Long
        Dim dtDatum As Date
        Dim dtTimeStampStart As Date

        Dim MengenListe As Collection = Nothing

        dtDatum = ADate
        dtTimeStampStart = AAnfangTS

        ' Messages are hidden for the whole posting and the saved setting is restored before
        ' returning.
        bs = G_MsgSuppress
        G_MsgSuppress = MsgSuppress.z01MsgUnsichtbar

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch", ABelegNr, Nothing)

        ' For a status below "20", BuArt stays "P" only while TA55GetLast finds no earlier "1"
        ' entry for the document. Otherwise it is cleared.
        If AStatus < "20" Then
            dr = TA55GetLast(ABelegNr, "1")
            If Not dr Is Nothing Then BuArt = ""
        End If

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch T951BD1LastSa", ABelegNr, Nothing)

        If Not MengenListe Is Nothing Then MglID = UA51_SaveMengenList(MengenListe)
        ' The day id comes from the person's last T951 record for the date when one exists, and
        ' from the booking date otherwise.
        If T951BD1LastSa(APersNr, dtDatum, dr1, ktBuchung.Produktiv) Then
            tsdatum = DateFormatter.GetDate(5, dr1("T951_TagId"), G_SepDate, G_SepTime, True)
        Else
            tsdatum = DateFormatter.GetDate(5, dtDatum, G_SepDate, G_SepTime, True)
        End If

        ' Characters 1-2, 4-5 and 7-10 of the format 5 text are passed to SetDate. The result is a
        ' date built from those parts alone, without the time of day.
        tsdat = DateFormatter.SetDate(Mid(tsdatum, 1, 2), Mid(tsdatum, 4, 2), Mid(tsdatum, 7, 4), G_SepDate, G_SepTime)

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch TA50Write", ABelegNr, Nothing)

        Call DataService.TA50Write(dtDatum, APersNr, tsdat, ABelegNr, "", AEntl, AArbPlatz, ATE, ATR, AZus, AMengeIstGut, AMengeIstAus, AStatus, "", APersNr, 0, AFAArt,
                                  "", BuArt, dtTimeStampStart, "", MglID, ATRMan,
                                  ATA11Nr, ACharge, AVal1, AVal2, AVal3, AVal4, AVal5, , kt100_Var.XmlConfigS903)


        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch TA06SetStatusBelegNr", ABelegNr, Nothing)

        ' The document status is set only after TA50Write has stored the booking.
        Call TA06SetStatusBelegNrN(dtDatum, APersNr, ABelegNr, AStatus, AArbPlatz)


        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch kspr_TA06UpdateMenge", ABelegNr, Nothing)
        ' Single quotes are doubled, and decimal commas become points so the numbers are valid SQL
        ' literals; for example, 12,5 becomes 12.5.
        sqlcmdd = "exec KSMaster.dbo.kspr_TA06UpdateMenge "
        sqlcmdd &= "'" & Replace(G_Comp.Nr, "'", "''") & "' "
        sqlcmdd &= ",'" & Replace(ABelegNr, "'", "''") & "'"
        sqlcmdd &= "," & Replace(AMengeIstGut, ",", ".")
        sqlcmdd &= "," & Replace(AMengeIstAus, ",", ".")
        SqlAccess.SQLDirect(sqlcmdd, "kt001_TA51Buch")


        ' A stock entry at lagerort is written only when an item number is given and the good
        ' quantity is nonzero. Scrap alone writes none.
        If ATA11Nr.Length > 0 And AMengeIstGut <> 0 Then
            sLager = lagerort
            If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch UA11Insert", ABelegNr, Nothing)
            UA11Insert(sLager, ATA11Nr, dtDatum, AMengeIstGut, ABelegNr, APersNr)
        End If


        G_MsgSuppress = bs
        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "kt001_TA51Buch End", ABelegNr, Nothing)


        Return esg

    End Function

    ''' <summary>
    ''' Same steps as TA06BuchCancel, but public and taking the date as a string that must convert
    ''' to Date.
    ''' </summary>
    Public Shared Sub BuchTA51_4_Cancel(ByVal ADate As String, ByVal APersNr As Long)
        Dim dr As DataRow = Nothing
        Dim dtDatum As Date = ADate

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel TA51GetLastBuch", APersNr.ToString, Nothing)

        ' The last booking is looked up at the current time. ADate is only used for the rows that
        ' are written.
        dr = TA51GetLastBuch(Now, APersNr)

        If Not dr Is Nothing Then

            If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel TA50Write", APersNr.ToString, Nothing)

            ' Only productive ("P") bookings in status "10" or "11" get a correction. It reuses
            ' the last booking's document, work place, charge and values, with status "25".
            If (dr("TA51_Auf_Stat") = "10" Or dr("TA51_Auf_Stat") = "11") And dr("TA51_BuArt") = "P" Then
                ''Korektur der letzten Buchung
                Call TA50Write(dtDatum, APersNr, dr("TA51_TagId"), dr("TA51_BelegNr"), "", dr("TA51_Entlohnung"), dr("TA51_Platz_Ist"), dr("TA51_Soll_TE"),
                               0, 0, 1, 0, "25", G_TerminalName, 0, 0,
                               "", "", "P", dr("TA51_AnfangTS"), , , , ,
                               dr("TA51_Charge"), dr("TA51_Wert1"), dr("TA51_Wert2"), dr("TA51_Wert3"), dr("TA51_Wert4"), dr("TA51_Wert5"))

                If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel TA06SetStatusBelegNr", APersNr.ToString, Nothing)

                ''Setzen des Virtuellen PGs 0 (RessNr und Status 25)
                Call TA06SetStatusBelegNrN(dtDatum, APersNr, dr("TA51_BelegNr"), "25", dr("TA51_Platz_Ist"))
            End If
        End If

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel End", APersNr.ToString, Nothing)

    End Sub


    ''' <summary>
    ''' Called from BuchTA51_0 for duration 2 with a Date already parsed. Apart from that, it
    ''' behaves like BuchTA51_4_Cancel.
    ''' </summary>
    Private Shared Sub TA06BuchCancel(ByVal ADate As Date, ByVal APersNr As Long)
        Dim dr As DataRow = Nothing

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel TA51GetLastBuch", APersNr.ToString, Nothing)

        dr = TA51GetLastBuch(Now, APersNr)

        If Not dr Is Nothing Then

            If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel TA50Write", APersNr.ToString, Nothing)


            If (dr("TA51_Auf_Stat") = "10" Or dr("TA51_Auf_Stat") = "11") And dr("TA51_BuArt") = "P" Then
                ''Korektur der letzten Buchung
                Call TA50Write(ADate, APersNr, dr("TA51_TagId"), dr("TA51_BelegNr"), "", dr("TA51_Entlohnung"), dr("TA51_Platz_Ist"), dr("TA51_Soll_TE"),
                               0, 0, 1, 0, "25", G_TerminalName, 0, 0,
                               "", "", "P", dr("TA51_AnfangTS"), , , , ,
                               dr("TA51_Charge"), dr("TA51_Wert1"), dr("TA51_Wert2"), dr("TA51_Wert3"), dr("TA51_Wert4"), dr("TA51_Wert5"))

                If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel TA06SetStatusBelegNr", APersNr.ToString, Nothing)

                ''Setzen des Virtuellen PGs 0 (RessNr und Status 25)
                Call TA06SetStatusBelegNrN(ADate, APersNr, dr("TA51_BelegNr"), "25", dr("TA51_Platz_Ist"))
            End If
        End If

        If G_Log = 11 Then S995Log(kt100_Var.JobId, G_TerminalName, "TA06BuchCancel End", APersNr.ToString, Nothing)


    End Sub

#End Region

#End Region


End Class
