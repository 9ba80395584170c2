Imports Cylaza.Sysatro.CAS.Domain
Imports Mono.Data.Sqlite

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Reads the latest OP prescription of a patient and doctor, and copies chosen medicines into
    ''' the IP prescription tables. The class holds no state. Each call goes through DataHelper and
    ''' opens its own connection unless SaveFromNS is handed a transaction.
    ''' </summary>
    Public Class IPPrescriptionBLL
        ''' <summary>The medicines of the patient's latest OP prescription by the doctor; Saved is "true" where the line stands in the IP prescription.</summary>
        Public Function LoadOPPrescriptions(ByVal strPtNo As String, ByVal strDoCode As String) As DataTable
            Return DataHelper.GetTable("SELECT p.opn_key, p.VisitDate, l.ItemSlno, l.ItemCode, l.ExternalMedicine, l.GenericCode, l.GenericName, l.MedicineName, " &
                                       "l.Strength, l.UOMCode, l.Dosage, COALESCE(CAST(l.FrequencyCode AS TEXT), '') AS FrequencyCode, l.FrequencyCode AS FMCode, " &
                                       "COALESCE(f.FM_DESC, md.Frequencies, '') AS Frequency, CASE WHEN md.ItemSlno IS NULL THEN 'false' ELSE 'true' END AS MultipleFreq, " &
                                       "l.RouteCode, l.Route, l.Period, l.PeriodType, l.TotalQty, l.Mrp, l.Remarks, l.RemarkCode, l.CatagoryAlias, l.Time, l.Status, " &
                                       "CASE WHEN EXISTS (SELECT 1 FROM IPPrescription i WHERE i.ItemSlno = l.ItemSlno) THEN 'true' ELSE 'false' END AS Saved " &
                                       "FROM OPPrescriptionLine l JOIN OPPrescription p ON p.opn_key = l.opn_key LEFT JOIN Frequency f ON f.FM_CODE = l.FrequencyCode " &
                                       "LEFT JOIN (SELECT d.ItemSlno, group_concat(m.FM_DESC, ', ') AS Frequencies FROM OPMultiDosage d LEFT JOIN Frequency m ON m.FM_CODE = d.MutiDosage " &
                                       "WHERE d.Cancelled = 'N' GROUP BY d.ItemSlno) md ON md.ItemSlno = l.ItemSlno " &
                                       "WHERE p.opn_key = (SELECT opn_key FROM OPPrescription WHERE PtNo = @p0 AND DoCode = @p1 ORDER BY VisitDate DESC, opn_key DESC LIMIT 1) " &
                                       "ORDER BY l.ItemSlno", strPtNo, strDoCode)
        End Function

        ''' <summary>Writes the consultation (to the one of intConsultSlno, or a new one where it is 0, with the pharmacy request strRequestNo)
        ''' and each medicine with its times and multi-frequency lines, in trans or, where it is Nothing, in a transaction of its own.
        ''' A medicine saved before (Status 1) replaces its earlier rows.</summary>
        Public Function SaveFromNS(ByVal objPrescription As IPPrescriptionDto, ByVal objConsult As IPConsultDto, ByVal strRequestNo As String,
                                   ByVal intConsultSlno As Integer, ByVal trans As SqliteTransaction) As Boolean
            ' A caller's transaction brings its own connection. Otherwise this call opens one, and
            ' only then does it commit and dispose what it opened.
            Dim cn As SqliteConnection = If(trans Is Nothing, DataHelper.Connect(), trans.Connection)
            ' If returns trans where it is not Nothing, so a new transaction is begun only on a
            ' connection opened just above.
            Dim tr As SqliteTransaction = If(trans, cn.BeginTransaction())
            ' There is no Catch, so any failure goes on to the caller. For an owned transaction,
            ' the Finally disposes the connection before Commit is reached, so SQLite keeps none
            ' of the uncommitted writes.
            Try
                With objConsult
                    If intConsultSlno = 0 Then
                        ' The INSERT and SELECT last_insert_rowid() run as one command, so
                        ' ExecuteScalar returns the new consult's rowid. That value is narrowed to
                        ' Integer and stamped on every medicine row below. VisitSlNo is stored as
                        ' IpNo.
                        intConsultSlno = DataHelper.Execute(tr, "INSERT INTO IPConsult (PatientNo, IpNo, DoctorCode, VisitDate, UserCode, RequestNo) " &
                                                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5); SELECT last_insert_rowid()",
                                                            .PatientNo, .VisitSlNo, .DoctorCode, .VisitDate, .UserCode, strRequestNo)
                    End If
                End With
                For Each objMed As IPPrescMedDto In objPrescription.MedicineList
                    With objMed
                        ' Status 1 clears the medicine's earlier rows by ItemSlno. The frequency
                        ' and multi-dosage rows go first, because their subqueries find them
                        ' through the IPPrescription rows that the last statement deletes. The one
                        ' bound value serves all three @p0s.
                        If .Status = 1 Then
                            DataHelper.Execute(tr, "DELETE FROM IPFrequency WHERE IPLineSlno IN (SELECT IPLineSlno FROM IPPrescription WHERE ItemSlno = @p0); " &
                                               "DELETE FROM IPMultiDosage WHERE IPLineSlno IN (SELECT IPLineSlno FROM IPPrescription WHERE ItemSlno = @p0); " &
                                               "DELETE FROM IPPrescription WHERE ItemSlno = @p0", .ItemSlno)
                        End If
                        ' The 32 values bind to @p0..@p31 by position, so the arguments must
                        ' follow the column list exactly. The returned rowid becomes the
                        ' IPLineSlno of the child rows. PatientNo comes from the prescription, not
                        ' the consult.
                        Dim lineSlno As Long = DataHelper.Execute(tr, "INSERT INTO IPPrescription (ConsultSlno, PatientNo, ItemSlno, ItemCode, ExternalMedicineCode, " &
                            "GenericCode, GenericName, MedicineName, Strength, UOM, Dosage, Frequency, FrequencyDesc, FMCode, Route, Period, PeriodType, TotalQty, Mrp, " &
                            "Remarks, RemarkCode, VSCCatagory, ScheduleTime, PrescDate, MultiDosageMark, MultiDosageQty, MultiDosageFreq, IsSchedGeneration, " &
                            "IsMedReqToPharmacy, OnceOnly, MhCode, UserCode) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, " &
                            "@p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27, @p28, @p29, @p30, @p31); SELECT last_insert_rowid()",
                            intConsultSlno, objPrescription.PatientNo, .ItemSlno, .MedicineCode, .ExternalMedicineCode, .GenericCode, .GenericName, .MedicineName,
                            .Strength, .UOM, .Dosage, .Frequency, .FrequencyDesc, .FMCode, .Route, .Period, .PeriodType, .TotalQty, .Mrp, .Remarks, .RemarkCode,
                            .VSCCatagory, .ScheduleTime, .PrescDate, .MultiDosageMark, .MultiDosageQty, .MultiDosageFreq, .IsSchedGeneration,
                            .IsMedReqToPharmacy, .OnceOnly, .MhCode, .UserCode)
                        ' Each frequency time hangs off lineSlno; an empty list writes nothing.
                        For Each objFreq As Frequency In .lstFreqList
                            DataHelper.Execute(tr, "INSERT INTO IPFrequency (IPLineSlno, ItemCode, FreqId, FreqTime, FMCode) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                               lineSlno, objFreq.ItemCode, objFreq.FreqId, objFreq.FreqTime, objFreq.FMCode)
                        Next
                        ' Multi-dosage lines are written after the times, in list order, under the
                        ' same transaction.
                        For Each objDosage As MultiDosage In .lstMultiDosage
                            DataHelper.Execute(tr, "INSERT INTO IPMultiDosage (IPLineSlno, ItemCode, DosageCode, OMNDays, OMNSlNo, IMNSlno, PeriodType, FMCode, ExternalMedCode) " &
                                               "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", lineSlno, objDosage.ItemCode, objDosage.DosageCode,
                                               objDosage.OMNDays, objDosage.OMNSlNo, objDosage.IMNSlno, objDosage.PeriodType, objDosage.FMCode, objDosage.ExternalMedCode)
                        Next
                    End With
                Next
                ' A caller's transaction is left open for the caller to commit or roll back
                ' together with its own work.
                If trans Is Nothing Then tr.Commit()
            Finally
                If trans Is Nothing Then cn.Dispose()
            End Try
            ' True on every path that returns; failures arrive as exceptions, never as False.
            Return True
        End Function
    End Class
End Namespace
