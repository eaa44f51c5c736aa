' Stand-in for the table functions (kstf_*) and the booking procedures (kspr_*) of the maker's
' ksmaster database, which can't be had. Each computes its rows, or stores its booking, on the
' tables of the stand-in database from the arguments of the call, in their order. The rules are
' the plainest ones the callers show. The stand-in's order tables hold one company, so the company
' argument only selects on T951.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SBSTools

    Friend Module StandInRoutines

        ''' <summary>
        ''' The arguments of a call: quoted texts without their quotes, numbers as written.
        ''' </summary>
        Friend Function Args(ByVal AText As String) As List(Of String)
            Return Regex.Matches(AText, "'(?:[^']|'')*'|[^,\s()]+").Cast(Of Match).Select(
                Function(AM) If(AM.Value.StartsWith("'"), AM.Value.Substring(1, AM.Value.Length - 2).Replace("''", "'"), AM.Value)).ToList
        End Function

        ''' <summary>
        ''' The rows of the table function AName, with the columns its callers read.
        ''' </summary>
        Friend Function TableFunction(ByVal ACon As StandInConnection, ByVal AName As String, ByVal A As List(Of String)) As DataTable
            Select Case AName
                Case "kstf_T951AktPerson"
                    ' Each person whose newest booking (not N) is a K or A at the workplace.
                    Dim lResult As DataTable = NewTable(AName, "T951_PersNr", GetType(Long))
                    For Each lPerson In Rows(ACon, "T951_Buchungsdaten").Where(Function(R) Eq(R, "T951_FirmaNr", A(0)) And Not Eq(R, "T951_Satzart", "N")).GroupBy(Function(R) CLng(R("T951_PersNr")))
                        Dim lLast As DataRow = Newest(lPerson, "T951_DatumTS").First
                        If (Eq(lLast, "T951_Satzart", "K") Or Eq(lLast, "T951_Satzart", "A")) And Eq(lLast, "T951_ArbIst", A(1)) Then lResult.Rows.Add(lPerson.Key)
                    Next
                    Return lResult
                Case "kstf_TA51LastBookFB1"
                    ' The person's bookings at or before the time, which is given to the second.
                    Return Columns(ACon, "TA51_FAB1", AName, Newest(Rows(ACon, "TA51_FAB1").Where(Function(R) Eq(R, "TA51_PersNr", A(1)) AndAlso
                                                     Seconds(R("TA51_DatumTS")) <= CDate(A(2))), "TA51_DatumTS"),
                                   "DatumTS", "TA51_DatumTS", "TA51_BelegNr", "TA51_BelegNr", "TA51_Auf_Stat", "TA51_Auf_Stat")
                Case "kstf_TA5_LastFARunGK2FB1"
                    ' The bookings at the workplace.
                    Return Columns(ACon, "TA51_FAB1", AName, Newest(Rows(ACon, "TA51_FAB1").Where(Function(R) Eq(R, "TA51_Platz_Ist", A(1))), "TA51_DatumTS"),
                                   "BelegNr", "TA51_BelegNr", "BuArt", "TA51_BuArt", "AufStat", "TA51_Auf_Stat")
                Case "kstf_TA51FAGKEND"
                    ' Each document whose newest booking of the person is running, with its step's type.
                    Dim lResult As DataTable = NewTable(AName, "TA51_Platz_Ist", GetType(String), "TA21_Typ", GetType(String), "TA21_StartAgain", GetType(Integer))
                    For Each lDoc In Rows(ACon, "TA51_FAB1").Where(Function(R) Eq(R, "TA51_PersNr", A(1))).GroupBy(Function(R) Convert.ToString(R("TA51_BelegNr")))
                        Dim lLast As DataRow = Newest(lDoc, "TA51_DatumTS").First
                        If Not Running(lLast) Then Continue For
                        Dim lStep As DataRow = Rows(ACon, "TA06_FAD1").FirstOrDefault(Function(R) Eq(R, "TA06_BelegNr", lDoc.Key))
                        lResult.Rows.Add(lLast("TA51_Platz_Ist"), If(lStep Is Nothing, DBNull.Value, lStep("TA21_Typ")), If(lStep Is Nothing, DBNull.Value, lStep("TA21_StartAgain")))
                    Next
                    Return lResult
                Case "kstf_TA55LastBookFB1"
                    Return Columns(ACon, "TA55_FAB1", AName, Newest(Rows(ACon, "TA55_FAB1").Where(Function(R) Eq(R, "TA55_PersNr", A(1)) And Eq(R, "TA55_Platz", A(2))), "TA55_DatumTS"),
                                   "DatumTS", "TA55_DatumTS", "TA55_BelegNr", "TA55_BelegNr")
                Case "kstf_TA55MeSumBelegNr"
                    Return Sum(AName, "Menge", Rows(ACon, "TA55_FAB1").Where(Function(R) Eq(R, "TA55_BelegNr", A(1))), "TA55_MengeGut")
                Case "kstf_TA55MeSum"
                    ' The counted quantities at the workplace.
                    Return Sum(AName, "MengeFASensor", Rows(ACon, "TA56_Zaehler").Where(Function(R) Eq(R, "TA56_Platz", A(1))), "TA56_Menge")
                Case "kstf_TA56Last"
                    Return Copy(ACon, "TA56_Zaehler", Newest(Rows(ACon, "TA56_Zaehler").Where(Function(R) Eq(R, "TA56_Platz", A(1)) And Eq(R, "TA56_BelegNr", A(2))), "TA56_DatumTS").Take(1))
                Case "kstf_TA06Platz"
                    Return Steps(ACon, Function(R) Eq(R, "TA06_Platz_Soll", A(1)) And Eq(R, "TA06_BelegNr", A(2)))
                Case "kstf_TA06FAPlatz"
                    Return Steps(ACon, Function(R) Eq(R, "TA06_FA_Nr", A(1)) And Eq(R, "TA06_Platz_Soll", A(2)))
                Case "kstf_TA06FAArbGrNr"
                    ' The order's steps at the workplaces of the workplace's work group; none without one.
                    Dim lGroup As String = Rows(ACon, "T905_ArbMasch").Where(Function(R) Eq(R, "T905_Nr", A(2))).Select(Function(R) Convert.ToString(R("T905_ArbGrNr"))).FirstOrDefault
                    Dim lPlaces As List(Of String) = Rows(ACon, "T905_ArbMasch").Where(Function(R) lGroup <> "" And Eq(R, "T905_ArbGrNr", lGroup)).Select(Function(R) Convert.ToString(R("T905_Nr"))).ToList
                    Return Steps(ACon, Function(R) Eq(R, "TA06_FA_Nr", A(1)) And lPlaces.Contains(Convert.ToString(R("TA06_Platz_Soll"))))
                Case "kstf_TA06T909"
                    ' The stand-in holds no T909 assignments of workplaces: all the order's steps.
                    Return Steps(ACon, Function(R) Eq(R, "TA06_FA_Nr", A(2)))
            End Select
            Throw New DataException("Invalid object name '" & AName & "'.")
        End Function

        ''' <summary>
        ''' Stores the bookings of the procedures whose rows the code reads back; the others do
        ''' nothing beyond their journal entry.
        ''' </summary>
        Friend Sub Procedure(ByVal ACon As StandInConnection, ByVal AName As String, ByVal A As List(Of String))
            Select Case AName
                Case "kspr_TA55BuchAgV1"
                    Insert(ACon, "TA55_FAB1", "TA55_BelegNr", A(5), "TA55_Platz", A(6), "TA55_PersNr", A(7), "TA55_DatumTS", A(1), "TA55_Auf_Stat", A(29),
                           "TA55_ScanFA", A(31), "TA55_SatzFlag", A(28), "TA55_MengeGut", A(12), "TA55_MengeAus", A(13))
                Case "kspr_TA56Insert"
                    Insert(ACon, "TA56_Zaehler", "TA56_Platz", A(1), "TA56_BelegNr", A(2), "TA56_DatumTS", A(3), "TA56_Wert", A(5), "TA56_Menge", A(6), "TA56_PersNr", A(7))
                Case "kspr_TA51UpdateFAEndGKFB1", "kspr_TA51UpdateFAEndWBFB1"
                    ' The running bookings at the workplace (GK) or of the person (WB) end with 30.
                    Dim lCol As String = If(AName = "kspr_TA51UpdateFAEndGKFB1", "TA51_Platz_Ist", "TA51_PersNr")
                    Dim lValue As String = If(AName = "kspr_TA51UpdateFAEndGKFB1", A(3), A(2))
                    For Each lRow As DataRow In Rows(ACon, "TA51_FAB1").Where(Function(R) Eq(R, lCol, lValue) And Running(R)).ToList
                        lRow("TA51_Auf_Stat") = "30"
                    Next
                    ACon.Save(ACon.Table("TA51_FAB1"))
            End Select
        End Sub

        Private Function Rows(ByVal ACon As StandInConnection, ByVal ATable As String) As IEnumerable(Of DataRow)
            Return ACon.Table(ATable).Rows.Cast(Of DataRow)
        End Function

        ''' <summary>
        ''' Newest first; of two rows with the same time the later one.
        ''' </summary>
        Private Function Newest(ByVal ARows As IEnumerable(Of DataRow), ByVal ACol As String) As IEnumerable(Of DataRow)
            Return ARows.Reverse.OrderByDescending(Function(R) CDate(R(ACol)))
        End Function

        Private Function Running(ByVal ARow As DataRow) As Boolean
            Return Eq(ARow, "TA51_Auf_Stat", "10") Or Eq(ARow, "TA51_Auf_Stat", "11")
        End Function

        Private Function Seconds(ByVal AValue As Object) As Date
            Dim lDate As Date = CDate(AValue)
            Return lDate.AddTicks(-(lDate.Ticks Mod TimeSpan.TicksPerSecond))
        End Function

        ''' <summary>
        ''' A table of name/type pairs.
        ''' </summary>
        Private Function NewTable(ByVal AName As String, ByVal ParamArray ACols() As Object) As DataTable
            Dim lTable As New DataTable(AName)
            For i As Integer = 0 To ACols.Length - 1 Step 2
                lTable.Columns.Add(CStr(ACols(i)), CType(ACols(i + 1), Type))
            Next
            Return lTable
        End Function

        ''' <summary>
        ''' The rows of ASource with some of its columns under new names: pairs of result and
        ''' source column.
        ''' </summary>
        Private Function Columns(ByVal ACon As StandInConnection, ByVal ASource As String, ByVal AName As String,
                                 ByVal ARows As IEnumerable(Of DataRow), ByVal ParamArray ACols() As String) As DataTable
            Dim lTable As New DataTable(AName)
            For i As Integer = 0 To ACols.Length - 1 Step 2
                lTable.Columns.Add(ACols(i), ACon.Table(ASource).Columns(ACols(i + 1)).DataType)
            Next
            For Each lRow As DataRow In ARows.ToList
                lTable.Rows.Add(Enumerable.Range(0, ACols.Length \ 2).Select(Function(K) lRow(ACols(2 * K + 1))).ToArray)
            Next
            Return lTable
        End Function

        ''' <summary>
        ''' One row with the sum of a column, DBNull when it holds no values.
        ''' </summary>
        Private Function Sum(ByVal AName As String, ByVal ACol As String, ByVal ARows As IEnumerable(Of DataRow), ByVal ASource As String) As DataTable
            Dim lTable As DataTable = NewTable(AName, ACol, GetType(Double))
            Dim lValues As List(Of Double) = ARows.Where(Function(R) Not R.IsNull(ASource)).Select(Function(R) CDbl(R(ASource))).ToList
            lTable.Rows.Add(If(lValues.Any, CObj(lValues.Sum), DBNull.Value))
            Return lTable
        End Function

        Private Function Copy(ByVal ACon As StandInConnection, ByVal ATable As String, ByVal ARows As IEnumerable(Of DataRow)) As DataTable
            Dim lTable As DataTable = ACon.Table(ATable).Clone
            For Each lRow As DataRow In ARows.ToList
                lTable.ImportRow(lRow)
            Next
            Return lTable
        End Function

        Private Function Steps(ByVal ACon As StandInConnection, ByVal AMatch As Func(Of DataRow, Boolean)) As DataTable
            Return Copy(ACon, "TA06_FAD1", Rows(ACon, "TA06_FAD1").Where(AMatch))
        End Function

        ''' <summary>
        ''' Adds a row of column/value pairs from the call's texts (dates as the terminal writes
        ''' them, numbers with a decimal point) and saves the table.
        ''' </summary>
        Private Sub Insert(ByVal ACon As StandInConnection, ByVal ATable As String, ByVal ParamArray AValues() As String)
            Dim lTable As DataTable = ACon.Table(ATable)
            Dim lRow As DataRow = lTable.NewRow
            For i As Integer = 0 To AValues.Length - 1 Step 2
                Dim lCol As DataColumn = lTable.Columns(AValues(i))
                lRow(lCol) = If(lCol.DataType Is GetType(Date), CObj(CDate(AValues(i + 1))),
                                Convert.ChangeType(AValues(i + 1), lCol.DataType, CultureInfo.InvariantCulture))
            Next
            lTable.Rows.Add(lRow)
            ACon.Save(lTable)
        End Sub

    End Module

End Namespace
