' Tests BookingService.ShowNumber through a helper that fixes every other argument, checking the
' value it returns and the events it raises. Each test first calls TestEnv.Start, which gives it a
' fresh copy of the sample data and resets the terminal's state. The events are reached through
' the type name, so their handlers outlive a test. Each test therefore adds its handlers inside
' Try and removes them in Finally, which keeps one test's handlers from recording calls made in
' later tests.
Imports kt002_persnr

Public Class ShowNumberTests

    ''' <summary>
    ''' Passes an empty string, 0 and False for the remaining inputs; whatever ShowNumber leaves in
    ''' lCheckFA and lSA is ignored.
    ''' </summary>
    Private Function Show(ByVal ANumber As String, Optional ByVal AKeyCodeCompEnde As String = "") As String
        Dim lCheckFA As Boolean, lSA As String = ""
        Return BookingService.ShowNumber(ANumber, "", 0, False, False, AKeyCodeCompEnde, lCheckFA, lSA)
    End Function

    <Fact>
    Public Sub ServiceCodesRaiseTheirEventsAndReturnWhatTheCodeSays()
        TestEnv.Start()
        Dim lSeen As New List(Of String)
        Dim lEnd As BookingService.DoSKEndEventHandler = Sub(S) lSeen.Add("End")
        Dim lTA06End As BookingService.DoSKTA06EndEventHandler = Sub(S) lSeen.Add("TA06End")
        Dim lScan As BookingService.DoSKScanEventHandler = Sub(S, V) lSeen.Add("Scan " & V)
        Dim lMan As BookingService.DoSKManEventHandler = Sub(S, V) lSeen.Add("Man " & V)
        Dim lSetLog As BookingService.DoSKSetLogEventHandler = Sub(S, V) lSeen.Add("SetLog " & V)
        Dim lInfo As BookingService.DoSKShowInfoEventHandler = Sub(S, V) lSeen.Add("ShowInfo " & V)
        Dim lUser As BookingService.DoSKUserEventHandler = Sub(S, V) lSeen.Add("User " & V)
        AddHandler BookingService.DoSKEnd, lEnd
        AddHandler BookingService.DoSKTA06End, lTA06End
        AddHandler BookingService.DoSKScan, lScan
        AddHandler BookingService.DoSKMan, lMan
        AddHandler BookingService.DoSKSetLog, lSetLog
        AddHandler BookingService.DoSKShowInfo, lInfo
        AddHandler BookingService.DoSKUser, lUser
        Try
            ' Each row holds the input, the one entry its event handler should record and the
            ' expected return, e.g. "#setlog040" records "SetLog 040" and returns "".
            Dim lCases = {({"END", "End", ""}), ({"ta06end", "TA06End", "ta06end"}), ({"#SCANON", "Scan True", "#SCANON"}),
                          ({"#MANON", "Man True", "#MANON"}), ({"#MANOFF", "Man False", "#MANOFF"}),
                          ({"#setlog040", "SetLog 040", ""}), ({"#SHOWINFO", "ShowInfo True", ""}), ({"#ADMIN7", "User #ADMIN7", "#ADMIN7"})}
            For Each lTest As String() In lCases
                lSeen.Clear()
                Assert.Equal(lTest(2), Show(lTest(0)))
                ' Comparing whole arrays also proves that exactly one handler fired for the code.
                Assert.Equal({lTest(1)}, lSeen.ToArray)
            Next
        Finally
            RemoveHandler BookingService.DoSKEnd, lEnd
            RemoveHandler BookingService.DoSKTA06End, lTA06End
            RemoveHandler BookingService.DoSKScan, lScan
            RemoveHandler BookingService.DoSKMan, lMan
            RemoveHandler BookingService.DoSKSetLog, lSetLog
            RemoveHandler BookingService.DoSKShowInfo, lInfo
            RemoveHandler BookingService.DoSKUser, lUser
        End Try
    End Sub

    <Fact>
    Public Sub BlankInputReturnsEmptyAndANumberComesBackUnchanged()
        TestEnv.Start()
        Assert.Equal("", Show("   "))
        Assert.Equal("1001", Show("1001"))
    End Sub

    <Fact>
    Public Sub ForDemoTheLowerCaseEndCodeIsRemoved()
        ' The extra setting line is appended after the sample settings.
        TestEnv.Start("KundenKn=DEMO")
        ' With end code "END", the lower-case "end" suffix is stripped from "1001end", while the
        ' upper-case "1001END" comes back unchanged.
        Assert.Equal("1001", Show("1001end", "END"))
        Assert.Equal("1001END", Show("1001END", "END"))
    End Sub

    <Fact>
    Public Sub AChangeOfReachabilityRaisesDoSKNetworkAndMovesHeldBackFiles()
        Dim lDir As String = TestEnv.Start()
        Dim lDb As String = IO.Path.Combine(lDir, "db")
        Dim lSeen As New List(Of Boolean)
        Dim lNetwork As BookingService.DoSKNetworkEventHandler = Sub(S, V) lSeen.Add(V)
        AddHandler BookingService.DoSKNetwork, lNetwork
        Try
            ' Renaming the db folder makes the database unreachable for the next calls.
            IO.Directory.Move(lDb, lDb & "_away")
            Show("1001")
            Show("1001")
            ' Two calls yield one False, so DoSKNetwork fires only when reachability changes.
            Assert.Equal({False}, lSeen.ToArray)

            IO.Directory.Move(lDb & "_away", lDb)
            IO.Directory.CreateDirectory(IO.Path.Combine(lDir, "data", "offline"))
            ' An empty held-back file in data/offline must be moved up into data once the database
            ' is reachable again.
            IO.File.WriteAllText(IO.Path.Combine(lDir, "data", "offline", "held.txt"), "")
            Show("1001")
            Assert.Equal({False, True}, lSeen.ToArray)
            Assert.True(IO.File.Exists(IO.Path.Combine(lDir, "data", "held.txt")))
        Finally
            RemoveHandler BookingService.DoSKNetwork, lNetwork
        End Try
    End Sub

End Class
