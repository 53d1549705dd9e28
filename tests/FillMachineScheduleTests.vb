''' <summary>
''' The page method FillMachineSchedule, called in a signed-in session as the page's script calls it,
''' on machines, schedules, blocks and bookings that each test puts in the database.
''' </summary>
Public Class FillMachineScheduleTests
    ''' <summary>
    ''' The date is a week ahead, so its bookings are not yet ended by the clock and the day is
    ''' drawn as a future one.
    ''' </summary>
    Private Shared ReadOnly NextWeek As Date = Date.Today.AddDays(7)

    Private Shared Function DayText(dDate As Date) As String
        ' This is the day format the page echoes in txtCurDate; for example, 5 March 2026 gives
        ' "05/03/2026".
        Return dDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub Schedule(sCode As String, sHospital As String, dDate As Date, sFrom As String, sTo As String, nSlot As Integer, Optional sBreakStart As String = Nothing, Optional sBreakEnd As String = Nothing)
        ' @p2 fills both valid_from and valid_to, so the schedule holds for that one day only. A
        ' missing break is stored as NULL, which GetScheduleForMachine turns into a break that
        ' holds no slot.
        Sql("INSERT INTO machine_schedule (eq_code, ho_code, valid_from, valid_to, from_time, to_time, slot_duration, break_start, break_end) " &
            "VALUES (@p0, @p1, @p2::date, @p2::date, @p3::time, @p4::time, @p5, @p6::time, @p7::time)",
            sCode, sHospital, dDate, sFrom, sTo, nSlot, If(sBreakStart, CObj(DBNull.Value)), If(sBreakEnd, CObj(DBNull.Value)))
    End Sub

    Private Shared Function Booking(sCode As String, dDate As Date, sFrom As String, sTo As String, sItemAdded As String, Optional sCancelled As String = "N") As String
        ' The booking number comes back from RETURNING csn_slno as text. The item state is "Y"
        ' when items were added, "N" when none were, and "C" when the booking is completed.
        Return Sql("INSERT INTO cssd_booking (eq_code, csd_date, csd_starttime, csd_endtime, csc_bookedby, csc_itemadded, csc_cancelled) " &
            "VALUES (@p0, @p1::date, @p2::time, @p3::time, 'nurse jones', @p4, @p5) RETURNING csn_slno", sCode, dDate, sFrom, sTo, sItemAdded, sCancelled).ToString()
    End Function

    ''' <summary>Each drawn slot as its time and its classes, in order.</summary>
    Private Shared Function Slots(sMainData As String) As String()
        ' The pattern matches either a slot div, taking its time from data-slot and its class
        ' attribute, or the break div "blue WCPer" whose text starts with the time. Runs of spaces
        ' collapse, so "appblock WCPer  UnBlockEvent" reads "appblock WCPer UnBlockEvent".
        Return Regex.Matches(sMainData, "<div (?:id='\w+'.*?data-slot='(?<time>[\d:]+)-\d+'.*? class='(?<class>[^']*)'|class='(?<class>blue WCPer)' *>(?<time>[\d:]+))").
            Cast(Of Match)().Select(Function(m) m.Groups("time").Value & " " & Regex.Replace(m.Groups("class").Value.Trim(), " +", " ")).ToArray()
    End Function

    ''' <summary>Each booking's number with its process state and classes.</summary>
    Private Shared Function Bookings(sMainData As String) As Dictionary(Of String, String)
        ' The result maps each booking number to "state: classes". ToDictionary throws if a number
        ' is drawn twice, so each booking must appear once.
        Return Regex.Matches(sMainData, "data-appnmnt='(\d+)' data-itemadded='\w' data-procstat='(\w+)'.*? class='([^']*)'").Cast(Of Match)().
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value & ": " & Regex.Replace(m.Groups(3).Value.Trim(), " +", " "))
    End Function

    <Fact>
    Public Sub DrawsAMachinesDayWithItsBlockBreakBookingFreeSlotsAndSummary()
        Dim sCode As String = Machine("autoclave one")
        Schedule(sCode, "H1", NextWeek, "08:00", "12:00", 30, "10:00", "10:30")
        Sql("INSERT INTO machine_block (eq_code, block_date, from_time, to_time, remarks) VALUES (@p0, @p1::date, '08:30', '09:30', 'maintenance')", sCode, NextWeek)
        ' This block is cancelled ("Y"), so 10:30 must still be drawn as a free slot.
        Sql("INSERT INTO machine_block (eq_code, block_date, from_time, to_time, remarks, block_cancel) VALUES (@p0, @p1::date, '10:30', '11:00', 'cancelled', 'Y')", sCode, NextWeek)
        Dim sBooking As String = Booking(sCode, NextWeek, "11:00", "11:30", "N")
        ' The cancelled booking leaves 11:30 free but still counts in the summary.
        Booking(sCode, NextWeek, "11:30", "12:00", "N", "Y")

        Dim result = FillMachineSchedule(SignIn("H1"), Request(DayText(NextWeek), sCode))

        Dim sMain As String = result("MainData")
        ' Trace for 08:00–12:00 in 30-minute steps: 08:00 is free. The block covers 08:30–09:30 as
        ' one slot, so the next slot is 09:30. The break is at 10:00. The cancelled block leaves
        ' 10:30 free. The booking fills 11:00, and the cancelled booking leaves 11:30 free, which
        ' makes seven entries.
        Assert.Equal({"08:00 AppNewSlot gray WCPer NewEvent", "08:30 appblock WCPer UnBlockEvent", "09:30 AppNewSlot gray WCPer NewEvent",
                      "10:00 blue WCPer", "10:30 AppNewSlot gray WCPer NewEvent", "11:00 AppEditSlot app WCPer EditEvent",
                      "11:30 AppNewSlot gray WCPer NewEvent"}, Slots(sMain))
        Assert.Contains("title='Autoclave One' class='DoctorHead'", sMain)
        ' Remarks, machine names and the booked-by name are shown in title case, so "maintenance"
        ' reads "Maintenance".
        Assert.Contains("style='height:40px;' class='appblock WCPer  UnBlockEvent'  ><span class='AppTime'>08:30</span> - Maintenance", sMain)
        Assert.Contains("data-app='" & sBooking & "'", sMain)
        Assert.Contains("Booked By : Nurse Jones", sMain)
        Assert.Contains("<input type='hidden' id='txtCurDate' value='" & DayText(NextWeek) & "'/>", sMain)
        Dim counts = Regex.Matches(result("RightData"), "<h1 class='Label[^']*'>(\w+)</h1>\s*<h1 class='Values'[^>]*>(\d+)</h1>").
            Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value)
        ' Of the two bookings, one is active and one is cancelled, which gives Appointments 1,
        ' Total 2 and Cancelled 1.
        Assert.Equal({"Appointments 1", "Total 2", "Cancelled 1"}, counts)
    End Sub

    <Fact>
    Public Sub RemarksAndBookedByAreShownAsText()
        Dim sCode As String = Machine("washer text")
        Schedule(sCode, "H1", NextWeek, "08:00", "09:00", 30)
        Sql("INSERT INTO machine_block (eq_code, block_date, from_time, to_time, remarks) VALUES (@p0, @p1::date, '08:00', '08:30', 'pressure < 2 bar')", sCode, NextWeek)
        Sql("INSERT INTO cssd_booking (eq_code, csd_date, csd_starttime, csd_endtime, csc_bookedby) VALUES (@p0, @p1::date, '08:30', '09:00', 'jones & smith')", sCode, NextWeek)

        Dim sMain As String = FillMachineSchedule(SignIn("H1"), Request(DayText(NextWeek), sCode))("MainData")

        ' The text is title-cased and then HTML-encoded, so "pressure < 2 bar" becomes "Pressure
        ' &lt; 2 Bar".
        Assert.Contains("</span> - Pressure &lt; 2 Bar ", sMain)
        Assert.Contains("Booked By : Jones &amp; Smith<font", sMain)
    End Sub

    <Fact>
    Public Sub BookingsProcessStateFollowsTheClock()
        Dim dNow As Date = Date.Now
        ' Now is rounded down to a five-minute mark, so the slot from dSlot to five minutes later
        ' contains the present; for example, 14:37 gives 14:35.
        Dim dSlot As Date = dNow.Date.AddMinutes(Math.Floor(dNow.TimeOfDay.TotalMinutes / 5) * 5)
        Dim sStarted As String = Machine("washer started")
        Dim sWaiting As String = Machine("washer waiting")
        Dim sOther As String = Machine("washer other")
        ' Both machines share today's current slot. Items added ("Y") make their booking
        ' "started", and none ("N") leave it "notstarted" with StartCss.
        For Each sCode In {sStarted, sWaiting}
            Schedule(sCode, "H1", Date.Today, dSlot.ToString("HH:mm"), dSlot.AddMinutes(5).ToString("HH:mm"), 5)
        Next
        Dim sItemsAdded As String = Booking(sStarted, Date.Today, dSlot.ToString("HH:mm"), dSlot.AddMinutes(5).ToString("HH:mm"), "Y")
        Dim sNoItems As String = Booking(sWaiting, Date.Today, dSlot.ToString("HH:mm"), dSlot.AddMinutes(5).ToString("HH:mm"), "N")
        ' A past booking reads "ended" with EndCSS, as does a future one already completed ("C").
        ' Only the future day's bookings carry EditEvent.
        Schedule(sOther, "H1", Date.Today.AddDays(-1), "08:00", "09:00", 30)
        Schedule(sOther, "H1", Date.Today.AddDays(1), "08:00", "09:00", 30)
        Dim sPast As String = Booking(sOther, Date.Today.AddDays(-1), "08:00", "08:30", "N")
        Dim sCompleted As String = Booking(sOther, Date.Today.AddDays(1), "08:00", "08:30", "C")
        Dim sFuture As String = Booking(sOther, Date.Today.AddDays(1), "08:30", "09:00", "N")
        Dim client As HttpClient = SignIn("H1")

        ' The empty date means today, and the two machines are sent as one comma-separated list.
        Dim sToday As String = FillMachineSchedule(client, Request("", sStarted & "," & sWaiting))("MainData")
        Dim today = Bookings(sToday)
        Dim yesterday = Bookings(FillMachineSchedule(client, Request(DayText(Date.Today.AddDays(-1)), sOther))("MainData"))
        Dim tomorrow = Bookings(FillMachineSchedule(client, Request(DayText(Date.Today.AddDays(1)), sOther))("MainData"))

        Assert.Equal("started: AppEditSlot app WCPer", today(sItemsAdded))
        Assert.Contains("Process Started", sToday)
        Assert.Equal("notstarted: StartCss AppEditSlot app WCPer", today(sNoItems))
        Assert.Equal("ended: EndCSS AppEditSlot app WCPer", yesterday(sPast))
        Assert.Equal("ended: EndCSS AppEditSlot app WCPer EditEvent", tomorrow(sCompleted))
        Assert.Equal("notstarted: AppEditSlot app WCPer EditEvent", tomorrow(sFuture))
    End Sub

    ''' <summary>
    ''' The loop runs "B" before "A" on purpose. The booking must stay "N" under "B", and only then
    ''' does "A" close it to "C". In the other order, the "C" would remain and the "B" check would
    ''' fail. Finally removes the parameter, so later tests see no setting.
    ''' </summary>
    <Fact>
    Public Sub EndedBookingIsClosedOnlyWhenTheParameterIsA()
        Dim sCode As String = Machine("washer ended")
        Dim dYesterday As Date = Date.Today.AddDays(-1)
        Schedule(sCode, "H1", dYesterday, "08:00", "09:00", 60)
        Dim sBooking As String = Booking(sCode, dYesterday, "08:00", "09:00", "N")
        Dim client As HttpClient = SignIn("H1")
        Try
            For Each sParam In {"B", "A"}
                ' The upsert relies on param_code being unique, so a rerun replaces the value
                ' instead of adding a row.
                Sql("INSERT INTO cssd_parameter VALUES ('HFH_CHANGE', @p0) ON CONFLICT (param_code) DO UPDATE SET param_value = excluded.param_value", sParam)

                ' The answer is ignored; only the call's update of the booking is checked.
                FillMachineSchedule(client, Request(DayText(dYesterday), sCode))

                Assert.Equal(If(sParam = "A", "C", "N"), Sql("SELECT csc_itemadded FROM cssd_booking WHERE csn_slno = @p0", CInt(sBooking)))
            Next
        Finally
            Sql("DELETE FROM cssd_parameter WHERE param_code = 'HFH_CHANGE'")
        End Try
    End Sub

    <Fact>
    Public Sub PagesShowDisplayCountMachinesAtATime()
        Dim sTag As String = NewCode()
        Dim sCodes As String() = {Machine("a " & sTag), Machine("b " & sTag), Machine("c " & sTag)}
        For Each sCode In sCodes
            Schedule(sCode, "H1", NextWeek, "08:00", "09:00", 30)
        Next
        Dim client As HttpClient = SignIn("H1")
        ' The machines are sent in reverse order, yet the heads come back by name, because the
        ' schedules are ordered by machine name.
        Dim paramData = Request(DayText(NextWeek), String.Join(",", sCodes.Reverse()))
        paramData("DisplayCount") = "2"

        Dim sFirst As String = FillMachineSchedule(client, paramData)("MainData")
        paramData("Page") = "1"
        Dim sSecond As String = FillMachineSchedule(client, paramData)("MainData")

        Dim heads = Function(sMain As String) Regex.Matches(sMain, "style='width:(\d+)%'><div title='(.*?)'").Cast(Of Match)().
            Select(Function(m) m.Groups(2).Value.ToLower() & " " & m.Groups(1).Value)
        ' Each head is 50% wide, which is 100 divided by DisplayCount 2. The lone machine on the
        ' second page keeps that width, and names are compared in lower case because they are
        ' shown title-cased.
        Assert.Equal({"a " & sTag.ToLower() & " 50", "b " & sTag.ToLower() & " 50"}, heads(sFirst))
        Assert.Equal({"c " & sTag.ToLower() & " 50"}, heads(sSecond))
        Assert.Contains("<input type='hidden' id='txtCurPage' value='1'/>", sSecond)
        Assert.Contains("<input type='hidden' id='txtPageCount' value='1'/>", sSecond)
    End Sub

    <Fact>
    Public Sub MachinesWithoutAScheduleAtTheHospitalAnswerNoSchedule()
        Dim sUnscheduled As String = Machine("washer idle")
        Dim sElsewhere As String = Machine("washer elsewhere")
        ' The request carries no hospital, so the page method goes by the session's H1. The H2
        ' schedule is therefore left out, and neither machine is drawn.
        Schedule(sElsewhere, "H2", NextWeek, "08:00", "09:00", 30)

        Dim result = FillMachineSchedule(SignIn("H1"), Request(DayText(NextWeek), sUnscheduled & "," & sElsewhere))

        Assert.Equal("No Schedule", result("MainData"))
        Assert.Equal("", result("RightData"))
    End Sub

    <Fact>
    Public Sub AnEmptyOrBadDateMeansToday()
        Dim sCode As String = Machine("washer today")
        Schedule(sCode, "H1", Date.Today, "08:00", "09:00", 30)
        Dim client As HttpClient = SignIn("H1")

        ' An empty date and an impossible one (there is no 31 February) both fall back to today.
        ' There, 08:00–09:00 in 30-minute slots gives two slots.
        For Each sDate In {"", "31/02/2026"}
            Dim sMain As String = FillMachineSchedule(client, Request(sDate, sCode))("MainData")

            Assert.Equal(2, Slots(sMain).Length)
            Assert.Contains("<input type='hidden' id='txtCurDate' value='" & DayText(Date.Today) & "'/>", sMain)
        Next
    End Sub

    <Fact>
    Public Sub ARequestWithoutPageFailsAndIsLogged()
        Dim sCode As String = Machine("washer failing")
        Schedule(sCode, "H1", NextWeek, "08:00", "09:00", 30)
        Dim paramData = Request(DayText(NextWeek), sCode)
        paramData.Remove("Page")
        Dim sLog As String = IO.Path.Combine(Root, "App_Data", "cssd.log")
        ' The log's length before the call is kept, so only the text appended by this request is
        ' searched.
        Dim nLogged As Long = If(IO.File.Exists(sLog), New IO.FileInfo(sLog).Length, 0)

        Dim result = FillMachineSchedule(SignIn("H1"), paramData)

        ' Without Page the method fails, and it answers the same message in both fields.
        Assert.Equal("Failed To Display Data", result("MainData"))
        Assert.Equal("Failed To Display Data", result("RightData"))
        Assert.Contains("Method : FillMachineSchedule , Exception: ", IO.File.ReadAllText(sLog).Substring(CInt(nLogged)))
    End Sub
End Class
