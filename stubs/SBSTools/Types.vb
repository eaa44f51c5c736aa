' Stand-in for the value types of the maker's framework SBSTools (CollectionVars, BoolConverter,
' O_Company, O_User, TimeModel, ktBuchung, MsgSuppress): only the members that kt002_persnr calls.
Imports System.Collections.Generic

Namespace SBSTools

    ''' <summary>
    ''' A named set of values by key. Keys ignore case, as in a VB Collection; a missing key gives
    ''' Nothing.
    ''' </summary>
    Public Class CollectionVars
        Public ReadOnly Name As String
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal AName As String)
            Name = AName
        End Sub

        Public Function GetValue(ByVal AKey As String) As Object
            Dim lValue As Object = Nothing
            Values.TryGetValue(AKey, lValue)
            Return lValue
        End Function

        Public Sub Put(ByVal AValue As Object, ByVal AKey As String)
            Values(AKey) = AValue
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class BoolConverter
        ''' <summary>
        ''' "1", "-1", "J", "JA", "Y", "YES", "X" and "TRUE" are True; anything else is False.
        ''' </summary>
        Public Shared Function StrToBool(ByVal AValue As String) As Boolean
            Select Case Trim(AValue).ToUpper
                Case "1", "-1", "J", "JA", "Y", "YES", "X", "TRUE"
                    Return True
            End Select
            Return False
        End Function
    End Class

    Public Class O_Company
        Public Nr As String = ""
        Public NR_Extern As String = ""
        Public Name1 As String = ""
        Public Name2 As String = ""
        Public LandKn As String = ""
        Public Plz As String = ""
        Public Ort As String = ""
        Public Strasse As String = ""
        Public Tel As String = ""
        Public Fax As String = ""
        Public PF As String = ""
        Public Mail As String = ""
        Public Web As String = ""
        Public Sprachkn As String = ""
        Public Datev1 As String = ""
        Public Datev2 As String = ""
        Public GlobPar As String = ""
    End Class

    Public Class O_User
        Public UserId As String = ""
        Public Name As String = ""
    End Class

    ''' <summary>
    ''' The working-time model of a person's day, as T921Comb combines it.
    ''' </summary>
    Public Class TimeModel
        Public AZM As Object
        Public Schicht As Integer
        Public Zeitmodell As Object
    End Class

    ''' <summary>
    ''' Which last booking T951BD1LastSa looks for; DataService.T951BD1LastSa says what each one
    ''' takes. bgeht is 2.
    ''' </summary>
    Public Enum ktBuchung
        ball
        bsa
        bgeht
        Produktiv
        NoVerbuchung
        Kommen
        AO
        Auftragszeit
    End Enum

    Public Enum MsgSuppress
        z00MsgSichtbar
        z01MsgUnsichtbar
    End Enum

End Namespace
