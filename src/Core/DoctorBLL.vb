Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    Public Class DoctorBLL
        ''' <summary>The doctors that meet the criteria, by name.</summary>
        Public Function Retrieve(_clsCriteria As Criteria) As List(Of DoctorDto)
            Dim _lstDoctors As New List(Of DoctorDto)
            ' The criteria's WHERE clause is pasted into the SQL as text, so its values must
            ' already be SQL literals; empty criteria list every doctor.
            For Each dr As DataRow In GetDataTable("SELECT docode, docname, speciality FROM doctor" & _clsCriteria.WhereClause & " ORDER BY docname").Rows
                _lstDoctors.Add(New DoctorDto With {.DoCode = dr("docode"), .DocName = dr("docname"), .Speciality = dr("speciality")})
            Next
            Return _lstDoctors
        End Function
    End Class
End Namespace
