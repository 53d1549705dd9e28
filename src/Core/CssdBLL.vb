Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' The CSSD machines, their day schedules, bookings and blocks. A list of machines is their
    ''' codes separated by commas; times of day come back as timestamps on the asked date.
    ''' </summary>
    Public Class CssdBLL

        ''' <summary>The machines of a type whose name holds sFilter (all of them when it is empty).</summary>
        Public Function GetMachines(sType As String, sFilter As String) As DataTable
            Return GetDataTable("SELECT eq_code AS ""EQ_CODE"", eq_name AS ""EQ_NAME"" FROM equipment " &
                "WHERE eq_type = @p0 AND eq_name ILIKE '%' || @p1 || '%' ORDER BY eq_name, eq_code", sType, sFilter)
        End Function

        ''' <summary>
        ''' One row per listed machine with a schedule at the hospital on those dates. A machine
        ''' without a break answers a break that starts and ends at its first slot, so it holds no slot.
        ''' </summary>
        Public Function GetScheduleForMachine(sMachines As String, dFromDate As Date, dToDate As Date, sHospital As String) As DataTable
            Return GetDataTable("SELECT DISTINCT ON (e.eq_name, e.eq_code) e.eq_code AS ""MachineCode"", e.eq_name AS ""MachineName"", " &
                "@p1::date + s.from_time AS ""FromTime"", @p1::date + s.to_time AS ""ToTime"", s.slot_duration AS ""SlotDuation"", " &
                "@p1::date + COALESCE(s.break_start, s.from_time) AS ""BreakStartTime"", " &
                "@p1::date + COALESCE(s.break_end, s.from_time) AS ""BreakEndTime"" " &
                "FROM machine_schedule s JOIN equipment e ON e.eq_code = s.eq_code " &
                "WHERE s.eq_code = ANY (string_to_array(@p0, ',')) AND s.ho_code = @p3 " &
                "AND s.valid_from <= @p2::date AND s.valid_to >= @p1::date " &
                "ORDER BY e.eq_name, e.eq_code, s.valid_from DESC", sMachines, dFromDate, dToDate, sHospital)
        End Function

        ''' <summary>The machines' bookings on those dates, cancelled ones too.</summary>
        Public Function GetAppointmentForCSSDMachine(sMachines As String, dFromDate As Date, dToDate As Date) As DataTable
            Return GetDataTable("SELECT eq_code AS ""EQ_CODE"", csn_slno AS ""CSN_SLNO"", " &
                "csd_date + csd_starttime AS ""CSD_STARTTIME"", csd_date + csd_endtime AS ""CSD_ENDTIME"", " &
                "to_char(csd_starttime, 'HH24MI')::int AS ""ApBk_AppNFrom"", to_char(csd_endtime, 'HH24MI')::int AS ""ApBk_AppNTo"", " &
                "csc_bookedby AS ""CSC_BOOKEDBY"", csc_itemadded AS ""CSC_ITEMADDED"", csc_cancelled AS ""CSC_CANCELLED"" " &
                "FROM cssd_booking WHERE eq_code = ANY (string_to_array(@p0, ',')) " &
                "AND csd_date BETWEEN @p1::date AND @p2::date ORDER BY csd_date, csd_starttime", sMachines, dFromDate, dToDate)
        End Function

        ''' <summary>The machines' blocks on those dates, cancelled ones too.</summary>
        Public Function GetAppSlotBlockingForMachine(sMachines As String, dFromDate As Date, dToDate As Date) As DataTable
            Return GetDataTable("SELECT eq_code AS ""EQ_CODE"", eq_block_no AS ""EQ_BLOCK_NO"", " &
                "block_date + from_time AS ""EQ_BLOCKFROMTIME"", block_date + to_time AS ""EQ_BLOCKTOTIME"", " &
                "to_char(from_time, 'HH24MI')::int AS ""ApBk_AppNFrom"", to_char(to_time, 'HH24MI')::int AS ""ApBk_AppNTo"", " &
                "remarks AS ""REMARKS"", block_cancel AS ""BLOCK_CANCEL"" " &
                "FROM machine_block WHERE eq_code = ANY (string_to_array(@p0, ',')) " &
                "AND block_date BETWEEN @p1::date AND @p2::date ORDER BY block_date, from_time", sMachines, dFromDate, dToDate)
        End Function

        ''' <summary>The HFH_CHANGE setting: "A" closes a booking once its slot has ended.</summary>
        Public Function GetParamForHFHChange() As String
            Dim _dt As DataTable = GetDataTable("SELECT param_value FROM cssd_parameter WHERE param_code = 'HFH_CHANGE'")
            Return If(_dt.Rows.Count = 0, "", _dt.Rows(0)(0).ToString())
        End Function

        ''' <summary>Marks the booking's process completed.</summary>
        Public Sub UpdateCSSDBookingAfterEndProcess(sBookingNo As String)
            Execute("UPDATE cssd_booking SET csc_itemadded = 'C' WHERE csn_slno = @p0", CInt(sBookingNo))
        End Sub
    End Class
End Namespace
