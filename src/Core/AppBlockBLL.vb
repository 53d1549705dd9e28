Namespace Cylaza.Mediware.CAS.Core
    Public Class AppBlockBLL
        ''' <summary>The listed doctors' blocked slots at the hospital on those dates, as timestamps and HHmm numbers.</summary>
        Public Function GetAppSlotBlockingForDoctor(sHospital As String, sDoctors As String, dFromDate As Date, dToDate As Date) As DataTable
            ' @p1 is a comma-separated list of doctor codes split by string_to_array, and both
            ' dates are inclusive. Each time comes back twice: as the block date plus the time,
            ' and as an HHmm integer, so 09:05 gives 905.
            Return GetDataTable("SELECT apblk_no AS ""APBLK_NO"", docode AS ""AB_DoctorCode"", " &
                "block_date + from_time AS ""AB_AppFrom"", block_date + to_time AS ""AB_AppTo"", " &
                "to_char(from_time, 'HH24MI')::int AS ""AB_AppNFrom"", to_char(to_time, 'HH24MI')::int AS ""AB_AppNTo"", " &
                "remarks AS ""AB_BlockRemarks"" FROM appointment_block " &
                "WHERE docode = ANY (string_to_array(@p1, ',')) AND block_date BETWEEN @p2::date AND @p3::date AND ho_code = @p0 " &
                "ORDER BY block_date, from_time", sHospital, sDoctors, dFromDate, dToDate)
        End Function
    End Class
End Namespace
