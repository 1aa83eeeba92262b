Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Hospital header data. The page only creates one.
    ''' </summary>
    Public Class HospitalDto
    End Class
End Namespace
