Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>The consultation of an admission under which an IP prescription is written.</summary>
    Public Class IPConsultDto
        Public Property DoctorCode As String
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property VisitDate As Date
        Public Property UserCode As String
        Public Property IPOthrAdvice As String
        Public Property CVSlno As String
        Public Property TRSlno As String
    End Class
End Namespace
