' Stand-in for the maker's report printer ks800_Print (a renderer, not rebuilt here): it fills a
' print configuration's lines with the print variables and writes them as text.
Imports System.Collections.Generic
Imports SBSTools

Namespace ks800_Print

    Public Class PrintJob
        Public FParent As Object
        Public ApplKzSrc As String = ""
        Public bPreview As Boolean
        Public Text As String = ""
        Public GCLVars As List(Of CollectionVars)
        Public FParamJob As String = ""
        Public Param5 As String = ""
        Public ExportPath As String = ""
        Public ExportFile As String = ""
        Private mLines As List(Of String)

        ''' <summary>
        ''' Reads the lines of the print configuration AName from the table K800_PrintConfig.
        ''' </summary>
        Public Function ReadConfig(ByVal AName As String) As Boolean
            Dim lCon As StandInConnection = TryCast(SysVar.DBCon, StandInConnection)
            If lCon Is Nothing OrElse lCon.State <> ConnectionState.Open OrElse lCon.Data.Tables("K800_PrintConfig") Is Nothing Then Return False
            mLines = lCon.Data.Tables("K800_PrintConfig").Rows.Cast(Of DataRow) _
                .Where(Function(ARow) Convert.ToString(ARow("K800_Name")) = AName).OrderBy(Function(ARow) ARow("K800_Pos")) _
                .Select(Function(ARow) Convert.ToString(ARow("K800_Text"))).ToList
            Return mLines.Count > 0
        End Function

        ''' <summary>
        ''' Writes the print variables (the set PRINT) and the configuration's lines, with their
        ''' {variables} filled in, to ExportPath &amp; ExportFile.
        ''' </summary>
        Public Sub PrintTable(ByVal AName As String, ByVal AParam1 As Object, ByVal AParam2 As Object)
            If mLines Is Nothing Then Throw New InvalidOperationException("No print configuration read for " & AName)
            Dim lFile As String = (ExportPath & ExportFile).Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim lOut As New List(Of String) From {AName & " " & Text}
            For Each lVars As CollectionVars In GCLVars.Where(Function(AVars) AVars.Name = "PRINT")
                lOut.AddRange(lVars.Values.Select(Function(APair) APair.Key & "=" & Convert.ToString(APair.Value)))
            Next
            lOut.AddRange(mLines.Select(Function(ALine) DateFormatter.ParseVar(ALine, GCLVars)))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(lFile)))
            IO.File.WriteAllLines(lFile, lOut)
        End Sub
    End Class

End Namespace
