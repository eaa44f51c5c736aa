Imports kt002_persnr
Imports SBSTools

Public Class TermConfigTests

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
        Dim lDir As String = TestEnv.Start("TerminalName=4711")
        WriteX998(lDir, {"X998_Nr", "X998_SCANNER", "X998_SIZEABLE", "X998_SHOWCLOCK", "X998_FATAB", "X998_FAENDE"},
                  {"4711", "CS", "1", "", "TA55", "x"})
        BookingService.sizeable = False
        BookingService.showclock = False
        BookingService.faendecheck = 1

        Assert.Equal("", BookingService.InitTermConfig())

        Assert.True(BookingService.sizeable)
        Assert.False(BookingService.showclock)
        Assert.Equal("TA55", BookingService.fatabtarget)
        Assert.Equal(1, BookingService.faendecheck)
        Assert.Equal(ktScanTyp.CsScanner, ScanTyp)
        Assert.Equal("T47", AppContext.G_User.UserId)
        Assert.Equal("Terminal 4711", AppContext.G_User.Name)
        Assert.Equal("4711", BookingService.TerminalNr)
    End Sub

End Class
