Imports kt002_persnr
Imports SBSTools

Public Class TermConfigTests

    ''' <summary>
    ''' Writes a one-row X998_ConfigTerm table to data/X998.xml. ACols and AValues must be in the
    ''' same order, because Rows.Add fills the columns by position.
    ''' </summary>
    Private Sub WriteX998(ByVal ADir As String, ByVal ACols As String(), ByVal AValues As String())
        Dim lTable As New DataTable("X998_ConfigTerm")
        For Each lCol As String In ACols
            lTable.Columns.Add(lCol)
        Next
        lTable.Rows.Add(AValues)
        lTable.WriteXml(IO.Path.Combine(ADir, "data", "X998.xml"))
    End Sub

    <Fact>
    Public Sub InitTermConfigTakesTheX998FileOfTheDataPath()
        ' TerminalName=4711 matches the X998_Nr of the row written below, so this row is the one
        ' the terminal uses.
        Dim lDir As String = TestEnv.Start("TerminalName=4711")
        WriteX998(lDir, {"X998_Nr", "X998_SCANNER", "X998_SIZEABLE", "X998_SHOWCLOCK", "X998_FATAB", "X998_FAENDE"},
                  {"4711", "CS", "1", "", "TA55", "x"})
        ' Each flag starts at a known value so the asserts show what InitTermConfig did. sizeable
        ' must turn True from X998_SIZEABLE "1". showclock must stay False with an empty
        ' X998_SHOWCLOCK, and faendecheck must stay 1 with X998_FAENDE "x".
        BookingService.sizeable = False
        BookingService.showclock = False
        BookingService.faendecheck = 1

        ' An empty result means an existing file was read rather than created.
        Assert.Equal("", BookingService.InitTermConfig())

        Assert.True(BookingService.sizeable)
        Assert.False(BookingService.showclock)
        Assert.Equal("TA55", BookingService.fatabtarget)
        Assert.Equal(1, BookingService.faendecheck)
        Assert.Equal(ktScanTyp.CsScanner, ScanTyp)
        ' The user id T47 and the name "Terminal 4711" both come from terminal number 4711.
        Assert.Equal("T47", AppContext.G_User.UserId)
        Assert.Equal("Terminal 4711", AppContext.G_User.Name)
        Assert.Equal("4711", BookingService.TerminalNr)
    End Sub

    <Fact>
    Public Sub WithoutTheFileX998CreateLoadsItFromTheDatabase()
        ' No data/X998.xml is written here, so InitTermConfig has to load the configuration from
        ' the database, write the file and report "Create X998".
        Dim lDir As String = TestEnv.Start()

        Assert.Equal("Create X998", BookingService.InitTermConfig())

        Assert.True(IO.File.Exists(IO.Path.Combine(lDir, "data", "X998.xml")))
        ' clv_TrmParams is filled from the created row, so its values can be read straight away.
        Assert.Equal("P", clv_TrmParams.GetValue("X998_PAUSE"))
        Assert.Equal("01", BookingService.TerminalNr)
        Assert.Equal(ktScanTyp.TsScanner, ScanTyp)
    End Sub

    <Fact>
    Public Sub WithTheConfigurationFromTheHostTheTerminalsOwnFileIsCreatedThenRead()
        Dim lDir As String = TestEnv.Start("CfgFromHost=1")
        ' With CfgFromHost the created file is named after the terminal number (X998-01.xml)
        ' instead of X998.xml.
        Assert.Equal("Create X998", BookingService.InitTermConfig())
        Assert.True(IO.File.Exists(IO.Path.Combine(lDir, "data", "X998-01.xml")))
        Assert.Equal({"01", ktScanTyp.TsScanner.ToString}, {BookingService.TerminalNr, ScanTyp.ToString})

        ' The next start of the program reads the file.
        BookingService.TerminalNr = "" : ScanTyp = ktScanTyp.ktscNone : clv_TrmParams = Nothing
        BookingService.Init()
        Assert.Equal("", BookingService.InitTermConfig())
        Assert.Equal({"01", ktScanTyp.TsScanner.ToString}, {BookingService.TerminalNr, ScanTyp.ToString})
    End Sub

    <Fact>
    Public Sub OnATerminalServerTheConfigurationComesFromTheDatabase()
        Dim lDir As String = TestEnv.Start("TerminalServer=1")

        ' On a terminal server the configuration comes from the database, yet the terminal's own
        ' X998-01.xml file is still written.
        Assert.Equal("True hier ich bin?", BookingService.InitTermConfig())
        Assert.Equal("T01", AppContext.G_User.UserId)
        Assert.True(IO.File.Exists(IO.Path.Combine(lDir, "data", "X998-01.xml")))

        ' A later change of the terminal name does not reload the configuration, and the call says
        ' so in its result.
        SysVar.G_TerminalName = "02"
        Assert.Equal("nicht neu geladen", BookingService.InitTermConfig())
    End Sub

    <Fact>
    Public Sub GettersAnswerFromTheLoadedRows()
        TestEnv.Start()
        BookingService.InitTermConfig()
        ' Before any person is loaded the getter returns an empty string, not Nothing.
        Assert.Equal("", BookingService.T910NrGet())
        Assert.True(BookingService.T910Load("1001"))
        BookingService.T905Read("P1")

        Assert.Equal("1001", BookingService.T910NrGet())
        Assert.Equal("P1", BookingService.T905NrGet())
        Assert.Equal("Presse 1", BookingService.gtv("T905_Bez"))
        ' gtv returns Nothing for a column that has no loaded value.
        Assert.Null(BookingService.gtv("TA05_FA_Nr"))
        ' GetScannerTyp reads the type from the given parameters and must agree with the ScanTyp
        ' that InitTermConfig set.
        Assert.Equal(ktScanTyp.TsScanner, BookingService.GetScannerTyp(clv_TrmParams))
    End Sub

End Class
