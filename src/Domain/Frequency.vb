Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>One time of day at which a medicine is given.</summary>
    Public Class Frequency
        Public Property ItemCode As String
        Public Property FreqId As String
        Public Property FreqTime As String
        Public Property FMCode As String
    End Class
End Namespace
