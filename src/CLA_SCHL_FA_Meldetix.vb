Imports SBSTools.SysVar
Imports SBSTools.DateFormatter


''' <summary>
''' Creates an order from the parts of a scanned order number: the customer order (TA01), the
''' production order numbered AVorgNr &amp; AVaAr &amp; ASuTyp &amp; AAufNr (TA05) and one step (TA06)
''' for each TA18 row of the work plan ASuTyp.
''' </summary>
Public Class CLA_SCHL_FA_Meldetix

    ''' <summary>
    ''' Records are written in a fixed order: the customer order, then the production order, then
    ''' the work-plan steps. Each insert's returned text is appended to the result, so the caller
    ''' gets all of them joined in that order.
    ''' </summary>
    Public Shared Function ImportTA(ByVal AFileName As String, ByVal AUser As String, ByVal AKdNr As String, ByVal ASuTyp As String,
                                    ByVal AArtikelNr As String, ByVal AVorgNr As String, ByVal AVaAr As String, ByVal AAufNr As String,
                                    ByVal AMenge As String, ByVal ALang As String, ByVal ABreit As String) As String

        ImportTA = ""

        Dim Cl_TA01 As SBSTools.CollectionVars = Nothing
        Dim Cl_TA05 As SBSTools.CollectionVars = Nothing
        Dim Cl_TA06 As SBSTools.CollectionVars = Nothing
        Dim Dt_TA18 As DataTable = Nothing
        Dim Dr_TA18 As DataRow = Nothing
        ' Computed once, so every record of one call carries the same import time, both as the
        ' date argument of each insert and inside TA05_HERKUNFT.
        Dim sDateImport As String = GetDate(0, Now(), G_SepDate, G_SepTime, False)
        ' A fixed date, 1 January 2000, passed as the date argument when the TA01 and TA05 value
        ' sets are created.
        Dim sDateTimeSoll As String = SetDate("01", "01", "2000", G_SepDate, G_SepTime, True)
        ' Plain concatenation with no separator: AVorgNr "1234", AVaAr "A", ASuTyp "ST" and AAufNr
        ' "01" give "1234AST01". Different splits of the same characters therefore give the same
        ' number.
        Dim sFANr As String = AVorgNr & AVaAr & ASuTyp & AAufNr
        Dim sXML As String = ""
        Dim sAkPos As String = ""
        Dim i As Integer

        ' Only the customer order number and debtor are set here; every other field keeps the
        ' value TA01_GetClv gave it.
        Cl_TA01 = SBSTools.DataService.TA01_GetClv(sDateTimeSoll)
        Cl_TA01.Put(AVorgNr, "TA01_KD_AUFNR")
        Cl_TA01.Put(AKdNr, "TA01_DEBITOR")
        sXML = SBSTools.DataService.XMLFromCl("TA01_AUK0", Cl_TA01)
        ' Plain assignment, not &=, so this result starts the returned text. The same XML is
        ' passed as both old and new record.
        ImportTA = SBSTools.DataService.XML_InsertRecord("TA01_AUK0", AVorgNr, sXML, sXML, sDateImport, False, Nothing, False)

        Cl_TA05 = SBSTools.DataService.TA05_GetClv(sDateTimeSoll)
        Cl_TA05.Put(sFANr, "TA05_FA_NR")
        Cl_TA05.Put(AVorgNr, "TA05_KD_AUFNR")
        Cl_TA05.Put(AArtikelNr, "TA05_ARTIKELNR")
        Cl_TA05.Put(AMenge, "TA05_MENGEIST")
        ' For example, user "ADM" gives "ADM_" followed by the import time.
        Cl_TA05.Put(AUser & "_" & sDateImport, "TA05_HERKUNFT")
        sXML = SBSTools.DataService.XMLFromCl("TA05_FAK1", Cl_TA05)
        ' Keyed by the production order number. It is tied to the customer order through
        ' TA05_KD_AUFNR, which holds AVorgNr.
        ImportTA &= SBSTools.DataService.XML_InsertRecord("TA05_FAK1", sFANr, sXML, sXML, sDateImport, False, Nothing, False)

        ' The work plan is chosen by ASuTyp, the same part that sits inside sFANr.
        Dt_TA18 = SBSTools.DataService.TA18GetTable(ASuTyp, Nothing)
        ' With no table, no steps are written, and the result holds only the two header inserts.
        If Not (Dt_TA18 Is Nothing) Then
            For i = 0 To Dt_TA18.Rows.Count - 1
                Dr_TA18 = Dt_TA18.Rows(i)
                ' A fresh value set for each row, so no field carries over from the previous step.
                Cl_TA06 = SBSTools.DataService.TA06_GetClv()
                Cl_TA06.Put(sFANr, "TA06_FA_NR")
                Cl_TA06.Put(Dr_TA18("TA18_FA_AgNr"), "TA06_FA_AGNR")
                Cl_TA06.Put("0", "TA06_FA_SORT")
                ' The step's document number is sFANr, then the step number, then the "0" also
                ' stored in TA06_FA_SORT. "1234AST01" with step "10" gives "1234AST01100". Two
                ' plan rows with the same step number give the same key.
                sAkPos = sFANr & Dr_TA18("TA18_FA_AgNr") & "0"
                Cl_TA06.Put(sAkPos, "TA06_BELEGNR")
                Cl_TA06.Put(Dr_TA18("TA18_Bez"), "TA06_AGBEZ")
                Cl_TA06.Put(Dr_TA18("TA18_Platz"), "TA06_PLATZ_SOLL")
                Cl_TA06.Put("01", "TA06_RUECKART")
                ' Every step's target quantity is the full order quantity, the same value stored
                ' in TA05_MENGEIST.
                Cl_TA06.Put(AMenge, "TA06_SOLL_ME")
                sXML = SBSTools.DataService.XMLFromCl("TA06_FAD1", Cl_TA06)
                ImportTA &= SBSTools.DataService.XML_InsertRecord("TA06_FAD1", sAkPos, sXML, sXML, sDateImport, False, Nothing, False)
            Next i
        End If

    End Function

End Class
