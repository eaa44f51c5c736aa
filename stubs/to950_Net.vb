' Stand-in for the maker's to950_Network: the network check and the files held back offline.
Imports SBSTools

Namespace to950_Network

    Public Class to950_Net

        ''' <summary>
        ''' Whether the database server answers: for the stand-in database, whether its folder is
        ''' there.
        ''' </summary>
        Public Function CheckNetzwerk(ByVal AServer As String) As Boolean
            Return Not String.IsNullOrEmpty(AServer) AndAlso IO.Directory.Exists(AServer)
        End Function

        ''' <summary>
        ''' Moves the files written while offline (data path\offline) into the data path.
        ''' </summary>
        Public Sub MoveFile()
            Dim lOffline As String = IO.Path.Combine(SysVar.Gs_DATAPATH, "offline")
            If Not IO.Directory.Exists(lOffline) Then Return
            For Each lFile As String In IO.Directory.GetFiles(lOffline)
                Dim lTarget As String = IO.Path.Combine(SysVar.Gs_DATAPATH, IO.Path.GetFileName(lFile))
                If IO.File.Exists(lTarget) Then IO.File.Delete(lTarget)
                IO.File.Move(lFile, lTarget)
            Next
        End Sub

    End Class

End Namespace
