' Stand-in for the maker's SBSTools.DateFormatter: date texts in the formats the terminal uses,
' placeholder replacement and number formatting.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace SBSTools

    Public Module DateFormatter

        ''' <summary>
        ''' Format 0 and 3: date and time ("15.12.2026 08:30:00"); 5: date only ("15.12.2026");
        ''' 16: date and time to the minute; 20: a timestamp id ("20261215083000123"). The last
        ''' argument is not needed here.
        ''' </summary>
        Public Function GetDate(ByVal AFormat As Integer, ByVal ADate As Date, ByVal ASepDate As String,
                                ByVal ASepTime As String, ByVal AString As Boolean) As String
            Dim lDay As String = ADate.ToString("dd") & ASepDate & ADate.ToString("MM") & ASepDate & ADate.ToString("yyyy")
            Select Case AFormat
                Case 5
                    Return lDay
                Case 16
                    Return lDay & " " & ADate.ToString("HH") & ASepTime & ADate.ToString("mm")
                Case 20
                    Return ADate.ToString("yyyyMMddHHmmssfff")
                Case Else
                    Return lDay & " " & ADate.ToString("HH") & ASepTime & ADate.ToString("mm") & ASepTime & ADate.ToString("ss")
            End Select
        End Function

        ''' <summary>
        ''' Joins day, month and year to a date text of format 5; with ATime set, midnight is added.
        ''' </summary>
        Public Function SetDate(ByVal ADay As String, ByVal AMonth As String, ByVal AYear As String, ByVal ASepDate As String,
                                ByVal ASepTime As String, Optional ByVal ATime As Boolean = False) As String
            Dim lDate As String = CStr(ADay).PadLeft(2, "0"c) & ASepDate & CStr(AMonth).PadLeft(2, "0"c) & ASepDate & AYear
            If ATime Then lDate &= " 00" & ASepTime & "00" & ASepTime & "00"
            Return lDate
        End Function

        ''' <summary>
        ''' Replaces each {Key} in the text by the value of that key in the first value set that
        ''' holds it; unknown keys stay as they are.
        ''' </summary>
        Public Function ParseVar(ByVal AText As String, ByVal AVars As List(Of CollectionVars)) As String
            If AText Is Nothing Then Return ""
            Return Regex.Replace(AText, "\{([^{}]+)\}",
                Function(AMatch As Match) As String
                    For Each lVars As CollectionVars In AVars
                        Dim lValue As Object = lVars.GetValue(AMatch.Groups(1).Value)
                        If lValue IsNot Nothing Then Return lValue.ToString
                    Next
                    Return AMatch.Value
                End Function)
        End Function

        ''' <summary>
        ''' Each "&amp;" of the format is one digit place; the number is padded with leading zeros to
        ''' that many places, so "5" with "&amp;&amp;" gives "05".
        ''' </summary>
        Public Function StrNumFmt(ByVal ANumber As String, ByVal AFormat As String) As String
            Return ANumber.Trim.PadLeft(AFormat.Length, "0"c)
        End Function

    End Module

End Namespace
