Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>One medicine of an IP prescription, with its frequency times and multi-frequency lines.</summary>
    Public Class IPPrescMedDto
        ''' <summary>
        ''' Integer, unlike the string codes beside it; SaveFromNS writes it to
        ''' ExternalMedicineCode.
        ''' </summary>
        Public Property ExternalMedicineCode As Integer
        Public Property GenericCode As String
        Public Property MedicineCode As String
        Public Property GenericName As String
        Public Property MedicineName As String
        Public Property Dosage As Double
        Public Property FrequencyDesc As String
        ''' <summary>
        ''' The frequency code, with FrequencyDesc as its text. The tests expect 0 and an empty text
        ''' for a medicine on several frequencies.
        ''' </summary>
        Public Property Frequency As Integer
        Public Property FMCode As String
        Public Property Route As Integer
        Public Property Remarks As String
        Public Property RemarkCode As Integer
        Public Property Strength As String
        Public Property UOM As String
        Public Property Period As String
        Public Property PeriodType As String
        Public Property TotalQty As String
        Public Property UserCode As String
        Public Property Mrp As String
        ''' <summary>
        ''' The OP line's number. SaveFromNS deletes earlier rows by it, and LoadOPPrescriptions
        ''' marks a line Saved by it.
        ''' </summary>
        Public Property ItemSlno As String
        ''' <summary>
        ''' 1 makes SaveFromNS delete the medicine's earlier IP rows before writing new ones.
        ''' </summary>
        Public Property Status As Integer
        Public Property ScheduleTime As Date
        Public Property VSCCatagory As String
        Public Property MhCode As String
        Public Property CVSlno As String
        Public Property TRSlno As String
        Public Property Edited As Boolean
        Public Property Removed As Boolean
        Public Property PrescDate As Date
        Public Property IsSchedGeneration As String
        Public Property IsMedReqToPharmacy As String
        Public Property OnceOnly As String
        Public Property MultiDosageMark As String
        Public Property MultiDosageQty As String
        Public Property MultiDosageFreq As String
        ''' <summary>
        ''' Starts as an empty list, so a medicine without times or multi-frequency lines writes no
        ''' child rows rather than failing.
        ''' </summary>
        Public Property lstFreqList As New List(Of Frequency)
        Public Property lstMultiDosage As New List(Of MultiDosage)
    End Class
End Namespace
