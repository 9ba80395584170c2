Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>A patient's IP prescription: the medicines to save.</summary>
    Public Class IPPrescriptionDto
        ''' <summary>
        ''' Written on each medicine row by SaveFromNS.
        ''' </summary>
        Public Property PatientNo As String
        Public Property UserCode As String
        Public Property RequestToPharmacy As Boolean
        Public Property PharmacyCode As String
        Public Property RequestPriority As String
        ''' <summary>
        ''' Has no initialiser: it stays Nothing until set, and SaveFromNS loops over it.
        ''' </summary>
        Public Property MedicineList As List(Of IPPrescMedDto)
    End Class
End Namespace
