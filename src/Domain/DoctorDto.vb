Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' One doctor, as DoctorBLL.Retrieve fills it from the doctor table.
    ''' </summary>
    Public Class DoctorDto
        Public Property DoCode As String
        Public Property DocName As String
        Public Property Speciality As String
    End Class
End Namespace
