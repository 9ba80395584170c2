Namespace Cylaza.Sysatro.CAS.Core
    Public Class DrugBLL
        ''' <summary>The times of the frequency, in the order of the day (FMN_TIME is hh:mm AM or PM).</summary>
        Public Function GetDosageTimeSplit(ByVal strFMCode As String) As DataTable
            Return DataHelper.GetTable("SELECT FMC_DESC, FMN_TIME FROM FrequencyTime WHERE FM_CODE = @p0 " &
                                       "ORDER BY substr(FMN_TIME, 7, 2), substr(FMN_TIME, 1, 2) % 12, substr(FMN_TIME, 4, 2)", strFMCode)
        End Function
    End Class
End Namespace
