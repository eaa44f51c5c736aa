' Keeps local XML copies of master data in the data path and reads them back. Each export asks
' DataService for a table, using either the file's last write time or a date fifty years back as
' the cutoff. When a table comes back, it overwrites the file and drops the matching cached table.
' T901_Read and X998Read read the local file unless the program runs on a terminal server, in
' which case they query DataService directly. X998Create calls X998LoadFromDB and then X998Read to
' fill the terminal parameters, so x998xml must be set before either runs.
Imports SBSTools
Imports SBSTools.AppContext
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb
Imports System.Data.SqlClient
Public Class MasterDataSync
    ''' <summary>
    ''' File names of the configuration XML in the data path; the X998 methods build their path from
    ''' x998xml.
    ''' </summary>
    Public Shared x998xml As String   'Dateiname in globals neu
    Public Shared x999xml As String   'Dateiname in globals


#Region " Read Write Struktur "
    ''' <summary>
    ''' Returns the company ACompNr. Outside a terminal server it reads T901.xml, exporting it from
    ''' the database when the file is missing or unreadable and the network is present. It then
    ''' copies the matching row's columns into an O_Company. On a terminal server DataService reads
    ''' the company directly.
    ''' </summary>
    Function T901_Read(ByVal ATerminalServer As Boolean, ByVal ACompNr As String) As O_Company
        Dim fs As FileStream = Nothing
        Dim i As Integer
        Dim dr As DataRow = Nothing
        Dim dt As DataTable = Nothing

        Dim ds As New DataSet
        Dim dr_t901 As DataRow = Nothing
        Dim fi As FileInfo = Nothing
        Dim xComp As O_Company

        If Not ATerminalServer Then
            'mit XML
            fi = to001_Msg.to001_GetFileInfo("T901.xml", SysVar.Gs_DATAPATH)
            If fi.Exists Then
                fs = to001_Msg.to001_GetFile("T901.xml", SysVar.Gs_DATAPATH, False)
            End If
            If Not (fs Is Nothing) Then
                ' The stream is only used to get the full path; it is closed before ReadXml opens
                ' the file by name, so the file is not held open twice.
                fs.Close()
                Try
                    ds.ReadXml(fs.Name)
                    dt = ds.Tables("T901_Firma")
                Catch ex As Exception

                End Try
            End If

            ' When no table could be read and no network exists, dt stays Nothing and the fixed
            ' fallback company below is returned.
            If dt Is Nothing Then
                If G_NetworkExist = True Then
                    dt = ExportCompany()
                End If
            End If
            If Not (dt Is Nothing) Then
                ' The loop does not stop at a match, so with duplicate numbers the last matching
                ' row wins. The comparison runs on an Object item, so Visual Basic resolves it at
                ' run time.
                For i = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(i)
                    If dr.Item("T901_Nr") = ACompNr Then
                        dr_t901 = dr
                    End If
                Next i
            End If
            xComp = New O_Company
            If dr_t901 IsNot Nothing Then
                xComp.Nr = dr_t901.Item("T901_Nr")
                xComp.NR_Extern = dr_t901.Item("T901_Nr_Extern")
                xComp.Name1 = dr_t901.Item("T901_Name1")
                xComp.Name2 = dr_t901.Item("T901_Name2")
                xComp.LandKn = dr_t901.Item("T901_LandKn")
                xComp.Plz = dr_t901.Item("T901_Plz")
                xComp.Ort = dr_t901.Item("T901_Ort")
                xComp.Strasse = dr_t901.Item("T901_Strasse")
                xComp.Tel = dr_t901.Item("T901_Tel")
                xComp.Fax = dr_t901.Item("T901_Fax")
                xComp.PF = dr_t901.Item("T901_Postfach")
                xComp.Mail = dr_t901.Item("T901_Mail")
                xComp.Web = dr_t901.Item("T901_Homepage")
                xComp.Sprachkn = dr_t901.Item("T901_Sprachkn")
                xComp.Datev1 = dr_t901.Item("T901_Datev_Nr1")
                xComp.Datev2 = dr_t901.Item("T901_Datev_Nr2")
                xComp.GlobPar = dr_t901.Item("T901_GlobPar")


            Else
                ' No matching row: only Nr and Name1 get fixed values, and all other fields keep
                ' their defaults.
                xComp.Nr = "TE"
                xComp.Name1 = "Dravomex Consulting GmbH"
            End If
        Else
            xComp = DataService.T901Read(ACompNr)
        End If

        Return xComp
    End Function
    ''' <summary>
    ''' Exports the company table when DataService returns rows for the cutoff and rewrites
    ''' T901.xml. The table is returned even when the file could not be opened; otherwise the result
    ''' is Nothing.
    ''' </summary>
    Public Function ExportCompany() As DataTable

        Dim dt As DataTable = Nothing
        Dim d_LastWrite As Date
        Dim fs As FileStream

        'T901 Firma lesen
        'T901_Datev_Nr1     T901_Datev_Nr2  T901_GlobPar   T901_ImportPath T901_ExportPath T901_Mandant1 T901_Mandant2
        d_LastWrite = to001_Msg.to001_GetFileLastWrite("T901.xml", SysVar.Gs_DATAPATH)
        dt = DataService.T901Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T901.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
            End If
        End If
        Return dt
    End Function
    ''' <summary>
    ''' First tries to load terminal configuration from the database. It returns the status text
    ''' of that attempt, or "Create X998" when the written file filled the terminal parameters.
    ''' </summary>
    Function X998Create() As String
        Dim xDr As DataRow
        Dim d_LastWrite As Date

        Dim lret As String = ""
        Dim lExist As Boolean = False

        ' The log line records terminal name, data path and file name, which locates the file
        ' X998Read will look for.
        to001_Msg.MsgLog("X998Create Terminalname:" & G_TerminalName & " datapath::" & SysVar.Gs_DATAPATH & " Filename:" & x998xml, "TermLog", 0)
        lExist = False

        'Versuch die X998Daten von Netzwerk aus DB zu lesen
        lret = X998LoadFromDB(G_TerminalName)

        ' Only a written file leads here. The local file is then used to fill the terminal
        ' parameters.
        If lret = "X998 geschrieben" Then
            'Es wurden Daten empfangen
            lExist = True
            ' The status changes only after the file was written. If the file is then not found at
            ' the data path plus x998xml, the status is still "Create X998" but the terminal
            ' parameters stay unchanged.
            lret = "Create X998"
            d_LastWrite = Now
            Dim xExist As Boolean = System.IO.File.Exists(SysVar.Gs_DATAPATH + "\" + x998xml)

            If xExist Then
                xDr = X998Read(G_TerminalServer, G_TerminalName)
                ' X998Read returns Nothing when the first row's X998_Nr does not equal the
                ' terminal name; that value is passed on as it is.
                kt100_Var.clv_TrmParams = DataService.FillDataList(xDr)
            Else
                lExist = False
            End If
        End If
        Return lret
    End Function   'x998
    ''' <summary>
    ''' Returns a status text that is overwritten at each step, so the final value shows how far the
    ''' load got. An empty export gives "x998Export " plus the terminal and date, a file that cannot
    ''' be opened gives the file name, an exception gives its message, and success gives "X998
    ''' geschrieben". Only that last text is what X998Create tests for.
    ''' </summary>
    Private Function X998LoadFromDB(ByVal ATerminal As String) As String
        Dim dt As DataTable = Nothing
        Dim fs As FileStream
        Dim d_LastWrite As Date
        Dim lRet As String = "loadfromdb"
        d_LastWrite = to001_Msg.to001_GetFileLastWrite(x998xml, SysVar.Gs_DATAPATH)
        Try
            dt = DataService.X998Export(d_LastWrite, ATerminal)
            lRet = "x998Export  " & ATerminal & d_LastWrite.ToString

            If dt IsNot Nothing Then
                lRet = "x998Export daten da"
                fs = to001_Msg.to001_GetFile(x998xml, SysVar.Gs_DATAPATH, False)
                lRet = x998xml
                If fs IsNot Nothing Then
                    fs.Close()
                    dt.WriteXml(fs.Name)
                    lRet = "X998 geschrieben"
                End If
                ' The table is disposed whether or not the file could be written; the data lives
                ' on only in the file.
                dt.Dispose()
            End If
        Catch ex As Exception
            lRet = "kt001_x998Loadfromdb " & ex.Message
        End Try
        Return lRet 'x998
    End Function
    ''' <summary>
    ''' Returns the terminal configuration row for ATerminal. Outside a terminal server, only the
    ''' first row of X998_ConfigTerm in the local file is checked, and a different terminal name
    ''' gives Nothing. On a terminal server the row comes from DataService.
    ''' </summary>
    Function X998Read(ByVal ATerminalServer As Boolean, ByVal ATerminal As String) As DataRow
        Dim dr As DataRow = Nothing
        Dim ds As New DataSet
        Dim fs As FileStream
        Dim dt As DataTable = Nothing
        Dim xdr2 As DataRow = Nothing

        If Not ATerminalServer Then
            'mit XML
            If dt Is Nothing Then
                fs = to001_Msg.to001_GetFile(x998xml, SysVar.Gs_DATAPATH, False)
                If fs IsNot Nothing Then
                    fs.Close()
                    ' ReadXml is not inside a Try, so a malformed file throws to the caller.
                    ds.ReadXml(fs.Name)
                    dt = ds.Tables("X998_ConfigTerm")
                End If
            End If
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    xdr2 = dt.Rows(0)
                    If xdr2.Item("X998_Nr") = ATerminal Then
                        dr = xdr2
                    End If
                End If
                dt.Dispose()
            End If
        Else
            xdr2 = DataService.X998Get(ATerminal)
            dr = xdr2
        End If
        Return dr
    End Function


    ''' <summary>
    ''' Rewrites the local files of persons, cards, cost centres, T902, record types, terminal
    ''' states, parameters and T957. It returns True when at least one file with a cached table, or
    ''' the S997 export, was written. For each table the cutoff is fifty years back when AOverwrite
    ''' is set, and otherwise the file's last write time. After each write the cached table is
    ''' disposed and set to Nothing.
    ''' </summary>
    Function ExportStammdaten(ByVal AOverwrite As Boolean) As Boolean
        Dim dt As DataTable
        Dim fs As FileStream
        Dim d_LastWrite As Date
        Dim lret As Boolean = False

        ' Example: with AOverwrite True and a current date in the year 2030, the cutoff is the
        ' same date in 1980; with False it is the time T910.xml was last written.
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T910.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.T910Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T910.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If PersonTable IsNot Nothing Then
                    PersonTable.Dispose()
                End If
                PersonTable = Nothing
                lret = True
            End If
        End If
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T912.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.T912Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T912.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If CardTable IsNot Nothing Then
                    CardTable.Dispose()
                End If
                CardTable = Nothing
                lret = True
            End If
        End If
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T904.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.T904Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T904.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If CostCentreTable IsNot Nothing Then
                    CostCentreTable.Dispose()
                End If
                CostCentreTable = Nothing
                lret = True
            End If
        End If
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T902.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.T902Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T902.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                ' T902 has no cached table and does not affect the return value; its table is only
                ' disposed.
                dt.Dispose()
            End If
            dt = Nothing
        End If

        ' auslesen der T905 Satzartenstammdaten
        'Satzartenstammdaten Satzart	Bearbeitung
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T905.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.T905Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T905.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If WorkplaceTable IsNot Nothing Then
                    WorkplaceTable.Dispose()
                End If
                WorkplaceTable = Nothing
                lret = True
            End If
        End If
        ' auslesen der S993 Terminalzustandsstammdaten
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("S993.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.S993Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("S993.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If TerminalGroupTable IsNot Nothing Then
                    TerminalGroupTable.Dispose()
                End If
                TerminalGroupTable = Nothing
                lret = True
            End If
        End If


        ' S997 has its own method, and its result counts toward the return value like the other
        ' tables.
        If ExportS997(AOverwrite) Then
            lret = True
        End If

        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T957.xml", SysVar.Gs_DATAPATH)
        End If

        dt = DataService.T957Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T957.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If PersonInfoTable IsNot Nothing Then
                    PersonInfoTable.Dispose()
                End If
                PersonInfoTable = Nothing
                lret = True
            End If
        End If
        Return lret
    End Function
    ''' <summary>
    ''' Writes S903.xml for the given language code, empty by default. d_LastWrite is never
    ''' assigned, so its default Date value of 1 January 0001 is passed as the cutoff.
    ''' </summary>
    Sub ExportSprache(Optional ByVal ASprachkn As String = "")
        Dim dt As DataTable
        Dim fs As FileStream
        Dim d_LastWrite As Date

        dt = DataService.S903Export(d_LastWrite, ASprachkn)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("S903.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                dt.Dispose()
                dt = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Exports the parameter table S997 and drops the cached ParameterTable. With AOverwrite set,
    ''' the cutoff stays at the default Date value instead of fifty years back.
    ''' </summary>
    Function ExportS997(ByVal AOverwrite As Boolean) As Boolean
        Dim dt As DataTable
        Dim fs As FileStream
        Dim d_LastWrite As Date
        Dim lret As Boolean = False

        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("S997.xml", SysVar.Gs_DATAPATH)
        End If
        dt = DataService.S997Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("S997.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If ParameterTable IsNot Nothing Then
                    ParameterTable.Dispose()
                End If
                ParameterTable = Nothing
                lret = True
            End If
        End If
        Return lret
    End Function

    ''' <summary>
    ''' Exports the T900 personnel number ranges and drops the cached GlobalParamTable after the
    ''' file is written.
    ''' </summary>
    Function ExportT900(ByVal AOverwrite As Boolean) As Boolean
        Dim dt As DataTable
        Dim fs As FileStream
        Dim d_LastWrite As Date
        Dim lret As Boolean = False

        ' T900 Firma Personalnummerkreise
        d_LastWrite = Now.AddYears(-50)
        If Not (AOverwrite) Then
            d_LastWrite = to001_Msg.to001_GetFileLastWrite("T900.xml", SysVar.Gs_DATAPATH)
        End If

        dt = DataService.T900Export(d_LastWrite)
        If dt IsNot Nothing Then
            fs = to001_Msg.to001_GetFile("T900.xml", SysVar.Gs_DATAPATH, False)
            If fs IsNot Nothing Then
                fs.Close()
                dt.WriteXml(fs.Name)
                If GlobalParamTable IsNot Nothing Then
                    GlobalParamTable.Dispose()
                End If
                GlobalParamTable = Nothing
                lret = True
            End If
        End If
        Return lret
    End Function
#End Region
End Class
