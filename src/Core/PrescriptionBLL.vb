Namespace Cylaza.Sysatro.CAS.Core
    Public Class PrescriptionBLL
        ''' <summary>The multi-frequency lines of the OP prescription whose Cancelled flag is strCancelled,
        ''' of the item and external medicine given, or of all where they are empty.</summary>
        Public Function LoadMultiDosage(ByVal opnKey As Long, ByVal strItemCode As String, ByVal strCancelled As String, ByVal strExtMedCode As String) As DataTable
            Return DataHelper.GetTable("SELECT l.ItemCode, d.ItemSlno, d.MutiDosage, f.FM_DESC AS MutiDosageDesc, d.Period, d.PeriodType, " &
                                       "CASE d.PeriodType WHEN 'D' THEN 'Days' WHEN 'W' THEN 'Weeks' WHEN 'M' THEN 'Months' END AS PeriodTypeDesc, " &
                                       "CASE WHEN l.ExternalMedicine = 'Y' THEN l.ItemCode END AS ExtMedCode, f.FM_CODE AS FMCode " &
                                       "FROM OPMultiDosage d JOIN OPPrescriptionLine l ON l.ItemSlno = d.ItemSlno JOIN Frequency f ON f.FM_CODE = d.MutiDosage " &
                                       "WHERE l.opn_key = @p0 AND (@p1 = '' OR l.ItemCode = @p1) AND d.Cancelled = @p2 AND (@p3 = '' OR ExtMedCode = @p3) " &
                                       "ORDER BY d.rowid", opnKey, strItemCode, strCancelled, strExtMedCode)
        End Function
    End Class
End Namespace
