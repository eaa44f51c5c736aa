Imports kt002_persnr
Imports SBSTools

Public Class ImportPrintTests

    <Fact>
    Public Sub ImportFurnierImportsTheNewRowsOfVorgNr1()
        Dim lDir As String = TestEnv.Start()
        Dim lLog As New Collection

        Assert.Equal("", CLA_SCHL_FA_FURNIER.ImportFurnier(Nothing, lLog))

        Assert.Empty(lLog)
        Dim lOrder As DataRow = DataService.TA05Get("47121", Nothing)
        Assert.Equal("Eiche", lOrder("TA05_ArtikelBez"))
        Assert.Equal(10.0, lOrder("TA05_Volumen"))
        Assert.Equal(5.5, lOrder("TA05_Preis"))
        Assert.Equal("4712", lOrder("TA05_KD_AufNr"))
        Assert.NotNull(DataService.TA05Get("47122", Nothing))
        Assert.Null(DataService.TA05Get("47131", Nothing))
        Assert.Equal({"Pressen", "Saegen"}, {"47121100", "47121200"}.Select(Function(B) DataService.TA06Get(B, Nothing)("TA06_AgBez")).ToArray)
        Assert.Equal(1, TestEnv.Table("TA01_AUK0").Select("TA01_KD_AufNr = '4712'").Length)
        Dim lPos As New DataSet
        lPos.ReadXml(IO.Path.Combine(lDir, "erp", "POS.xml"))
        Assert.Equal({"KS", "KS"}, lPos.Tables("POS").Select("VORGNR = 1").Select(Function(R) R("KLAKURZ")).ToArray)
        Assert.Equal(ConnectionState.Closed, SysVar.DBConERP.State)
    End Sub

    <Fact>
    Public Sub ImportFurnierWithoutTheErpDatabaseImportsNothing()
        Dim lDir As String = TestEnv.Start("DBConnectionStringERP=noerp")
        Dim lLog As New Collection

        Assert.Equal("", CLA_SCHL_FA_FURNIER.ImportFurnier(Nothing, lLog))
        Assert.Contains("Failed to connect to ERP-Database", IO.File.ReadAllText(IO.Path.Combine(lDir, "data", "ImpTAErr.log")))

        Assert.Equal("False", CLA_SCHL_FA_FURNIER.ImportFurnier(New StandInConnection, lLog))
        Assert.StartsWith("Error on DB-Open in ImportFurnier", lLog(1))
        Assert.Null(DataService.TA05Get("47121", Nothing))
    End Sub

    <Fact>
    Public Sub PrintWritesTheTestPrintOrLogsWhyNot()
        Dim lDir As String = TestEnv.Start()
        Dim lCurrent As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = lDir
        Try
            BookingService.Print()
            Dim lFile As String = IO.Path.Combine(lDir, "c:", "temp", "0622", "Testdruck")
            Dim lText As String = IO.File.ReadAllText(lFile)
            Assert.Contains("$TA61_PERIOID=202206", lText)
            Assert.Contains("Zeitkonten Periode 202206", lText)

            IO.File.Delete(lFile)
            SysVar.DBCon.Close()
            BookingService.Print()
            Assert.False(IO.File.Exists(lFile))
            Assert.Contains("Printtable Error", IO.File.ReadAllText(IO.Path.Combine(lDir, "data", "PrintServiceErr.log")))
        Finally
            Environment.CurrentDirectory = lCurrent
        End Try
    End Sub

End Class
