' Shared helpers of the booking service work against the company database and the local logs.
' GetSA chains DataService lookups: the person's latest T951 booking gives the day and cost
' centre, the T940 day row and T921Comb give a time model, and T951BD1SACalc turns both into a
' record type, with "K" as the fallback. S995Log, UA11Insert and MDEGetIstMenge build SQL text for
' stored procedures or table functions, doubling single quotes in most text arguments, and use
' G_Comp.Nr as the company key. S995Log also reads the shared TA05Row and BookingRow, so its
' output depends on which order rows are set when it runs.
Imports SBSTools
Imports SBSTools.AppContext
Imports System.Xml
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class BookingService

    ''' <summary>
    ''' Event signatures for the service; where a second parameter exists it carries the Boolean or
    ''' String value that goes with the event.
    ''' </summary>
    Public Delegate Sub DoSKEndEventHandler(ByVal Sender As Object)
    Public Delegate Sub DoSKKorrEventHandler(ByVal Sender As Object)
    Public Delegate Sub DoSKManEventHandler(ByVal Sender As Object, ByVal AValue As Boolean)
    Public Delegate Sub DoSKNetworkEventHandler(ByVal Sender As Object, ByVal AValue As Boolean)
    Public Delegate Sub DoSKScanEventHandler(ByVal Sender As Object, ByVal AValue As Boolean)
    Public Delegate Sub DoSKSetLogEventHandler(ByVal Sender As Object, ByVal AValue As String)
    Public Delegate Sub DoSKShowHelpEventHandler(ByVal Sender As Object)
    Public Delegate Sub DoSKShowInfoEventHandler(ByVal Sender As Object, ByVal AValue As Boolean)
    Public Delegate Sub DoSKShowLogEventHandler(ByVal Sender As Object)
    Public Delegate Sub DoSKTA06EndEventHandler(ByVal Sender As Object)
    Public Delegate Sub DoSKUserEventHandler(ByVal Sender As Object, ByVal AValue As String)
    Public Delegate Sub DoSKVersionEventHandler(ByVal Sender As Object)
    ''' <summary>
    ''' The exception is passed ByRef, so a handler can replace or clear the instance the raising
    ''' code holds afterwards.
    ''' </summary>
    Public Delegate Sub OnErrorMsgEventHandler(ByVal Sender As Object, ByRef AEx As Exception, ByVal ARoutine As String, ByVal AMsgnr As String, ByVal ASql As String, ByVal AMsg As String, ByVal Axmld As XmlDocument)

    ''' <summary>
    ''' Returns the record type for the person in Adr_t910 at the current time. The day id comes
    ''' from the latest T951 booking, or from the current date when DataService finds none. The T940
    ''' row for that day gives the time model, and T951BD1SACalc computes the result from the
    ''' booking's cost centre. When no booking row exists or the calculation fails, the result is
    ''' "K".
    ''' </summary>
    Private Shared Function GetSA(Adr_t910 As DataRow, ASa As String) As String
        Dim xOut As String = ""
        Dim lSQL As String = ""
        Dim lT951 As Object = Nothing
        Dim lDs As DataSet = Nothing
        Dim lDt As DataTable = Nothing
        Dim dr_t951 As DataRow = Nothing
        Dim dr_t940 As DataRow = Nothing
        Dim lTagId As String = ""
        Dim xTimeModel As TimeModel = Nothing
        ' "0" is the default shift, so CInt still works when the day row has no shift value.
        Dim laz_sk As String = "0"

        ' Eine Satz aus der T951 letzter Satz lesen.
        If DataService.T951BD1LastSa(CLng(Adr_t910.Item("T910_Nr")), Now, dr_t951, ktBuchung.Auftragszeit, Nothing) Then
            ' The helper has found a last booking; the day id is derived from that booking, the
            ' current time and ASa.
            lTagId = DataService.T951GetTagId(dr_t951, Now, ASa)
        Else
            'Datensatz ermitteln
            lTagId = DateFormatter.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
            lSQL = "Select Top 2 * from T951_Buchungsdaten"
            lSQL += " where "
            lSQL += " T951_FirmaNr = '" & G_Comp.Nr & "'"
            lSQL += " and T951_PersNr = " & Adr_t910.Item("T910_Nr").ToString
            lSQL += " and T951_TagId <= '" & lTagId & "'"
            lSQL += " and T951_Satzart <> 'N'"
            lSQL += " order by T951_datumts desc"

            ' A missing DataSet, a missing table or an empty result leaves dr_t951 as Nothing,
            ' which later leads to the "K" result.
            lDs = SqlAccess.GetDataSql("T951_Buchungsdaten", lSQL, lT951, Nothing, "", Nothing)
            If Not (lDs Is Nothing) Then
                lDt = lDs.Tables("T951_Buchungsdaten")
                If Not (lDt Is Nothing) Then
                    If lDt.Rows.Count > 0 Then
                        dr_t951 = lDt.Rows(0)
                    End If
                End If
            End If
        End If
        ' CDate must be able to parse lTagId in both branches; a text that is not a date throws an
        ' InvalidCastException here.
        dr_t940 = DataService.T940GetTag(CDate(lTagId), Adr_t910.Item("T910_Nr"))
        If dr_t940 IsNot Nothing Then
            If dr_t940.Item("T940_Schicht") IsNot DBNull.Value Then
                laz_sk = CStr(dr_t940.Item("T940_Schicht"))
            End If
            ' The time model combines the day's actual model, the shift and the person's default
            ' model; without a day row it stays Nothing and is still passed to the calculation.
            xTimeModel = DataService.T921Comb(dr_t940.Item("T940_IST_AZM"), CInt(laz_sk), Adr_t910.Item("T910_Zeitmodell"), dr_t940, True)
        End If
        If Not (dr_t951 Is Nothing) Then
            'SA wenn Aplikation sa conv true dann anders
            ' Wird z.Zt. über statement und kst ermittelt
            '48. kapitel Beispiel 1
            'Angenommen, lhr Mitarbeiter verbringt gewöhnlich eine Arbeitsschicht an der Presse
            'und muss zwischendurch zweimal als Springer an einer anderen Maschine eingesetzt
            'werden. Die für den Mitarbeiter gültige Zeitmodell-Folge lautet:
            'Pressen – Springen – Pressen – Springen - Pressen
            If DataService.T951BD1SACalc(Now, CLng(Adr_t910.Item("T910_Nr")), dr_t951.Item("T951_Kst"), xTimeModel, xOut, lTagId, Now) = False Then
                xOut = ""
            End If
        End If
        If xOut.Length = 0 Then
            xOut = "K"
        End If
        Return xOut
    End Function
    ''' <summary>
    ''' Returns the sensor quantity for the given number from the first row of kstf_TA55MeSum. The
    ''' result is 0 when the query fails, no row comes back or the value is DBNull. CInt rounds to
    ''' the nearest even integer, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Private Shared Function MDEGetIstMenge(ByVal AT905Nr As String) As Integer
        Dim lRet As Integer = 0
        Dim lsql As String
        Dim lObj As Object = Nothing
        Dim lDs As DataSet = Nothing
        Dim lDt As DataTable = Nothing
        Dim lDr As DataRow = Nothing

        lsql = "Select * from KSMaster.dbo.kstf_TA55MeSum ( '" & G_Comp.Nr & "','" & Replace(AT905Nr, "'", "''") & "')"
        If DataService.GetSqlRef("TA55_FAB1", lsql, lDs, lObj, Nothing) Then
            lDt = lDs.Tables("TA55_FAB1")
            If lDt.Rows.Count > 0 Then
                lDr = lDt.Rows(0)
            End If
            If lDr IsNot Nothing Then
                If lDr.Item("MengeFASensor") IsNot DBNull.Value Then
                    lRet = CInt(lDr.Item("MengeFASensor"))
                End If
            End If
        End If
        Return lRet
    End Function
    ''' <summary>
    ''' Writes a terminal trace row through kspr_S995Terminal; nothing is written when no network is
    ''' present. Every text argument has its single quotes doubled. Errors from the call are caught
    ''' and dropped, so logging never interrupts the caller.
    ''' </summary>
    Private Shared Sub S995Log(ByVal AJobId As String, ByVal ATerminal As String, ATrace As String, APlatz As String, adrt910 As DataRow)
        'Setzt den Aufneh.Auftragsvorgang auf Protokolliert
        Dim lsql As String
        Dim lau As String = ""
        Dim lpl As String = ""
        Dim lpers As String = ""
        If G_NetworkExist = False Then Exit Sub
        If adrt910 IsNot Nothing Then
            lpers = adrt910.Item("T910_Nr").ToString
        End If
        ' Each optional part is prefixed with a space, so the parts join directly, for example
        ' person 17, place "P1" and order "B" give "17 P1 B".
        If APlatz IsNot Nothing Then
            lpl = " " & APlatz
        End If
        If TA05Row IsNot Nothing Then
            lau = " " + TA05Row.Item("TA05_FA_Nr")
        End If
        ' BookingRow is checked after TA05Row, so when both are set the order number from
        ' BookingRow wins.
        If BookingRow IsNot Nothing Then
            lau = " " + BookingRow.Item("TA06_FA_Nr")
        End If
        Try
            lsql = "exec ksmaster.dbo.kspr_S995Terminal " &
                    "'TE'," &
                   "'ADM'," &
                    "'" & Replace(ATerminal, "'", "''") & "'," &
                    "'TRMLFZ'," &
                    "'" & Replace(ATrace, "'", "''") & "'," &
                    "'" & Replace(lpers & lpl, "'", "''") & "'," &
                    "'" & Replace(lpers & lpl & lau, "'", "''") & "'  ," &
                    "'ADM'," &
                    "'" & Replace(AJobId, "'", "''") & "'"
            SqlAccess.SQLDirect(lsql, "S995Log", Nothing, "", False)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Any log type containing "ERR", in any case, is stored as "ErrLog" in S995; all other types
    ''' are stored as "TERMINAL". The local log gets the original type first. ALogType is then
    ''' reused to carry the user name into S995Write, which does not affect the caller because it is
    ''' passed ByVal.
    ''' </summary>
    Private Shared Sub kt002_OnLog(ByVal Sender As Object, ByVal ALogType As String, ByVal ALogText As String)
        Dim lTypeExt As String = "TERMINAL"
        'ALogType = Eintrag in T995 Satzart
        If InStr(ALogType.ToUpper, "ERR") > 0 Then
            lTypeExt = "ErrLog"
        End If
        to001_Msg.WriteLog(ALogText, ALogType)
        ALogType = SBSTools.AppContext.G_User.Name
        DataService.S995Write(lTypeExt, ALogType, SBSTools.DateFormatter.GetDate(0, Now, SysVar.G_SepDate, SysVar.G_SepTime, False), ALogText, Nothing, Nothing, "")
    End Sub

    ''' <summary>
    ''' Runs a print of the K001_TA61KnRep configuration with fixed print variables and exports the
    ''' output to a file. Creation, configuration and printing each have their own Try, so a failure
    ''' in one stage is only logged. When creation fails, xPrintJob stays Nothing and the third
    ''' stage throws a NullReferenceException, which its Catch logs.
    ''' </summary>
    Public Shared Sub Print()
        Dim xPrintJob As ks800_Print.PrintJob = Nothing
        'testdruck print
        SBSTools.AppContext.GCLV_Print.Clear()
        SBSTools.AppContext.GCLV_Print.Put("", "$TA61_Kst")
        SBSTools.AppContext.GCLV_Print.Put("0", "$TA61_PersNr")
        SBSTools.AppContext.GCLV_Print.Put("0", "$TA61_SCHICHT")
        SBSTools.AppContext.GCLV_Print.Put("202206", "$TA61_PERIOID")
        Try
            to001_Msg.WriteLog(Now.ToString & " Test Druck ", "Print")
            xPrintJob = New ks800_Print.PrintJob
            xPrintJob.FParent = Nothing
            xPrintJob.ApplKzSrc = "DG1K800"
            xPrintJob.bPreview = False
            xPrintJob.Text = "Was für Text?"
            xPrintJob.GCLVars = SBSTools.AppContext.GCL_Vars
            xPrintJob.FParamJob = ""  ' das bewirkt eintrag  in T995 bei Drucken 
            xPrintJob.Param5 = "K001_TA61KnRep"   ' Konfiguration für Print
        Catch ex As Exception
            to001_Msg.MsgLog(" PrintStep dg1k800 Print Create CLA800 Error " & ex.Message, "PrintServiceErr", EventLogEntryType.Information)
        End Try
        Try
            If xPrintJob IsNot Nothing Then
                If xPrintJob.ReadConfig("K001_TA61KnRep") = False Then
                End If
            Else
                to001_Msg.MsgLog(" PrintStep dg1k800 Print Fehler xcla800 ist nothing!", "PrintServiceErr", EventLogEntryType.Information)
            End If
        Catch ex As Exception
            to001_Msg.MsgLog(" PrintStep dg1k800 Print Err " & ex.Message, "PrintServiceErr", EventLogEntryType.Information)
        End Try
        Try
            xPrintJob.ExportPath = "c:\temp\0622\"
            xPrintJob.ExportFile = "Testdruck"

            xPrintJob.PrintTable("K001_TA61KnRep", Nothing, Nothing)
        Catch ex As Exception
            to001_Msg.MsgLog(" PrintStep dg1k800 Printtable Error " & ex.Message, "PrintServiceErr", EventLogEntryType.Information)
        End Try
        to001_Msg.WriteLog(Now.ToString & " Test Druck ENDE ", "Print")

    End Sub
    ''' <summary>
    ''' Inserts a UA11 row through kspr_UA11Insert with company, location, number, timestamp,
    ''' quantity, document number, person, terminal and user.
    ''' </summary>
    Private Shared Sub UA11Insert(ATA11Ort As String, ATA11Nr As String, ATS As DateTime, AMenge As Double, ABelegNr As String, APersNr As Long)
        Dim lsql As String
        lsql = "exec ksmaster.dbo.kspr_UA11Insert '" & G_Comp.Nr & "'"
        lsql &= ",'" & Replace(ATA11Ort, "'", "''") & "'"
        lsql &= ",'" & Replace(ATA11Nr, "'", "''") & "'"
        ' The timestamp is turned into text as the terminal writes dates.
        lsql &= ",'" & GetDate(3, ATS, G_SepDate, G_SepTime, True) & "'"
        ' Double.ToString follows the current culture; replacing the comma gives an SQL numeric
        ' literal, so 2,5 becomes 2.5.
        lsql &= "," & Replace(AMenge.ToString, ",", ".")
        lsql &= ",'" & Replace(ABelegNr, "'", "''") & "'"
        lsql &= "," & APersNr.ToString
        lsql &= ",'" & G_TerminalName & "'"
        lsql &= ",'" & G_User.UserId & "'"

        SqlAccess.SQLDirect(lsql, "UA11Insert", Nothing, "", False)
    End Sub

End Class
