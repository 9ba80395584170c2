Namespace Cylaza.Sysatro.CAS.Core
    Public Class MedicineBLL
        ''' <summary>The frequency master's row of the code.</summary>
        Public Function GetFrequencyByCode(ByVal strFreqCode As String) As DataTable
            Return DataHelper.GetTable("SELECT FM_CODE, FM_DESC FROM Frequency WHERE FM_CODE = @p0", strFreqCode)
        End Function
    End Class
End Namespace
