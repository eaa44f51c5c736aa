Imports kt002_persnr
Imports SBSTools

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A terminal on a temporary copy of the sample data (sample/ beside the tests).
''' </summary>
Friend Module TestEnv

    ''' <summary>
    ''' Copies the sample databases into a new folder, writes the sample settings there with the
    ''' lines of AChanges ("Key=Value;Key=Value") after them, clears the terminal's state and, with
    ''' AInit, starts it with BookingService.Init. Returns the folder.
    ''' </summary>
    Function Start(Optional ByVal AChanges As String = "", Optional ByVal AInit As Boolean = True) As String
        Dim lSample As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample")
        Dim lDir As String = IO.Path.Combine(IO.Path.GetTempPath, "kt002test_" & Guid.NewGuid.ToString("N"))
        For Each lFile As String In IO.Directory.GetFiles(lSample, "*.xml", IO.SearchOption.AllDirectories)
            Dim lTarget As String = IO.Path.Combine(lDir, lFile.Substring(lSample.Length + 1))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(lTarget))
            IO.File.Copy(lFile, lTarget)
        Next
        IO.File.WriteAllText(IO.Path.Combine(lDir, "SBSTools.ini"),
                             IO.File.ReadAllText(IO.Path.Combine(lSample, "SBSTools.ini")) & vbLf & AChanges.Replace(";", vbLf))
        Environment.SetEnvironmentVariable("SBSTOOLS_SETTINGS", IO.Path.Combine(lDir, "SBSTools.ini"))
        PersonTable = Nothing : WorkplaceTable = Nothing : TerminalGroupTable = Nothing
        PersonRow = Nothing : CostCentreRow = Nothing : WorkplaceRow = Nothing : drta05 = Nothing : drta06 = Nothing : RowT951 = Nothing
        clv_TrmParams = Nothing
        clv_FktParams.Clear()
        SysVar.DBCon = Nothing
        SysVar.DBConERP = Nothing
        If AInit Then BookingService.Init()
        Return lDir
    End Function

    ''' <summary>
    ''' A table of the stand-in database that SysVar.DBCon holds.
    ''' </summary>
    Function Table(ByVal AName As String) As DataTable
        Return CType(SysVar.DBCon, StandInConnection).Data.Tables(AName)
    End Function

End Module
