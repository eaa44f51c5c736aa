' Stand-in for the maker's module to001_Msg: log files and files under the data path.
Imports SBSTools

Public Module to001_Msg

    ''' <summary>
    ''' Appends "time;type;text" to the log file ALogName.log in the data path.
    ''' </summary>
    Public Sub MsgLog(ByVal AText As String, ByVal ALogName As String, Optional ByVal AType As EventLogEntryType = EventLogEntryType.Information)
        IO.File.AppendAllText(IO.Path.Combine(SysVar.Gs_DATAPATH, ALogName & ".log"),
                              Now.ToString("yyyy-MM-dd HH:mm:ss") & ";" & AType.ToString & ";" & AText & Environment.NewLine)
    End Sub

    Public Sub WriteLog(ByVal AText As String, ByVal ALogName As String)
        MsgLog(AText, ALogName)
    End Sub

    ''' <summary>
    ''' Opens APath\AName, or creates it as an empty XML document, so that a reader finds no table
    ''' in a new file. Nothing when it can't be opened.
    ''' </summary>
    Public Function to001_GetFile(ByVal AName As String, ByVal APath As String, ByVal AShared As Boolean) As FileStream
        Dim lName As String = IO.Path.Combine(APath, AName)
        Try
            IO.Directory.CreateDirectory(APath)
            If Not IO.File.Exists(lName) Then IO.File.WriteAllText(lName, "<DocumentElement />")
            Return New FileStream(lName, FileMode.Open, FileAccess.ReadWrite)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function to001_GetFileInfo(ByVal AName As String, ByVal APath As String) As FileInfo
        Return New FileInfo(IO.Path.Combine(APath, AName))
    End Function

    ''' <summary>
    ''' The file's last write time; for a missing file a time long past (1601).
    ''' </summary>
    Public Function to001_GetFileLastWrite(ByVal AName As String, ByVal APath As String) As Date
        Return IO.File.GetLastWriteTime(IO.Path.Combine(APath, AName))
    End Function

End Module
