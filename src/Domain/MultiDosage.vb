Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>One frequency, with its period, of a medicine given on several frequencies.</summary>
    Public Class MultiDosage
        Public Property ItemCode As String
        Public Property DosageCode As String
        Public Property OMNDays As String
        Public Property OMNSlNo As String
        Public Property IMNSlno As String
        Public Property PeriodType As String
        Public Property FMCode As String
        Public Property ExternalMedCode As Integer
    End Class
End Namespace
