' Stand-in for the maker's licence library SolretorSystem.Lisans, which can't be had here.
' It always refuses: no program is licensed and no control log is accepted.
Namespace SolretorSystem
    Public Class Lisans
        Public Enum PrgBilgi
            AfProgramId
        End Enum

        ''' <summary>No licensed program information: always "".</summary>
        Public Function ProgramBilgileri(ByVal bilgi As PrgBilgi) As String
            Return ""
        End Function

        ''' <summary>The licence service refuses every control log.</summary>
        Public Sub ydk_log(ByVal aktif As String, ByVal log As String)
            Throw New InvalidOperationException("Lisans servisi reddetti")
        End Sub
    End Class
End Namespace
