' The terminal's part, short: start-up with SBSTools.ini beside the program, then each number
' (the arguments, else the lines of standard input) scanned as the terminal does.
Imports kt002_persnr
Imports SBSTools

''' <summary>
''' Reads numbers from the command-line arguments, or else from the lines of standard input, and
''' sends each one through the same steps a terminal scan takes. First it hooks every BookingService
''' event to a console line and loads the service and terminal configuration. Scan then passes each
''' number through ShowNumber, Pruef_PNr and Pruef_PNrFkt. A booking is worked out, written and
''' cleared up only when the chosen action is ktacBuchung. Scan then prints every message text that
''' was collected.
''' </summary>
Module Program

    Sub Main(ByVal AArgs As String())
        AddHandler BookingService.DoSKEnd, Sub(S) Console.WriteLine("Event DoSKEnd")
        AddHandler BookingService.DoSKTA06End, Sub(S) Console.WriteLine("Event DoSKTA06End")
        AddHandler BookingService.DoSKVersion, Sub(S) Console.WriteLine("Event DoSKVersion")
        AddHandler BookingService.DoSKShowLog, Sub(S) Console.WriteLine("Event DoSKShowLog")
        AddHandler BookingService.DoSKKorr, Sub(S) Console.WriteLine("Event DoSKKorr")
        AddHandler BookingService.DoSKShowHelp, Sub(S) Console.WriteLine("Event DoSKShowHelp")
        AddHandler BookingService.DoSKSetLog, Sub(S, V) Console.WriteLine("Event DoSKSetLog " & V)
        AddHandler BookingService.DoSKUser, Sub(S, V) Console.WriteLine("Event DoSKUser " & V)
        AddHandler BookingService.DoSKScan, Sub(S, V) Console.WriteLine("Event DoSKScan " & V)
        AddHandler BookingService.DoSKMan, Sub(S, V) Console.WriteLine("Event DoSKMan " & V)
        AddHandler BookingService.DoSKShowInfo, Sub(S, V) Console.WriteLine("Event DoSKShowInfo " & V)
        AddHandler BookingService.DoSKNetwork, Sub(S, V) Console.WriteLine("Event DoSKNetwork " & V)

        BookingService.Init()
        BookingService.InitTermConfig()
        Console.WriteLine("Terminal " & BookingService.TerminalNr & ", " & AppContext.G_Comp.Name1 &
                          ", database " & If(SysVar.G_NetworkExist, "reached", "not reached"))
        Dim lNumbers As IEnumerable(Of String) = AArgs
        ' Splitting on both CR and LF with RemoveEmptyEntries accepts either kind of line ending
        ' and drops blank lines.
        If AArgs.Length = 0 Then lNumbers = Console.In.ReadToEnd.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each lNumber As String In lNumbers
            Scan(lNumber)
        Next
    End Sub

    Private Sub Scan(ByVal ANumber As String)
        Dim lCheckFA As Boolean, lSA As String = "", lFunction As Integer = BuFunction.KgFunction
        Dim lAction As Integer = ktAction.ktacIgnore, lFkt1 As String = ""
        Dim lMsg As String = "", lMsgFkt As String = "", lMsgDlg As String = ""
        Dim lMsgBuch As String = "", lMsgZeit As String = "", lMsgPers As String = ""
        Console.WriteLine("Scan " & ANumber)
        Dim lNr As String = BookingService.ShowNumber(ANumber, "", BookingService.ScanType, False, False, "", lCheckFA, lSA)
        ' An empty result or one starting with "#" ends the scan without printing anything.
        If lNr.Length = 0 OrElse lNr.StartsWith("#") Then Return
        ' The Prefix is blanked on every scan, so HandleKgFunction always sees an empty prefix.
        clv_FktParams.Put("", "Prefix")
        If Not BookingService.Pruef_PNr(lCheckFA, lNr, lSA, lFunction) Then Return
        ' ASerial is passed as True. For KgFunction with X998_KGDIREKT 1 and an empty lFkt1, this
        ' yields ktacBuchung, and 0 yields ktacIgnore.
        BookingService.Pruef_PNrFkt(lNr, lFunction, BookingService.ScanType, lSA, lAction, 0, True, lFkt1, lMsg, lMsgFkt, lMsgDlg)
        If lAction = ktAction.ktacBuchung Then
            Dim lKst As String = "", lPlatz As String = "", lTagId As String = "", lKstK As Integer
            lMsg = BookingService.PNR_Buch(lSA, lKst, "", "", lPlatz, lTagId, lKstK)
            ' PNR_Buch returns a message key. The write runs only when that key is empty, so
            ' MSG0120 skips it.
            If lMsg.Length = 0 Then BookingService.PNR_Buch3(lTagId, lSA, lKst, lPlatz, "", "", 0)
            ' This runs even when the write was skipped. With ADlgPos 1, it fills the booking
            ' texts and clears the person and order rows.
            BookingService.PNR_Buch4Clear(1, lNr, lSA, lPlatz, lAction, False, lFkt1, lMsgFkt, lMsgBuch, lMsgZeit, lMsgPers)
        End If
        For Each lText As String In {lMsgFkt, lMsgDlg, lMsgBuch, lMsgZeit, lMsgPers}
            If lText.Trim.Length > 0 Then Console.WriteLine("  " & lText.Trim)
        Next
        If lMsg.Length > 0 Then
            ' lMsg holds a message key, which is shown together with its MSGSYS text after
            ' variable substitution.
            Console.WriteLine("  " & lMsg & ": " & DateFormatter.ParseVar(DataService.GetText(SysVar.Gs_LANG, "MSGSYS", lMsg, XmlConfigS903, Nothing, ""), AppContext.GCL_Vars))
        End If
    End Sub

End Module
