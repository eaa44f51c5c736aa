Imports kt002_persnr
Imports SBSTools

Public Class StartupTests

    <Fact>
    Public Sub InitOnlineExportsTheMasterDataAndReadsTheCompany()
        ' CfgFromHost=1 is appended to the sample settings before Init runs, so the
        ' terminal-specific X998 file name is expected below.
        Dim lDir As String = TestEnv.Start("CfgFromHost=1")

        Assert.True(SysVar.G_NetworkExist)
        Assert.Equal("Beispiel Moebelwerk GmbH", AppContext.G_Comp.Name1)
        ' Each listed table must have been exported as data/<name>.xml. The name is passed as the
        ' assertion message, so a failure names the missing table.
        For Each lFile As String In {"T901", "T910", "T912", "T904", "T902", "T905", "S993", "S997", "T957", "S903", "T900"}
            Assert.True(IO.File.Exists(IO.Path.Combine(lDir, "data", lFile & ".xml")), lFile)
        Next
        Assert.Equal("X998-01.xml", MasterDataSync.x998xml)
        Assert.Equal("Kommen", DataService.GetText("D", "SYSTEM", "SA_K", XmlConfigS903, Nothing, ""))
        Assert.Equal(5, AppContext.GCL_Vars.Count)
    End Sub

    <Fact>
    Public Sub InitOfflineExportsNothingAndTakesTheCompanyFromT901XmlOrTheFixedOne()
        ' AInit is False so the data folder can be prepared before Init. The nodb settings make
        ' Init run without a network, so nothing is exported.
        Dim lDir As String = TestEnv.Start("DBConnectionString=nodb;DBSERVER=nodb", False)
        Dim lData As String = IO.Path.Combine(lDir, "data")
        IO.Directory.CreateDirectory(lData)
        ' Only the text table is supplied by hand. With no T901.xml, the company must come from
        ' the fixed one asserted below.
        IO.File.Copy(IO.Path.Combine(lDir, "db", "S903_Texte.xml"), IO.Path.Combine(lData, "S903.xml"))
        BookingService.Init()

        Assert.False(SysVar.G_NetworkExist)
        Assert.False(IO.File.Exists(IO.Path.Combine(lData, "T910.xml")))
        Assert.Equal("TE", AppContext.G_Comp.Nr)
        Assert.Equal("Dravomex Consulting GmbH", AppContext.G_Comp.Name1)
        Assert.Equal("X998.xml", MasterDataSync.x998xml)

        ' Once T901.xml exists, a second Init takes the company from that file instead.
        IO.File.Copy(IO.Path.Combine(lDir, "db", "T901_Firma.xml"), IO.Path.Combine(lData, "T901.xml"))
        BookingService.Init()
        Assert.Equal("Beispiel Moebelwerk GmbH", AppContext.G_Comp.Name1)
    End Sub

    <Fact>
    Public Sub T901ReadExportsAnUnreadableFileAgainAndFallsBackWhenNoRowMatches()
        Dim lDir As String = TestEnv.Start()
        Dim lFile As String = IO.Path.Combine(lDir, "data", "T901.xml")
        ' Content that is not XML plus an old write time force T901_Read to export the file again
        ' from the database.
        IO.File.WriteAllText(lFile, "no xml")
        IO.File.SetLastWriteTime(lFile, #1/1/2000#)

        Assert.Equal("Werk Nord", BookingService.DataAccess.T901_Read(False, "01").Name2)
        Assert.Contains("T901_Firma", IO.File.ReadAllText(lFile))
        ' Company 99 has no matching row, so the fixed company with Nr TE is returned.
        Assert.Equal("TE", BookingService.DataAccess.T901_Read(False, "99").Nr)
    End Sub

    <Fact>
    Public Sub ExportStammdatenTellsWhetherAnyFileWasWritten()
        TestEnv.Start()
        ' Right after Init the exported files match the database, so nothing is written.
        Assert.False(BookingService.DataAccess.ExportStammdaten(False))

        Dim lPersons As DataTable = TestEnv.Table("T910_Personalliste")
        lPersons.Rows(0)("T910_Name") = "Mayer"
        ' Saving the change makes the database differ from the exported T910 file.
        CType(SysVar.DBCon, StandInConnection).Save(lPersons)
        ' PersonTable is set so the test can check that a successful export clears it.
        PersonTable = lPersons
        Assert.True(BookingService.DataAccess.ExportStammdaten(False))
        Assert.Null(PersonTable)
        ' The reload must read the new export, so the changed name appears.
        Assert.True(BookingService.T910Read(False, False, "1001", PersonTable, PersonRow))
        Assert.Equal("Mayer", PersonRow("T910_Name"))
    End Sub

End Class
