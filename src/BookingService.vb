' The class holds terminal-wide shared settings and exposes the current person, workplace, booking
' and related records as shared properties. Those properties and gtv read and write the same
' kt100_Var fields, so every caller sees one set of current rows. Init prepares the terminal in a
' fixed order. It starts the application context, hooks the log handlers and copies path, terminal
' and connection values into kt100_Var. It then chooses the X998/X999 file names, opens the
' database and exports master data when a network is present, loads S903.xml and calls
' InitGlobalVars. Failures in the export steps and in the S903 load are shown in message boxes and
' do not stop initialization.
Imports SBSTools

Partial Public Class BookingService
    Public Shared to950Net As New to950_Network.to950_Net
    ''' <summary>
    ''' Init uses this shared instance for T901_Read and for all three export steps.
    ''' </summary>
    Public Shared DataAccess As New MasterDataSync
    Public Shared T905_NrSelected As String
    Public Shared ScanOn As Boolean = False
    Public Shared TerminalNr As String = ""
    Public Shared passwordchar As String
    Public Shared perscard As Boolean
    Public Shared faendecheck As Integer = 1
    Public Shared fatabtarget As String = "TA06"
    Public Shared waittime As Long
    Public Shared showmde As Boolean = False
    Public Shared showmsggeht As Boolean = True
    Public Shared t905allowroute As Boolean = True
    Public Shared routedialog As Integer = 0
    Public Shared logoff As Boolean = False
    Public Shared showallplatz As Boolean = True
    Public Shared infostatusfull As Boolean = False
    Public Shared infobdefull As Boolean = False
    Public Shared soundbeep As Boolean = False
    Public Shared showtag As Boolean = False
    Public Shared runsingle As Boolean = True
    Public Shared gkendcheck As Boolean = False
    Public Shared showhost As Boolean = False
    Public Shared ColorGk As Object = Nothing
    Public Shared farbeplatz As Object = Nothing
    Public Shared laufzeit As Boolean = False
    Public Shared farueckend As Boolean = False
    Public Shared taetigkeit As Integer = 0
    Public Shared t905nrterm As String = ""
    Public Shared mdetyp As Integer = 0
    Public Shared sizeable As Boolean = False
    Public Shared SoftNumber As Boolean = False
    Public Shared showclock As Boolean = True
    Public Shared tl51use As Boolean = False
    Public Shared lagerort As String = "01"
    Public Shared tsshowbuch As Integer = 7
    Public Shared tstshowinfo As Integer = 7
    Public Shared tsfktpers As Integer = 15
    Public Shared tstbinput As Integer = 5
    Public Shared tstbnetwork As Integer = 900
    Public Shared tstbstamm As Integer = 900
    Public Shared tstbconfig As Integer = 900
    Public Shared waittimeLen As Long = 30
#Region "Public Events"

    ''' <summary>
    ''' The events are Shared, so handlers attach to the class itself rather than to an instance.
    ''' </summary>
    Public Shared Event DoSKEnd As DoSKEndEventHandler
    Public Shared Event DoSKTA06End As DoSKTA06EndEventHandler
    Public Shared Event DoSKVersion As DoSKVersionEventHandler
    Public Shared Event DoSKShowLog As DoSKShowLogEventHandler
    Public Shared Event DoSKSetLog As DoSKSetLogEventHandler
    Public Shared Event DoSKKorr As DoSKKorrEventHandler
    Public Shared Event DoSKShowHelp As DoSKShowHelpEventHandler
    Public Shared Event DoSKScan As DoSKScanEventHandler
    Public Shared Event DoSKMan As DoSKManEventHandler
    Public Shared Event DoSKShowInfo As DoSKShowInfoEventHandler
    Public Shared Event DoSKUser As DoSKUserEventHandler
    Public Shared Event DoSKNetwork As DoSKNetworkEventHandler
    Public Shared Event OnErrorMsg As OnErrorMsgEventHandler
#End Region
#Region "Get/Set Common Value"

    ''' <summary>
    ''' Like the properties below, this stores nothing of its own: get and set go straight to a
    ''' kt100_Var field. A row set through a property is therefore the same row that gtv reads.
    ''' </summary>
    Public Shared Property clvTrmParams As CollectionVars
        Get
            Return kt100_Var.clv_TrmParams
        End Get
        Set(value As CollectionVars)
            kt100_Var.clv_TrmParams = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by PersonRow, which gtv resolves for the "T910" prefix and T910NrGet reads.
    ''' </summary>
    Public Shared Property TerminalRow As DataRow
        Get
            Return kt100_Var.PersonRow
        End Get
        Set(value As DataRow)
            kt100_Var.PersonRow = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by WorkplaceRow, which gtv resolves for the "T905" prefix and T905NrGet reads.
    ''' </summary>
    Public Shared Property T905Row As DataRow
        Get
            Return kt100_Var.WorkplaceRow
        End Get
        Set(value As DataRow)
            kt100_Var.WorkplaceRow = value
        End Set
    End Property
    Public Shared Property TA05Row As DataRow
        Get
            Return kt100_Var.drta05
        End Get
        Set(value As DataRow)
            kt100_Var.drta05 = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by drta06, which gtv uses for both the "TA06" and "TA22" prefixes.
    ''' </summary>
    Public Shared Property BookingRow As DataRow
        Get
            Return kt100_Var.drta06
        End Get
        Set(value As DataRow)
            kt100_Var.drta06 = value
        End Set
    End Property
    ''' <summary>
    ''' This property and dr_TA06BuchNew use their own kt100_Var fields, which no gtv prefix
    ''' selects.
    ''' </summary>
    Public Shared Property dr_TA06Buch As DataRow
        Get
            Return kt100_Var.drta06buch
        End Get
        Set(value As DataRow)
            kt100_Var.drta06buch = value
        End Set
    End Property
    Public Shared Property dr_TA06BuchNew As DataRow
        Get
            Return kt100_Var.drta06buchnew
        End Get
        Set(value As DataRow)
            kt100_Var.drta06buchnew = value
        End Set
    End Property
    Public Shared Property TA56Row As DataRow
        Get
            Return kt100_Var.drta56
        End Get
        Set(value As DataRow)
            kt100_Var.drta56 = value
        End Set
    End Property
    Public Shared Property T951Row As DataRow
        Get
            Return kt100_Var.RowT951
        End Get
        Set(value As DataRow)
            kt100_Var.RowT951 = value
        End Set
    End Property
    Public Shared Property ScanType As Integer
        Get
            Return kt100_Var.ScanTyp
        End Get
        Set(value As Integer)
            kt100_Var.ScanTyp = value
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string when no person row is set. A column missing from a set row throws
    ''' from DataRow.Item.
    ''' </summary>
    Public Shared Function T910NrGet() As String
        Dim functionReturnValue As String = ""
        If TerminalRow IsNot Nothing Then
            functionReturnValue = TerminalRow.Item("T910_Nr").ToString
        End If
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Looks up a column in the current record whose table is named by the column's first four
    ''' characters, so "T905_Nr" is read from the workplace row. An unknown prefix, a prefix whose
    ''' row is unset, or a name shorter than four characters gives Nothing. A known prefix with a
    ''' missing column throws from DataRow.Item.
    ''' </summary>
    Public Shared Function gtv(ACol As String) As Object
        Dim functionReturnValue As Object = Nothing
        ' Mid takes at most the first four characters. For "ta06_Menge" it gives "ta06", and
        ' ToUpper makes it "TA06". The prefix match ignores case, but the column lookup below uses
        ' ACol unchanged.
        Dim tablename As String = Mid(ACol, 1, 4)
        Dim dr As DataRow = Nothing
        Select Case tablename.ToUpper
            Case "T910"
                dr = kt100_Var.PersonRow
            Case "T905"
                dr = kt100_Var.WorkplaceRow
            ' A "TA22" column is read from the same drta06 row as "TA06", so that row must carry
            ' those columns.
            Case "TA22", "TA06"
                dr = kt100_Var.drta06
            Case "TA05"
                dr = kt100_Var.drta05
            Case "T951"
                dr = kt100_Var.RowT951
            Case "TA56"
                dr = kt100_Var.drta56
        End Select
        ' dr stays Nothing for any prefix not listed, because there is no Case Else. A
        ' DBNull.Value stored in the column is returned as is, not converted.
        If dr IsNot Nothing Then
            functionReturnValue = dr.Item(ACol)
        End If
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Returns an empty string when no workplace row is set.
    ''' </summary>
    Public Shared Function T905NrGet() As String
        Dim functionReturnValue As String = ""
        If T905Row IsNot Nothing Then
            functionReturnValue = T905Row.Item("T905_Nr").ToString
        End If
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' True for any non-Nothing value, including DBNull.Value or an empty string.
    ''' </summary>
    Public Shared Function CheckObject(AObject As Object) As Boolean
        If AObject IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
#Region "Init"

    Public Shared Sub Init(Optional ByVal ATerminalName As String = "")
        Dim OK_DBOpen As String = ""

        ' The SysVar values copied into kt100_Var below are read only after this call.
        SBSTools.AppContext.Init(False, ATerminalName)
        ' Log output from both DataService and SqlAccess is routed to the same handler.
        AddHandler SBSTools.DataService.OnLog, AddressOf kt002_OnLog
        AddHandler SBSTools.SqlAccess.OnLog, AddressOf kt002_OnLog
        kt100_Var.path = SysVar.Gs_DATAPATH
        kt100_Var.terminalname = SysVar.G_TerminalName
        kt100_Var.hostname = SysVar.G_HostName
        kt100_Var.dbconnect = SysVar.DBConnectionString
        ' ATerminalName only matters with host configuration. An argument of "K01" gives
        ' "X998-K01.xml" and "X999-K01.xml". An empty argument falls back to
        ' SysVar.G_TerminalName. Without host configuration, a terminal server still gets
        ' per-terminal names, and any other setup uses the shared "X998.xml" and "X999.xml".
        If SysVar.G_CfgFromHost Then
            If ATerminalName.Length > 0 Then
                MasterDataSync.x998xml = "X998-" & ATerminalName & ".xml"
                MasterDataSync.x999xml = "X999-" & ATerminalName & ".xml"
            Else
                MasterDataSync.x998xml = "X998-" & SysVar.G_TerminalName & ".xml"
                MasterDataSync.x999xml = "X999-" & SysVar.G_TerminalName & ".xml"
            End If
        Else
            If SysVar.G_TerminalServer Then
                MasterDataSync.x998xml = "X998-" & SysVar.G_TerminalName & ".xml"
                MasterDataSync.x999xml = "X999-" & SysVar.G_TerminalName & ".xml"
            Else
                MasterDataSync.x998xml = "X998.xml"
                MasterDataSync.x999xml = "X999.xml"
            End If
        End If
        ' The network flag is cleared when no connection object exists or it is not open. This
        ' makes the export block below skip its work.
        If SysVar.G_NetworkExist = True Then
            OK_DBOpen = OpenDB()
            If SysVar.DBCon IsNot Nothing Then
                If SysVar.DBCon.State <> ConnectionState.Open Then
                    SysVar.G_NetworkExist = False
                End If
            Else
                SysVar.G_NetworkExist = False
            End If
        End If

        ' The company record is read whatever the network state.
        SBSTools.AppContext.G_Comp = DataAccess.T901_Read(SysVar.G_TerminalServer, SysVar.Gs_Company)
        If SysVar.G_NetworkExist = True Then
            ' Each export has its own Try, so a failure in one still lets the later exports run.
            Try
                DataAccess.ExportStammdaten(True)
            Catch ex As Exception
                MsgBox("Fehler bei Export Stammdaten" & vbCr & ex.Message)
            End Try
            Try
                DataAccess.ExportSprache(SysVar.Gs_LANG)
            Catch ex As Exception
                MsgBox("Fehler bei Export Sprache" & vbCr & ex.Message)
            End Try
            Try
                DataAccess.ExportT900(False)
            Catch ex As Exception
                MsgBox("Fehler bei Export Global Param" & vbCr & ex.Message)
            End Try
        End If


        ' A fresh document is assigned before loading. If the load fails, XmlConfigS903 is left as
        ' an empty document rather than any earlier configuration.
        kt100_Var.XmlConfigS903 = New Xml.XmlDocument

        Try
            ' The file name is joined to the data path with a backslash, so Gs_DATAPATH is
            ' expected without a trailing separator.
            kt100_Var.XmlConfigS903.Load(SysVar.Gs_DATAPATH & "\S903.xml")
        Catch ex As Exception
            MsgBox("Error on Init: " & ex.Message)
        End Try

        ' Init variables
        InitGlobalVars()

    End Sub
#End Region


End Class
