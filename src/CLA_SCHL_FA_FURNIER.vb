' Copies order positions from the ERP table POS into the TA01, TA05 and TA06 records.
' ImportFurnier opens both connections and stamps the run in DateImport. It marks unflagged
' positions "UE", hands each selected row to ImportTA, then flips "UE" to "KS". ImportTA writes
' the TA01 record first, then the TA05 record built from it, then one TA06 record per TA18 row of
' the article group of "FU_FIX". Every XML_InsertRecord call reads the shared DateImport, so the
' helpers only get a current stamp when ImportFurnier has set it first.
Imports SBSTools.SysVar
Imports SBSTools.SqlAccess
Imports SBSTools.DateFormatter
Imports SBSTools.CollectionVars


Public Class CLA_SCHL_FA_FURNIER

    ''' <summary>
    ''' Set once at the start of each ImportFurnier run and passed to every XML_InsertRecord call,
    ''' so all records written in one run carry the same stamp; it also forms the "FUMA_" origin
    ''' name.
    ''' </summary>
    Private Shared DateImport As String

    ''' <summary>
    ''' On the normal path and when the ERP connect fails, the result is an empty string; failures
    ''' are reported through to001_Msg.MsgLog or added to ACl_Log rather than returned.
    ''' </summary>
    Public Shared Function ImportFurnier(ByRef ADBConErp As System.Data.IDbConnection, _
                                            ByVal ACl_Log As Collection, _
                                            Optional ByVal AUser As String = "ADM") As String

        ImportFurnier = ""


        Dim sReturn As String = ""
        Dim sMsg As String
        Dim sMELDART As String
        Dim iMELDART As System.Diagnostics.EventLogEntryType


        ' With no connection passed, the shared SysVar.DBConERP is opened and, because the
        ' parameter is ByRef, handed back to the caller.
        If ADBConErp Is Nothing Then

            sMsg = SBSTools.SqlAccess.DBOpen(SBSTools.SysVar.DBConERP, SBSTools.SysVar.DBConnectionStringERP, SBSTools.SysVar.DBConTypERP)
            If sMsg.Length > 0 Then
                'Eventlog + Messagebox
                sMsg = "Failed to connect to ERP-Database >" & sMsg & "<"
                sMELDART = "ImpTAErr"
                iMELDART = System.Diagnostics.EventLogEntryType.Error
                to001_Msg.MsgLog(sMsg, sMELDART, iMELDART)
                Return sReturn
            End If
            ADBConErp = SBSTools.SysVar.DBConERP
        End If

        ' Taken before any record is written, so every record of the run gets this one stamp.
        DateImport = SBSTools.DateFormatter.GetDate(0, Now(), SBSTools.SysVar.G_SepDate, SBSTools.SysVar.G_SepTime, False)

        If ADBConErp.State <> Data.ConnectionState.Open Then
            ADBConErp.ConnectionString = SBSTools.SysVar.DBConnectionStringERP
            Try
                ADBConErp.Open()
            Catch excep As Exception
                ACl_Log.Add("Error on DB-Open in ImportFurnier" & vbNewLine & excep.Message)
                ImportFurnier = False
                Exit Function
            End Try
        End If


        ' The shared DBCon is opened here too; the DataService calls further down are given
        ' Nothing instead of a connection.
        If SBSTools.SysVar.DBCon.State <> Data.ConnectionState.Open Then
            SBSTools.SysVar.DBCon.ConnectionString = SBSTools.SysVar.DBConnectionString
            Try
                SBSTools.SysVar.DBCon.Open()
            Catch excep As Exception
                ACl_Log.Add("Error on DB-Open in ks202_ImporttoTA05" & vbNewLine & excep.Message)
                ImportFurnier = False
                Exit Function
            End Try
        End If


        Dim _DBCmd1 As IDbCommand
        _DBCmd1 = ADBConErp.CreateCommand


        Dim Ds_POS As DataSet = Nothing
        Dim Dr_POS As DataRow = Nothing
        Dim Dt_POS As DataTable = Nothing
        Dim sSql As String
        Dim i As Integer


        'Update / set Pos.KLAKURZ "UE" wenn leer
        sSql = "Update POS set POS.KLAKURZ = ""UE"""
        sSql &= "WHERE (((POS.KLAKURZ) Is Null))"
        SBSTools.SqlAccess.SQLDirect(sSql, "CLA_SCHL_FA_FURNIER.ImportFurnier", _DBCmd1, "", False)


        ' Only "UE" rows with VORGNR 1 are imported; "UE" rows with any other VORGNR are still
        ' switched to "KS" below without being imported.
        sSql = "Select * "
        sSql &= "FROM POS "
        sSql &= "WHERE (((POS.KLAKURZ) = ""UE"") And ((POS.VORGNR) = 1)) "


        Ds_POS = SBSTools.SqlAccess.GetDataSql("POS", sSql, Nothing, _DBCmd1, "", Nothing)

        If Not (Ds_POS Is Nothing) Then
            Dt_POS = Ds_POS.Tables("POS")
            If Not (Dt_POS Is Nothing) Then
                For i = 0 To Dt_POS.Rows.Count - 1
                    Dr_POS = Dt_POS.Rows(i)
                    ' Every row of the run gets the same origin name, "FUMA_" followed by the
                    ' stamp, which ImportTA05 stores in TA05_HERKUNFT.
                    ImportTA(Dr_POS, "FUMA_" & DateImport)
                Next i
            End If
        End If


        'Update / set Pos.KLAKURZ "KS" wenn "UE"
        sSql = "Update POS set POS.KLAKURZ = ""KS"""
        ' Runs after the loop, so imported rows leave the "UE" set and are not picked up next run;
        ' if ImportTA throws, this is not reached and the rows stay "UE".
        sSql &= "WHERE POS.KLAKURZ = ""UE"""
        SBSTools.SqlAccess.SQLDirect(sSql, "CLA_SCHL_FA_FURNIER.ImportFurnier", _DBCmd1, "", False)


        ' The command was created on ADBConErp, so this closes the caller's connection as well,
        ' even when it was passed in already open.
        If Not (_DBCmd1 Is Nothing) Then
            _DBCmd1.Connection.Close()
            _DBCmd1.Dispose()
            _DBCmd1 = Nothing


        End If


        ADBConErp.Close()

        Return sReturn

    End Function
#Region "Import for Furnier TA024"
    ''' <summary>
    ''' ImportTA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ImportTA(ByVal Adr As DataRow, ByVal AFileName As String) As String

        ImportTA = ""

        Dim Dr_TA20 As DataRow = Nothing
        Dim Dt_TA18 As DataTable = Nothing
        Dim Dr_TA18 As DataRow = Nothing
        Dim Cl_TA05 As SBSTools.CollectionVars = Nothing
        Dim Cl_TA01 As SBSTools.CollectionVars = Nothing
        Dim Cl_TA06 As SBSTools.CollectionVars = Nothing
        Dim sDateTimeSoll As String = ""
        Dim sArtGr As String = ""
        Dim sArtikelNr As String = ""
        Dim sXMLTA06 As String = ""
        Dim sAkPos As String = ""
        Dim i As Integer


        ' A fixed default date of 01.01.2000 seeds both the TA01 and TA05 templates.
        sDateTimeSoll = SBSTools.DateFormatter.SetDate("01", "01", "2000", SBSTools.SysVar.G_SepDate, SBSTools.SysVar.G_SepTime, True)

        Cl_TA01 = ImportTA01(Adr, sDateTimeSoll)

        ' Every position gets the fixed article "FU_FIX"; its TA20 article group selects the TA18
        ' rows. If no TA20 row is found, sArtGr stays empty and is still passed to TA18GetTable.
        sArtikelNr = "FU_FIX"
        Dr_TA20 = SBSTools.DataService.TA20Get(sArtikelNr, Nothing)
        If Not (Dr_TA20 Is Nothing) Then
            sArtGr = Dr_TA20("TA20_ArtGr")
        End If


        Cl_TA05 = ImportTA05(Adr, sDateTimeSoll, AFileName, Cl_TA01, Dr_TA20, sArtikelNr)


        Dt_TA18 = SBSTools.DataService.TA18GetTable(sArtGr, Nothing)

        If Not (Dt_TA18 Is Nothing) Then

            ' One collection is fetched and reused for every TA18 row; each pass overwrites the
            ' keys set below, while any other field keeps its template value.
            Cl_TA06 = SBSTools.DataService.TA06_GetClv()

            For i = 0 To Dt_TA18.Rows.Count - 1
                Dr_TA18 = Dt_TA18.Rows(i)


                Cl_TA06.Put(Cl_TA05.GetValue("TA05_FA_NR"), "TA06_FA_NR")
                Cl_TA06.Put(Dr_TA18("TA18_FA_AgNr"), "TA06_FA_AGNR")
                Cl_TA06.Put("0", "TA06_FA_SORT")
                Cl_TA06.Put("FX", "TA06_FA_ART")
                ' The document number is FA number, AGNR and sort "0" joined as text, e.g.
                ' "12343", "10" and "0" give "12343100"; it is also the key of the insert.
                sAkPos = Cl_TA06.GetValue("TA06_FA_NR")
                sAkPos = sAkPos + Cl_TA06.GetValue("TA06_FA_AGNR")
                sAkPos = sAkPos + Cl_TA06.GetValue("TA06_FA_SORT")
                Cl_TA06.Put(sAkPos, "TA06_BELEGNR")
                Cl_TA06.Put(Dr_TA18("TA18_Bez"), "TA06_AGBEZ")
                Cl_TA06.Put(Dr_TA18("TA18_Platz"), "TA06_PLATZ_SOLL")

                Cl_TA06.Put(sArtikelNr, "TA06_ARTIKELNR")
                Cl_TA06.Put("01", "TA06_RUECKART")
                Cl_TA06.Put("QM3", "TA06_MEEINHEIT")
                Cl_TA06.Put("1", "TA06_MEFAKTOR")
                ' The target quantity is taken unchanged from MENGE of the POS row, with unit
                ' "QM3" and factor 1.
                Cl_TA06.Put(Adr("MENGE"), "TA06_SOLL_ME")

                sXMLTA06 = SBSTools.DataService.XMLFromCl("TA06_FAD1", Cl_TA06)

                SBSTools.DataService.XML_InsertRecord("TA06_FAD1", sAkPos, sXMLTA06, sXMLTA06, DateImport, False, Nothing, False)
            Next i

        End If


    End Function

    ''' <summary>
    ''' Import TA01
    ''' </summary>
    ''' <param name="Adr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ImportTA01(ByVal Adr As DataRow, _
                                       ByVal ADateDefault As String) As SBSTools.CollectionVars

        ImportTA01 = Nothing

        Dim sAuftrNr As String
        Dim sXMLTA01 As String

        ' The template is filled with the default date; only order number, order type "FX" and
        ' customer number are set from the row.
        ImportTA01 = SBSTools.DataService.TA01_GetClv(ADateDefault)

        sAuftrNr = Adr("AUFNR")
        ImportTA01.Put(sAuftrNr, "TA01_KD_AUFNR")
        ImportTA01.Put("FX", "TA01_AUFT_ART")
        ImportTA01.Put(Adr("KND_NR"), "TA01_DEBITOR")

        sXMLTA01 = SBSTools.DataService.XMLFromCl("TA01_AUK0", ImportTA01)

        ' The order number is the key, so every position of the same order repeats this insert
        ' with the same key.
        SBSTools.DataService.XML_InsertRecord("TA01_AUK0", sAuftrNr, sXMLTA01, sXMLTA01, DateImport, False, Nothing, False)

    End Function


    ''' <summary>
    ''' Fill FilltoTA05
    ''' </summary>
    ''' <param name="Adr"></param>
    ''' <param name="ADateDefault">Todatum</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ImportTA05(ByVal Adr As DataRow, _
                                       ByVal ADateDefault As String, _
                                       ByVal AFileName As String, _
                                       ByRef AClv_TA01 As SBSTools.CollectionVars, _
                                       ByRef Adr_ta20 As DataRow, _
                                       ByVal AArtNr As String) As SBSTools.CollectionVars

        ImportTA05 = Nothing

        Dim Clv_TA05_2 As SBSTools.CollectionVars = Nothing
        Dim Id As String = ""
        Dim Id_KD_AUFNR As String = ""
        Dim sPositionID As String = ""
        Dim xUpdate As String
        Dim xOrginal As String
        Dim sAusgang As String = ""
        Dim sArtikelNr As String = ""
        Dim sItemBez As String = ""
        Dim sArBStationNr As String = ""
        Dim dVolumen As Double


        ImportTA05 = SBSTools.DataService.TA05_GetClv(ADateDefault)


        sPositionID = Adr(0)


        If IsNumeric(sPositionID) Then
            If CInt(sPositionID) < 10 Then
                sPositionID = StrNumFmt(sPositionID, "&&")
            End If
        End If
        ' The FA number is AUFNR and POSNR joined as text, e.g. AUFNR 1234 and POSNR 3 give
        ' "12343"; ImportTA reuses it for every TA06 record.
        Id = CStr(Adr("AUFNR")) & CStr(Adr("POSNR"))
        Id_KD_AUFNR = Adr("KND_NR")
        sArtikelNr = AArtNr
        ' A DBNull in VERARB or HOLZART leaves the text empty instead of passing DBNull to
        ' ReplaceDos2Win.
        If Not (Adr("VERARB") Is System.DBNull.Value) Then sArBStationNr = ReplaceDos2Win(Adr("VERARB"))
        If Not (Adr("HOLZART") Is System.DBNull.Value) Then sItemBez = ReplaceDos2Win(Adr("HOLZART"))

        ImportTA05.Put(Id, "TA05_FA_NR")
        ImportTA05.Put(AClv_TA01.GetValue("TA01_KD_AUFNR"), "TA05_KD_AUFNR")
        ImportTA05.Put("FX", "TA05_AUFART")
        ImportTA05.Put(sArtikelNr, "TA05_ARTIKELNR")
        ImportTA05.Put(sItemBez, "TA05_ARTIKELBEZ")
        ImportTA05.Put("", "TA05_MODELL")
        ImportTA05.Put(Id_KD_AUFNR, "TA05_MASTERAUFNR")
        ImportTA05.Put(Adr("LDATUM"), "TA05_STARTTERMIN")
        ImportTA05.Put(Adr("SORTART"), "TA05_TEXT03")

        If Not (Adr("KLASSE") Is System.DBNull.Value) Then
            ' KLASSE is cut to its first 50 characters before the characters are converted.
            ImportTA05.Put(ReplaceDos2Win(Mid(Adr("KLASSE"), 1, 50)), "TA05_TEXT05")
        Else
            ImportTA05.Put("", "TA05_TEXT05")
        End If

        ImportTA05.Put(Adr("MENGE").ToString, "TA05_MENGEIST")
        ImportTA05.Put(Adr("PREIS").ToString, "TA05_PREIS")
        ImportTA05.Put(Adr("LANG").ToString, "TA05_MASS01")
        ImportTA05.Put(Adr("BREIT").ToString, "TA05_MASS02")
        ImportTA05.Put(Mid(Adr("PARTIE").ToString, 1, 8), "TA05_MERKM_ID")
        ' Volume is MENGE times LANG times BREIT divided by 1,000,000; e.g. MENGE 2, LANG 2000,
        ' BREIT 500 gives 2.
        dVolumen = (Adr("MENGE") * (Adr("LANG") * Adr("BREIT"))) / 1000000
        ImportTA05.Put(dVolumen.ToString, "TA05_VOLUMEN")
        ImportTA05.Put(AFileName, "TA05_HERKUNFT")
        ImportTA05.Put("0", "TA05_LAGERPLATZ")
        ImportTA05.Put(sItemBez, "TA05_TEXT02")
        ImportTA05.Put(Mid(sArBStationNr, 1, 50), "TA05_TEXT04")


        ' The second collection comes from TA05_CopyUpdate, and the two versions go to the insert
        ' as original and update XML.
        Clv_TA05_2 = SBSTools.DataService.TA05_CopyUpdate(ImportTA05)


        Id = ImportTA05.GetValue("TA05_FA_NR")
        xOrginal = SBSTools.DataService.XMLFromCl("TA05_FAK1", ImportTA05)
        xUpdate = SBSTools.DataService.XMLFromCl("TA05_FAK1", Clv_TA05_2)

        sAusgang = SBSTools.DataService.XML_InsertRecord("TA05_FAK1", Id, xOrginal, xUpdate, DateImport, False, Nothing, False)


    End Function

    ''' <summary>
    ''' Replaces four specific characters with ß, ä, ü and ö; each Replace starts at the first
    ''' character and changes at most 60 occurrences, so any further ones stay as they are.
    ''' </summary>
    Private Shared Function ReplaceDos2Win(ByVal ASrc As String) As String

        ReplaceDos2Win = Replace(ASrc, "¯", "ß", 1, 60)
        ReplaceDos2Win = Replace(ReplaceDos2Win, "õ", "ä", 1, 60)
        ReplaceDos2Win = Replace(ReplaceDos2Win, "³", "ü", 1, 60)
        ReplaceDos2Win = Replace(ReplaceDos2Win, "÷", "ö", 1, 60)

    End Function
#End Region


End Class
