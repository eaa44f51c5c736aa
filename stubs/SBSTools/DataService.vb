' Stand-in for the maker's SBSTools.DataService: the typed reads and writes of the company
' database, done on the tables of the stand-in database (see SqlAccess) that SysVar.DBCon holds.
' Without an open connection lookups give Nothing and writes do nothing.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml

Namespace SBSTools

    Public Module DataService
        Public Event OnLog(ByVal Sender As Object, ByVal ALogType As String, ByVal ALogText As String)

#Region "Tables"
        Private Function Con() As StandInConnection
            Dim lCon As StandInConnection = TryCast(SysVar.DBCon, StandInConnection)
            If lCon Is Nothing OrElse lCon.State <> ConnectionState.Open Then Return Nothing
            Return lCon
        End Function

        ''' <summary>
        ''' The table, or Nothing when offline; a missing table is logged.
        ''' </summary>
        Private Function Tab(ByVal AName As String) As DataTable
            If Con() Is Nothing Then Return Nothing
            Dim lTable As DataTable = Con().Data.Tables(AName)
            If lTable Is Nothing Then RaiseEvent OnLog(Nothing, "DBErr", "Invalid object name '" & AName & "'.")
            Return lTable
        End Function

        ''' <summary>
        ''' The rows that match, in table order, or sorted by ASort descending.
        ''' </summary>
        Private Function Rows(ByVal AName As String, ByVal AMatch As Func(Of DataRow, Boolean), Optional ByVal ASort As String = "") As List(Of DataRow)
            Dim lTable As DataTable = Tab(AName)
            If lTable Is Nothing Then Return New List(Of DataRow)
            Dim lRows As List(Of DataRow) = lTable.Rows.Cast(Of DataRow).Where(AMatch).ToList
            If ASort.Length > 0 Then lRows = lRows.OrderByDescending(Function(ARow) ARow(ASort)).ToList
            Return lRows
        End Function

        Private Function Row(ByVal AName As String, ByVal AMatch As Func(Of DataRow, Boolean), Optional ByVal ASort As String = "") As DataRow
            Return Rows(AName, AMatch, ASort).FirstOrDefault
        End Function

        ''' <summary>
        ''' Compares a column with a value as text, so 4711 and "4711" are the same.
        ''' </summary>
        Friend Function Eq(ByVal ARow As DataRow, ByVal ACol As String, ByVal AValue As Object) As Boolean
            Return Convert.ToString(ARow(ACol)) = Convert.ToString(AValue)
        End Function

        Private Function Comp(ByVal ARow As DataRow, ByVal ACol As String) As Boolean
            Return Eq(ARow, ACol, AppContext.G_Comp.Nr)
        End Function

        ''' <summary>
        ''' Adds a row of column/value pairs and saves the table.
        ''' </summary>
        Private Sub Insert(ByVal AName As String, ByVal ParamArray AValues() As Object)
            Dim lTable As DataTable = Tab(AName)
            If lTable Is Nothing Then Return
            Dim lRow As DataRow = lTable.NewRow
            For i As Integer = 0 To AValues.Length - 1 Step 2
                lRow(CStr(AValues(i))) = If(AValues(i + 1), DBNull.Value)
            Next
            lTable.Rows.Add(lRow)
            Con().Save(lTable)
        End Sub

        ''' <summary>
        ''' A copy of the whole table when it changed after ADate (its file is newer), else
        ''' Nothing; AMatch keeps only some rows.
        ''' </summary>
        Private Function Export(ByVal AName As String, ByVal ADate As Date, Optional ByVal AMatch As Func(Of DataRow, Boolean) = Nothing) As DataTable
            Dim lTable As DataTable = Tab(AName)
            If lTable Is Nothing Then Return Nothing
            If IO.File.GetLastWriteTime(IO.Path.Combine(Con().ConnectionString, AName & ".xml")) <= ADate Then Return Nothing
            Dim lCopy As DataTable = lTable.Clone
            For Each lRow As DataRow In lTable.Rows
                If AMatch Is Nothing OrElse AMatch(lRow) Then lCopy.ImportRow(lRow)
            Next
            Return lCopy
        End Function
#End Region

#Region "Lists, texts, SQL"
        ''' <summary>
        ''' The row's columns as a value set; DBNull becomes "". No row gives an empty set.
        ''' </summary>
        Public Function FillDataList(ByVal ADr As DataRow) As CollectionVars
            If ADr Is Nothing Then Return New CollectionVars("")
            Dim lVars As New CollectionVars(ADr.Table.TableName)
            For Each lCol As DataColumn In ADr.Table.Columns
                lVars.Put(If(ADr.IsNull(lCol), "", ADr(lCol)), lCol.ColumnName)
            Next
            Return lVars
        End Function

        Public Function GetSqlRef(ByVal ATable As String, ByVal ASql As String, ByRef ADs As DataSet, ByRef AResult As Object, ByVal ACmd As IDbCommand) As Boolean
            ADs = SqlAccess.GetDataSql(ATable, ASql, AResult, ACmd, "", Nothing)
            Return ADs IsNot Nothing
        End Function

        ''' <summary>
        ''' The text of language, group and key from an exported S903 document, else ADefault.
        ''' </summary>
        Public Function GetText(ByVal ALang As String, ByVal AGroup As String, ByVal AKey As String, ByVal AXml As XmlDocument,
                                ByVal AParam As Object, ByVal ADefault As String) As String
            If AXml IsNot Nothing AndAlso AXml.DocumentElement IsNot Nothing Then
                For Each lNode As XmlNode In AXml.DocumentElement.ChildNodes
                    If lNode("S903_Sprache")?.InnerText = ALang And lNode("S903_Gruppe")?.InnerText = AGroup And lNode("S903_Key")?.InnerText = AKey Then
                        Return If(lNode("S903_Text")?.InnerText, "")
                    End If
                Next
            End If
            Return ADefault
        End Function

        ''' <summary>
        ''' Records that the program is alive: one row a terminal and kind, with the time.
        ''' </summary>
        Public Sub SL90Living(ByVal AState As Integer, ByVal AType As String, ByVal APath As String, ByVal AParam As Object)
            Dim lRow As DataRow = Row("SL90_Living", Function(R) Eq(R, "SL90_Terminal", SysVar.G_TerminalName) And Eq(R, "SL90_Typ", AType))
            If lRow Is Nothing Then
                Insert("SL90_Living", "SL90_Terminal", SysVar.G_TerminalName, "SL90_Typ", AType, "SL90_Status", AState, "SL90_Pfad", APath, "SL90_Zeit", Now)
            Else
                lRow("SL90_Status") = AState : lRow("SL90_Pfad") = APath : lRow("SL90_Zeit") = Now
                Con().Save(lRow.Table)
            End If
        End Sub

        Public Sub S995Write(ByVal AType As String, ByVal AUser As String, ByVal ADate As String, ByVal AText As String,
                             ByVal AParam1 As Object, ByVal AParam2 As Object, ByVal AJobId As String)
            Insert("S995_Log", "S995_Typ", AType, "S995_User", AUser, "S995_Datum", ADate, "S995_Text", AText,
                   "S995_Terminal", SysVar.G_TerminalName, "S995_JobId", AJobId)
        End Sub
#End Region

#Region "Exports"
        Public Function S993Export(ByVal ADate As Date) As DataTable
            Return Export("S993_TerminalGroups", ADate)
        End Function
        Public Function S997Export(ByVal ADate As Date) As DataTable
            Return Export("S997_Parameter", ADate)
        End Function
        Public Function T900Export(ByVal ADate As Date) As DataTable
            Return Export("T900_GlobPar", ADate)
        End Function
        Public Function T901Export(ByVal ADate As Date) As DataTable
            Return Export("T901_Firma", ADate)
        End Function
        Public Function T902Export(ByVal ADate As Date) As DataTable
            Return Export("T902_Abteilung", ADate)
        End Function
        Public Function T904Export(ByVal ADate As Date) As DataTable
            Return Export("T904_Kostenstelle", ADate)
        End Function
        Public Function T905Export(ByVal ADate As Date) As DataTable
            Return Export("T905_ArbMasch", ADate)
        End Function
        Public Function T910Export(ByVal ADate As Date) As DataTable
            Return Export("T910_Personalliste", ADate)
        End Function
        Public Function T912Export(ByVal ADate As Date) As DataTable
            Return Export("T912_Ausweis", ADate)
        End Function
        Public Function T957Export(ByVal ADate As Date) As DataTable
            Return Export("T957_PersInfo", ADate)
        End Function
        ''' <summary>
        ''' The texts of one language; "" gives all.
        ''' </summary>
        Public Function S903Export(ByVal ADate As Date, ByVal ALang As String) As DataTable
            Return Export("S903_Texte", ADate, Function(R) ALang = "" OrElse Eq(R, "S903_Sprache", ALang))
        End Function
        Public Function X998Export(ByVal ADate As Date, ByVal ATerminal As String) As DataTable
            Return Export("X998_ConfigTerm", ADate, Function(R) Eq(R, "X998_Nr", ATerminal))
        End Function
#End Region

#Region "Lookups"
        Public Function T901Read(ByVal ACompNr As String) As O_Company
            Dim lRow As DataRow = Row("T901_Firma", Function(R) Eq(R, "T901_Nr", ACompNr))
            Dim lComp As New O_Company With {.Nr = ACompNr}
            If lRow IsNot Nothing Then
                Dim F = Function(ACol As String) Convert.ToString(lRow(ACol))
                lComp = New O_Company With {.Nr = F("T901_Nr"), .NR_Extern = F("T901_Nr_Extern"), .Name1 = F("T901_Name1"),
                    .Name2 = F("T901_Name2"), .LandKn = F("T901_LandKn"), .Plz = F("T901_Plz"), .Ort = F("T901_Ort"),
                    .Strasse = F("T901_Strasse"), .Tel = F("T901_Tel"), .Fax = F("T901_Fax"), .PF = F("T901_Postfach"),
                    .Mail = F("T901_Mail"), .Web = F("T901_Homepage"), .Sprachkn = F("T901_Sprachkn"),
                    .Datev1 = F("T901_Datev_Nr1"), .Datev2 = F("T901_Datev_Nr2"), .GlobPar = F("T901_GlobPar")}
            End If
            Return lComp
        End Function

        Public Function X998Get(ByVal ATerminal As String) As DataRow
            Return Row("X998_ConfigTerm", Function(R) Eq(R, "X998_Nr", ATerminal))
        End Function
        Public Function S993Get(ByVal AGroup As Object, ByVal ATerminal As String) As DataRow
            Return Row("S993_TerminalGroups", Function(R) Eq(R, "S993_Nr", AGroup) And Eq(R, "S993_Terminal", ATerminal))
        End Function
        Public Function T904Get(ByVal AKst As Object) As DataRow
            Return Row("T904_Kostenstelle", Function(R) Eq(R, "T904_Nr", AKst))
        End Function
        Public Function T905Terminal(ByVal AT905Nr As String, ByVal AParam1 As Object, ByVal AParam2 As Object) As DataRow
            Return Row("T905_ArbMasch", Function(R) Eq(R, "T905_Nr", AT905Nr))
        End Function
        Public Function TA05Get(ByVal AFANr As String, ByVal ACmd As IDbCommand) As DataRow
            Return Row("TA05_FAK1", Function(R) Eq(R, "TA05_FA_Nr", AFANr))
        End Function
        Public Function TA06Get(ByVal ABelegNr As String, ByVal ACmd As IDbCommand) As DataRow
            Return Row("TA06_FAD1", Function(R) Eq(R, "TA06_BelegNr", ABelegNr))
        End Function
        Public Function TA20Get(ByVal AArtikelNr As String, ByVal ACmd As IDbCommand) As DataRow
            Return Row("TA20_Artikel", Function(R) Eq(R, "TA20_ArtikelNr", AArtikelNr))
        End Function
        Public Function TA22Get(ByVal ARueckArt As Object) As DataRow
            Return Row("TA22_Rueckmeldeart", Function(R) Eq(R, "TA22_Nr", ARueckArt))
        End Function
        ''' <summary>
        ''' The newest work-step booking at the workplace.
        ''' </summary>
        Public Function TA55GetLastOrder(ByVal APlatz As String) As DataRow
            Return Row("TA55_FAB1", Function(R) Eq(R, "TA55_Platz", APlatz), "TA55_DatumTS")
        End Function
        ''' <summary>
        ''' The newest work-step booking of the document with the record flag AKind.
        ''' </summary>
        Public Function TA55GetLast(ByVal ABelegNr As String, ByVal AKind As String) As DataRow
            Return Row("TA55_FAB1", Function(R) Eq(R, "TA55_BelegNr", ABelegNr) And Eq(R, "TA55_SatzFlag", AKind), "TA55_DatumTS")
        End Function
        ''' <summary>
        ''' The person's newest order booking at or before ADate.
        ''' </summary>
        Public Function TA51GetLastBuch(ByVal ADate As Date, ByVal APersNr As Long) As DataRow
            Return Row("TA51_FAB1", Function(R) Eq(R, "TA51_PersNr", APersNr) AndAlso CDate(R("TA51_DatumTS")) <= ADate, "TA51_DatumTS")
        End Function
        Public Function T940GetTag(ByVal ADate As Date, ByVal APersNr As Object) As DataRow
            Return Row("T940_Tag", Function(R) Eq(R, "T940_PersNr", APersNr) AndAlso CDate(R("T940_Datum")).Date = ADate.Date)
        End Function
        Public Function T940PruefStatusFehler(ByVal ADate As Date, ByVal APersNr As Long) As Boolean
            Dim lRow As DataRow = T940GetTag(ADate, APersNr)
            Return lRow IsNot Nothing AndAlso Eq(lRow, "T940_StatusFehler", 1)
        End Function

        Public Function T910Read(ByVal APersNr As Long, ByRef ADr As DataRow) As Boolean
            ADr = Row("T910_Personalliste", Function(R) Eq(R, "T910_Nr", APersNr))
            Return ADr IsNot Nothing
        End Function
        ''' <summary>
        ''' The personnel number of a card, 0 when the card is unknown.
        ''' </summary>
        Public Function T912GetPersNr(ByVal ACardNr As Long) As Long
            Dim lRow As DataRow = Row("T912_Ausweis", Function(R) Eq(R, "T912_Nr", ACardNr))
            Return If(lRow Is Nothing, 0, CLng(lRow("T912_PersNr")))
        End Function
        Public Function T957Get(ByVal APersNr As Long) As String
            Dim lRow As DataRow = Row("T957_PersInfo", Function(R) Eq(R, "T957_PersNr", APersNr))
            Return If(lRow Is Nothing, "", Convert.ToString(lRow("T957_Text")))
        End Function
        ''' <summary>
        ''' The work plan of an article group, in step order.
        ''' </summary>
        Public Function TA18GetTable(ByVal AArtGr As String, ByVal ACmd As IDbCommand) As DataTable
            Dim lTable As DataTable = Tab("TA18_Arbeitsplan")
            If lTable Is Nothing Then Return Nothing
            Dim lCopy As DataTable = lTable.Clone
            For Each lRow As DataRow In Rows("TA18_Arbeitsplan", Function(R) Eq(R, "TA18_ArtGr", AArtGr)).OrderBy(Function(R) R("TA18_FA_AgNr"))
                lCopy.ImportRow(lRow)
            Next
            Return lCopy
        End Function
        ''' <summary>
        ''' The time type of a workplace's time key for a pay type.
        ''' </summary>
        Public Function TA25Get(ByVal ATA25Kn As Object, ByVal AEntlohnung As Object) As String
            Dim lRow As DataRow = Row("TA25_Zeitart", Function(R) Eq(R, "TA25_Kn", ATA25Kn) And Eq(R, "TA25_Entlohnung", AEntlohnung))
            Return If(lRow Is Nothing, "", Convert.ToString(lRow("TA25_Zeitart")))
        End Function
        Public Function TA29GetZeitart(ByVal ATA29Nr As String) As String
            Dim lRow As DataRow = Row("TA29_Taetigkeit", Function(R) Eq(R, "TA29_Nr", ATA29Nr))
            Return If(lRow Is Nothing, "", Convert.ToString(lRow("TA29_Zeitart")))
        End Function
        Public Function T900GetValue(ByVal AName As String) As String
            Dim lRow As DataRow = Row("T900_GlobPar", Function(R) Eq(R, "T900_Name", AName))
            Return If(lRow Is Nothing, "", Convert.ToString(lRow("T900_Wert")))
        End Function
#End Region

#Region "T951 bookings"
        ''' <summary>
        ''' The person's newest booking of a kind at or before ADate (bsa: of ADate's booking day).
        ''' The kinds by record type: Kommen K and G; bgeht, Produktiv and AO the attendance a leave
        ''' ends, K and A; the others every type but N.
        ''' </summary>
        Public Function T951BD1LastSa(ByVal APersNr As Long, ByVal ADate As Date, ByRef ADr As DataRow, ByVal AKind As ktBuchung,
                                      Optional ByVal ACmd As IDbCommand = Nothing) As Boolean
            Dim lTypes As String()
            Select Case AKind
                Case ktBuchung.Kommen
                    lTypes = {"K", "G"}
                Case ktBuchung.bgeht, ktBuchung.Produktiv, ktBuchung.AO
                    lTypes = {"K", "A"}
                Case Else
                    lTypes = Nothing
            End Select
            ADr = Row("T951_Buchungsdaten", Function(R) Comp(R, "T951_FirmaNr") AndAlso Eq(R, "T951_PersNr", APersNr) AndAlso
                          If(lTypes Is Nothing, Not Eq(R, "T951_Satzart", "N"), lTypes.Contains(Convert.ToString(R("T951_Satzart")))) AndAlso
                          If(AKind = ktBuchung.bsa, CDate(R("T951_TagId")).Date = ADate.Date, CDate(R("T951_DatumTS")) <= ADate), "T951_DatumTS")
            Return ADr IsNot Nothing
        End Function

        ''' <summary>
        ''' The booking day as a day id: ADate's day, or the day of the last booking while the person
        ''' is still present since it (not G) from that day or the day before, unless a K starts a
        ''' new day.
        ''' </summary>
        Public Function T951GetTagId(ByVal ADr As DataRow, ByVal ADate As Date, ByVal ASa As String) As String
            Dim lDay As Date = ADate.Date
            If ADr IsNot Nothing AndAlso ASa <> "K" AndAlso Not Eq(ADr, "T951_Satzart", "G") AndAlso CDate(ADr("T951_TagId")).Date >= lDay.AddDays(-1) Then
                lDay = CDate(ADr("T951_TagId")).Date
            End If
            Return T951TagIdCalc(lDay)
        End Function

        Public Function T951TagIdCalc(ByVal ADate As Date) As String
            Return DateFormatter.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)
        End Function

        ''' <summary>
        ''' The booking day a booking at ADatumTS belongs to: its own day.
        ''' </summary>
        Public Function T951TagIdCheck(ByVal ADatumTS As Date, ByVal ASatzart As String, ByVal ADate As Date) As Date
            Return ADatumTS.Date
        End Function

        Public Function T951BD1KGCount(ByVal APersNr As Long, ByVal ATagId As Date) As Integer
            Return Rows("T951_Buchungsdaten", Function(R) Comp(R, "T951_FirmaNr") AndAlso Eq(R, "T951_PersNr", APersNr) AndAlso
                            (Eq(R, "T951_Satzart", "K") Or Eq(R, "T951_Satzart", "G")) AndAlso CDate(R("T951_TagId")).Date = ATagId.Date).Count
        End Function

        ''' <summary>
        ''' The next record type, computed on the maker's server by rules no caller shows; here the
        ''' plainest rule: G after a K, else K (from the person's last K or G booking).
        ''' </summary>
        Public Function T951BD1SACalc(ByVal ADate As Date, ByVal APersNr As Long, ByVal AKst As Object, ByVal ATimeModel As TimeModel,
                                      ByRef ASa As String, ByVal ATagId As String, ByVal ADateTo As Date) As Boolean
            Dim lLast As DataRow = Nothing
            ASa = "K"
            If T951BD1LastSa(APersNr, ADate, lLast, ktBuchung.Kommen) AndAlso Eq(lLast, "T951_Satzart", "K") Then ASa = "G"
            Return True
        End Function

        ''' <summary>
        ''' The day's time model, combined on the maker's server; here only the given values.
        ''' </summary>
        Public Function T921Comb(ByVal AAzm As Object, ByVal ASchicht As Integer, ByVal AZeitmodell As Object, ByVal ADr As DataRow,
                                 ByVal ACalc As Boolean) As TimeModel
            Return New TimeModel With {.AZM = AAzm, .Schicht = ASchicht, .Zeitmodell = AZeitmodell}
        End Function

        Public Sub T951BD1InsertN(ByVal ADatumTS As Date, ByVal ATagId As Date, ByVal APersNr As Long, ByVal ASatzart As String,
                                  ByVal AKst As String, ByVal AArbIst As String, ByVal ARueckNr As String, ByVal AMenge As Double,
                                  ByVal AZeitart As String, ByVal AText As String, ByVal AStatus As String, ByVal ATaetigkeit As String,
                                  ByVal AFlag As Integer, ByVal ABemerkung As String)
            Insert("T951_Buchungsdaten", "T951_FirmaNr", AppContext.G_Comp.Nr, "T951_PersNr", APersNr, "T951_DatumTS", ADatumTS,
                   "T951_TagId", ATagId.Date, "T951_Satzart", ASatzart, "T951_KST", AKst, "T951_ArbIst", AArbIst,
                   "T951_RueckNr", ARueckNr, "T951_Menge", AMenge, "T951_Zeitart", AZeitart, "T951_Status", AStatus,
                   "T951_Taetigkeit", ATaetigkeit, "T951_Terminal", SysVar.G_TerminalName)
        End Sub

        ''' <summary>
        ''' A pause booking; an active one until cancelled.
        ''' </summary>
        Public Sub T939Insert(ByVal ADatumTS As Date, ByVal ATagId As Date, ByVal APersNr As Long, ByVal ASatzart As String,
                              ByVal AText As String, ByVal AParam As Object)
            Insert("T939_PauseDyn", "T939_FirmaNr", AppContext.G_Comp.Nr, "T939_PersNr", APersNr, "T939_Datum", ATagId.Date,
                   "T939_DatumTS", ADatumTS, "T939_Satzart", ASatzart, "T939_Aktiv", 1)
        End Sub
#End Region

#Region "Order bookings"
        ''' <summary>
        ''' Writes one order booking (TA51). The Optional tail follows the callers' positions.
        ''' </summary>
        Public Function TA50Write(ByVal ADatum As Date, ByVal APersNr As Long, ByVal ATagId As Date, ByVal ABelegNr As String,
                                  ByVal AText As String, ByVal AEntlohnung As String, ByVal APlatz As String,
                                  ByVal ATE As Double, ByVal ATR As Double, ByVal AZus As Double, ByVal AMengeGut As Double, ByVal AMengeAus As Double,
                                  ByVal AStatus As String, ByVal ATerminal As String, ByVal APersNr2 As Long, ByVal ANr As Decimal,
                                  ByVal AFAArt As String, ByVal AText2 As String, ByVal ABuArt As String, ByVal AAnfangTS As Date,
                                  Optional ByVal AText3 As String = "", Optional ByVal AMglId As Long = 0, Optional ByVal ATRMan As Double = 0,
                                  Optional ByVal ATA11Nr As String = "", Optional ByVal ACharge As String = "",
                                  Optional ByVal AVal1 As Double = 0, Optional ByVal AVal2 As Double = 0, Optional ByVal AVal3 As Double = 0,
                                  Optional ByVal AVal4 As Double = 0, Optional ByVal AVal5 As Double = 0, Optional ByVal AParam As Object = Nothing,
                                  Optional ByVal AXml As XmlDocument = Nothing) As String
            Insert("TA51_FAB1", "TA51_PersNr", APersNr, "TA51_DatumTS", Now, "TA51_Datum", ADatum, "TA51_TagId", ATagId.Date,
                   "TA51_BelegNr", ABelegNr, "TA51_Entlohnung", AEntlohnung, "TA51_Platz_Ist", APlatz, "TA51_Soll_TE", ATE,
                   "TA51_TR", ATR, "TA51_Zus", AZus, "TA51_MengeGut", AMengeGut, "TA51_MengeAus", AMengeAus, "TA51_Auf_Stat", AStatus,
                   "TA51_Terminal", ATerminal, "TA51_FA_Art", AFAArt, "TA51_BuArt", ABuArt, "TA51_AnfangTS", AAnfangTS,
                   "TA51_MglId", AMglId, "TA51_TRMan", ATRMan, "TA51_TA11Nr", ATA11Nr, "TA51_Charge", ACharge,
                   "TA51_Wert1", AVal1, "TA51_Wert2", AVal2, "TA51_Wert3", AVal3, "TA51_Wert4", AVal4, "TA51_Wert5", AVal5)
            Return ""
        End Function

        Public Sub TA06SetStatusBelegNrN(ByVal ADate As Date, ByVal APersNr As Long, ByVal ABelegNr As String, ByVal AStatus As String, ByVal APlatz As String)
            Dim lRow As DataRow = TA06Get(ABelegNr, Nothing)
            If lRow Is Nothing Then Return
            lRow("TA06_Auf_Stat") = AStatus : lRow("TA06_Platz_Ist") = APlatz : lRow("TA06_PersNr") = APersNr
            Con().Save(lRow.Table)
        End Sub

        ''' <summary>
        ''' Saves the quantities of a list under a new number and returns it.
        ''' </summary>
        Public Function UA51_SaveMengenList(ByVal AList As Collection) As Long
            Dim lNr As Long = Rows("UA51_MengenListe", Function(R) True).Select(Function(R) CLng(R("UA51_Nr"))).DefaultIfEmpty(0).Max + 1
            For i As Integer = 1 To AList.Count
                Insert("UA51_MengenListe", "UA51_Nr", lNr, "UA51_Pos", i, "UA51_Wert", AList(i))
            Next
            Return lNr
        End Function
#End Region

#Region "Records from XML"
        ''' <summary>
        ''' A value set with every column of the table: dates set to ADateDefault, numbers to 0,
        ''' texts empty.
        ''' </summary>
        Private Function GetClv(ByVal ATable As String, ByVal ADateDefault As String) As CollectionVars
            Dim lVars As New CollectionVars(ATable)
            Dim lTable As DataTable = Tab(ATable)
            If lTable Is Nothing Then Return lVars
            For Each lCol As DataColumn In lTable.Columns
                If lCol.DataType Is GetType(Date) Then
                    lVars.Put(ADateDefault, lCol.ColumnName)
                ElseIf lCol.DataType Is GetType(String) Then
                    lVars.Put("", lCol.ColumnName)
                Else
                    lVars.Put("0", lCol.ColumnName)
                End If
            Next
            Return lVars
        End Function
        Public Function TA01_GetClv(ByVal ADateDefault As String) As CollectionVars
            Return GetClv("TA01_AUK0", ADateDefault)
        End Function
        Public Function TA05_GetClv(ByVal ADateDefault As String) As CollectionVars
            Return GetClv("TA05_FAK1", ADateDefault)
        End Function
        Public Function TA06_GetClv() As CollectionVars
            Return GetClv("TA06_FAD1", "")
        End Function
        Public Function TA05_CopyUpdate(ByVal AVars As CollectionVars) As CollectionVars
            Dim lCopy As New CollectionVars(AVars.Name)
            For Each lPair As KeyValuePair(Of String, Object) In AVars.Values
                lCopy.Put(lPair.Value, lPair.Key)
            Next
            Return lCopy
        End Function

        ''' <summary>
        ''' The value set as one record: &lt;table&gt;&lt;column&gt;value&lt;/column&gt;…&lt;/table&gt;.
        ''' </summary>
        Public Function XMLFromCl(ByVal ATable As String, ByVal AVars As CollectionVars) As String
            Dim lDoc As New XmlDocument
            lDoc.AppendChild(lDoc.CreateElement(ATable))
            For Each lPair As KeyValuePair(Of String, Object) In AVars.Values
                lDoc.DocumentElement.AppendChild(lDoc.CreateElement(lPair.Key)).InnerText = Convert.ToString(lPair.Value)
            Next
            Return lDoc.OuterXml
        End Function

        ''' <summary>
        ''' Writes the record of AXmlNew into the table: the row whose key (the primary key, else the
        ''' first column) is AKey is updated, else added. Returns "" or the error text.
        ''' </summary>
        Public Function XML_InsertRecord(ByVal ATable As String, ByVal AKey As String, ByVal AXmlOrg As String, ByVal AXmlNew As String,
                                         ByVal ADate As String, ByVal AFlag As Boolean, ByVal AParam As Object, ByVal AFlag2 As Boolean) As String
            Try
                Dim lTable As DataTable = Tab(ATable)
                If lTable Is Nothing Then Return "no table " & ATable
                Dim lKey As DataColumn = If(lTable.PrimaryKey.Length > 0, lTable.PrimaryKey(0), lTable.Columns(0))
                Dim lRow As DataRow = Row(ATable, Function(R) Eq(R, lKey.ColumnName, AKey))
                If lRow Is Nothing Then lRow = lTable.NewRow
                Dim lDoc As New XmlDocument
                lDoc.LoadXml(AXmlNew)
                For Each lNode As XmlNode In lDoc.DocumentElement.ChildNodes
                    Dim lCol As DataColumn = lTable.Columns(lNode.Name)
                    If lCol Is Nothing Then Throw New DataException("Invalid column name '" & lNode.Name & "'.")
                    lRow(lCol) = If(lNode.InnerText = "" And lCol.DataType IsNot GetType(String), DBNull.Value,
                                    Convert.ChangeType(lNode.InnerText, lCol.DataType, CultureInfo.CurrentCulture))
                Next
                lRow(lKey) = AKey
                If lRow.RowState = DataRowState.Detached Then lTable.Rows.Add(lRow)
                Con().Save(lTable)
                Return ""
            Catch ex As Exception
                RaiseEvent OnLog(Nothing, "DBErr", "XML_InsertRecord " & ATable & ": " & ex.Message)
                Return ex.Message
            End Try
        End Function
#End Region

    End Module

End Namespace
