Namespace Cylaza.Mediware.CAS.Core
    Public Class AppointmentBLL
        ''' <summary>The listed doctors' appointments at the hospital on those dates, cancelled ones too.</summary>
        Public Function GetAppointmentAsDt(sDoctors As String, dFromDate As Date, dToDate As Date, sHospital As String) As DataTable
            Return GetDataTable("SELECT app_no, docode AS ""DocCode"", cancelled AS ""CSC_CANCELLED"" FROM appointment " &
                "WHERE docode = ANY (string_to_array(@p0, ',')) AND app_date BETWEEN @p1::date AND @p2::date AND ho_code = @p3 " &
                "ORDER BY app_date, app_from", sDoctors, dFromDate, dToDate, sHospital)
        End Function
    End Class
End Namespace
