' Reads the terminal's X998_ parameters from kt100_Var.clv_TrmParams into shared fields of
' BookingService and SysVar. It also registers the global variable containers, recognises shortkey
' input and tracks whether the network is reachable. InitTermConfigVars dereferences clv_TrmParams
' from its first statement, so that parameter set must be loaded before it runs. Flag keys are
' applied only when the value is present and non-empty. Numeric keys guarded by IsNumeric keep
' their previous value when the entry is not numeric. Keys read inside Try blocks fall back to a
' fixed default only when conversion throws. CheckNetwork compares the previous
' SysVar.G_NetworkExist with a fresh check and reports whether it changed.
Imports SBSTools
Imports ks800_Print

Partial Public Class BookingService

#Region "Global"

    'Schalter ob Codierte Autentifizierung stattfinden soll

    'Schalter ob eine Ausweiskarte für Autentifizierung verwendet werden soll

    'Klasse für Netzwerk und Dateiverwaltung

    'MDE Anzeigen

    'Kommen Gehen Anzeigen

    'Alle Plätze anzeigen

    ' Uhrzeit anzeigen

    'Nur ein Programm zu einem Zeitpunkt erlauben

    ''' <summary>
    ''' InitTermConfigVars - Termialspezifische Variablen holen
    ''' </summary>
    Private Shared Sub InitTermConfigVars()
        Dim sVal As String
        Dim iVal As String

        'using or not using ffunc
        kt100_Var.ScanTyp = kt100_Var.kt001_GetScannerTyp(kt100_Var.clv_TrmParams)

        'hier neue Config Variable holen
        If kt100_Var.clv_TrmParams.GetValue("X998_FAENDE") IsNot Nothing Then
            iVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_FAENDE"))
            If IsNumeric(iVal) Then
                ' IsNumeric also accepts decimal text, and CInt then rounds it, so an entry of
                ' "2.7" sets faendecheck to 3.
                faendecheck = CInt(iVal)
            End If
        End If

        If kt100_Var.clv_TrmParams.GetValue("X998_FATAB") IsNot Nothing Then
            ' fatabtarget and passwordchar change only when their key exists; otherwise they keep
            ' whatever value they already held.
            fatabtarget = CStr(kt100_Var.clv_TrmParams.GetValue("X998_FATAB"))
        End If

        If kt100_Var.clv_TrmParams.GetValue("X998_PASSWORD") IsNot Nothing Then
            passwordchar = CStr(kt100_Var.clv_TrmParams.GetValue("X998_PASSWORD"))
        End If

        'Autentifizierung KEINE ? Karte,Tastatur,kein Kaertchen nötig
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_PERSCARD"))
        ' CStr of a missing entry yields Nothing, so both the Nothing check and the length check
        ' are needed before StrToBool is called; a missing or empty value leaves perscard
        ' unchanged.
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                perscard = BoolConverter.StrToBool(sVal)
            End If
        End If

        'hier neue Config Variable holen
        iVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_TAETIGKEIT"))
        If iVal IsNot Nothing Then
            If IsNumeric(iVal) Then
                taetigkeit = CInt(iVal)
            End If
        End If

        If kt100_Var.clv_TrmParams.GetValue("X998_PLATZ") IsNot Nothing Then
            t905nrterm = CStr(kt100_Var.clv_TrmParams.GetValue("X998_PLATZ"))
        End If

        If kt100_Var.clv_TrmParams.GetValue("X998_ShowMDE") IsNot Nothing Then
            iVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_ShowMDE"))
            If IsNumeric(iVal) Then
                mdetyp = CInt(iVal)
                ' mdetyp keeps the number itself and showmde is derived from it: "2" gives mdetyp
                ' 2 and showmde True, while "0" or a negative value gives False.
                If mdetyp > 0 Then
                    showmde = True
                Else
                    ' keep mde anzeige aus
                    showmde = False
                End If
            End If
        End If

        ' UserId error aus termparams
        iVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_NR"))
        ' This fallback applies only to the user id. For example, "07" gives UserId "T07", "123"
        ' gives "T12" because Mid keeps two characters, and a missing key gives "TRM".
        If iVal Is Nothing OrElse iVal.Length = 0 Then
            iVal = "RM"
        End If
        SBSTools.AppContext.G_User.UserId = "T" + Mid(iVal, 1, 2)
        SBSTools.AppContext.G_User.Name = "Terminal " + kt100_Var.clv_TrmParams.GetValue("X998_NR")

        ' Name and TerminalNr use the raw X998_NR value, not the "RM" fallback, so with no X998_NR
        ' key TerminalNr is Nothing while UserId is "TRM".
        TerminalNr = CStr(kt100_Var.clv_TrmParams.GetValue("X998_NR"))

        'Größenänderung zulaessig
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_SIZEABLE"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                sizeable = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Zeit anzeigen
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_SHOWCLOCK"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                showclock = BoolConverter.StrToBool(sVal)
            End If
        End If

        'SoftNummerntastatur
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_SOFTNUM"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                SoftNumber = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Nachrichten komm/geh anzeigen
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_ShowMsgGeht"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                showmsggeht = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Route Menu nach einscan
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_AllowRoute"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                t905allowroute = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Route Menu nach einscan
        Try
            ' CInt of a missing entry returns 0 without throwing, so the catch only handles
            ' non-numeric text; both cases end with routedialog at 0.
            routedialog = CInt(kt100_Var.clv_TrmParams.GetValue("X998_RouteMsg"))

        Catch ex As Exception
            routedialog = 0
        End Try

        'nach abschließendem Kommen/Gehen ausloggen
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_LogOff"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                logoff = BoolConverter.StrToBool(sVal)
            End If
        End If

        'alle Plätze zur Auswahl anzeigen
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_ShowAllPlatz"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                showallplatz = BoolConverter.StrToBool(sVal)
            End If
        End If

        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_InfoPZEFull"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                infostatusfull = BoolConverter.StrToBool(sVal)
            End If
        End If

        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_InfoBDEFull"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                infobdefull = BoolConverter.StrToBool(sVal)
            End If
        End If

        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_Beep"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                soundbeep = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Verhalten nach Hauptmenue, Buchung
        Try
            ' Because CInt of Nothing is 0, a missing X998_BOOKTIME sets tsshowbuch to 0. The
            ' default of 7 applies only when the entry holds text that cannot be converted. The
            ' same holds for every timeout read below.
            tsshowbuch = CInt(kt100_Var.clv_TrmParams.GetValue("X998_BOOKTIME"))
        Catch ex As Exception
            tsshowbuch = 7
        End Try

        Try
            tsfktpers = CInt(kt100_Var.clv_TrmParams.GetValue("X998_BOOKEXT"))
        Catch ex As Exception
            tsfktpers = 15
        End Try

        Try
            tstbinput = CInt(kt100_Var.clv_TrmParams.GetValue("X998_BOOKINP"))
        Catch ex As Exception
            tstbinput = 5
        End Try

        ' Timeout Network
        Try
            ' The network, master data and config intervals all fall back to 900 when their
            ' entries cannot be converted.
            tstbnetwork = CInt(kt100_Var.clv_TrmParams.GetValue("X998_NETWORK"))
        Catch ex As Exception
            tstbnetwork = 900
        End Try

        Try
            tstbstamm = CInt(kt100_Var.clv_TrmParams.GetValue("X998_UPDSTAMM"))
        Catch ex As Exception
            tstbstamm = 900
        End Try

        Try
            tstbconfig = CInt(kt100_Var.clv_TrmParams.GetValue("X998_UPDCONFIG"))
        Catch ex As Exception
            tstbconfig = 900
        End Try

        Try
            ' waittimeLen falls back to 30, and tstshowinfo to 7, under the same rule.
            waittimeLen = CInt(kt100_Var.clv_TrmParams.GetValue("X998_TIMESCREEN2"))
        Catch ex As Exception
            waittimeLen = 30
        End Try

        Try
            tstshowinfo = CInt(kt100_Var.clv_TrmParams.GetValue("X998_SHOWINFO"))
        Catch ex As Exception
            tstshowinfo = 7
        End Try

        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_ShowTag"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                showtag = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Nur ein Programm zu einem Zeitpunkt erlauben
        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_RunSingle"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                runsingle = BoolConverter.StrToBool(sVal)
            End If
        End If

        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_GKEndCheck"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                gkendcheck = BoolConverter.StrToBool(sVal)
            End If
        End If

        Try
            ' The colours are stored without conversion, so ColorGk and farbeplatz hold whatever
            ' object GetValue returns; the catch resets them to Nothing only if the read itself
            ' throws.
            ColorGk = kt100_Var.clv_TrmParams.GetValue("X998_FarbeGK")

        Catch ex As Exception
            ColorGk = Nothing

        End Try

        Try
            farbeplatz = kt100_Var.clv_TrmParams.GetValue("X998_FarbePlatz")

        Catch ex As Exception
            farbeplatz = Nothing

        End Try

        sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_FARueckEnd"))
        If sVal IsNot Nothing Then
            If sVal.Length > 0 Then
                farueckend = BoolConverter.StrToBool(sVal)
            End If
        End If

        'Liest das Schalterbit Scan auf NP, steht auf Namen oder Personalnr
        If kt100_Var.clv_TrmParams IsNot Nothing Then
            ' Unlike the other switches, this one is written to the shared SysVar.G_ScanCardNo
            ' rather than to a BookingService field.
            sVal = CStr(kt100_Var.clv_TrmParams.GetValue("X998_ScanCardNo"))
            If sVal IsNot Nothing Then
                If sVal.Length > 0 Then
                    SysVar.G_ScanCardNo = BoolConverter.StrToBool(sVal)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' InitGlobalVars - Vars with Loaders
    ''' </summary>
    Public Shared Sub InitGlobalVars()

        ' The five shared containers are appended in a fixed order: Global, GCLV, Msg, Print and
        ' Hlp.
        SBSTools.AppContext.GCL_Vars.Add(SBSTools.AppContext.GCLV_Global)
        SBSTools.AppContext.GCL_Vars.Add(SBSTools.AppContext.GCLV)
        SBSTools.AppContext.GCL_Vars.Add(SBSTools.AppContext.GCLV_Msg)
        SBSTools.AppContext.GCL_Vars.Add(SBSTools.AppContext.GCLV_Print)
        SBSTools.AppContext.GCL_Vars.Add(SBSTools.AppContext.GCLV_Hlp)

    End Sub

    ''' <summary>
    ''' Checknumber_isshortkey - Shortkeys oder Prefix
    ''' </summary>
    ''' <param name="ANumber">String</param>
    ''' <returns>Boolean</returns>
    Private Shared Function Checknumber_isshortkey(ByVal ANumber As String) As Boolean
        ' The three Select blocks are independent, and a match in any of them sets the result to
        ' True. Nothing resets it, and the input is upper-cased first, so matching ignores case.
        ' ANumber must not be Nothing, because ToUpper is called on it.
        Dim lv_isshortkey As Boolean = False
        Select Case ANumber.ToUpper
            Case "#SCANON", "#SCANOFF", "#MANON", "#MANOFF", "#VERSION", "#SHOWINFO", "#SHOWLOG", "#KORE"
                lv_isshortkey = True
            Case "#HELP"
                lv_isshortkey = True
            ' "END" and "TA06END" match only as the whole input, not as prefixes.
            Case "END", "TA06END"
                lv_isshortkey = True
        End Select

        Select Case Mid(ANumber.ToUpper, 1, 7)
            ' Any input beginning with "#SETLOG" counts, so "#setlog5" is a shortkey.
            Case "#SETLOG"
                lv_isshortkey = True
        End Select

        Select Case Mid(ANumber.ToUpper, 1, 4)
            ' Mid keeps four characters, so the three-character codes match only when the whole
            ' input is exactly that long. "#SB" matches, but "#SB1" does not, while "#SBS1"
            ' matches through "#SBS".
            Case "#SBS", "#ADM", "#CSU", "#BGR", "#FGR", "#SB", "#AD", "#CS", "#BG", "#FG"
                lv_isshortkey = True
        End Select

        Return lv_isshortkey
    End Function

    ''' <summary>
    ''' CheckNetwork - Netzwerk prüfen
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function CheckNetwork() As Boolean

        ' The function returns True only when reachability differs from the previous check,
        ' whether it went up or down.
        CheckNetwork = False

        ' The old flag is captured before the shared flag is overwritten, because the comparison
        ' below depends on it.
        Dim NetworkExist As Boolean = SysVar.G_NetworkExist
        ' Tracing is written only when the log level is exactly 10.
        If SysVar.G_Log = 10 Then
            to001_Msg.MsgLog("CheckNetwork - Start", "TermCheckNet", 0)
        End If

        'Netzwerk prüfen
        SysVar.G_NetworkExist = to950Net.CheckNetzwerk(CStr(SBSTools.AppContext.GCLV_Global.GetValue("DBSERVER")))

        ' SysVar.G_NetworkExist has just been refreshed by pinging the DBSERVER value from the
        ' global container.
        If NetworkExist <> SysVar.G_NetworkExist Then
            CheckNetwork = True
            If SysVar.G_NetworkExist Then
                ' MoveFile runs only on the change from unreachable to reachable, not on every
                ' successful check.
                to950Net.MoveFile()
            End If
        End If

        If SysVar.G_Log = 10 Then
            to001_Msg.MsgLog("CheckNetwork - End", "TermCheckNet", 0)
        End If

    End Function

#End Region

End Class
