Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.Services


''' <summary>
''' Page for viewing machine schedules. On the first load it fills the machine grid. Client script
''' then calls the shared FillMachineSchedule page method, which returns the schedule HTML and the
''' summary HTML as strings for the browser to insert. The private overload of FillMachineSchedule
''' builds a doctor-keyed variant and writes it straight to the response.
''' </summary>
Public Class CSSD_CSSDHome
    Inherits System.Web.UI.Page

    Protected WithEvents txtSelectedDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents chkSelectAllMachines As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents grdMachines As System.Web.UI.WebControls.DataGrid
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel

    ''' <summary>
    ''' Page-level helper; Page_Load uses it only for the session check.
    ''' </summary>
    Dim objGenFun As New GenFunction

    ''' <summary>
    ''' All setup runs on the first request only, so the machine list is queried once per visit and
    ''' not again on each postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            objGenFun.CheckSession()
            ' The master page must contain an HtmlGenericControl with this ID. If FindControl
            ' returns Nothing, the Style access throws a NullReferenceException.
            CType(Master.FindControl("lblHospitalAddress"), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("visibility", "hidden")
            CType(Master.FindControl("lblHospitalAddress"), System.Web.UI.HtmlControls.HtmlGenericControl).Style.Add("padding", "2px")
            ' The grid is bound before the select-all box is ticked, so the box starts checked
            ' once the rows exist.
            FillMachines()
            chkSelectAllMachines.Checked = True

        End If
    End Sub

    ''' <summary>
    ''' Asks the business layer for the machine list with fixed arguments and binds the result as it
    ''' is; the grid's columns come from the page markup.
    ''' </summary>
    Private Sub FillMachines()
        Dim _CssdBll As New CssdBLL
        Dim _dt As New DataTable
        ' The empty DataTable created on the previous line is simply replaced by this result.
        _dt = _CssdBll.GetMachines("C", "")
        grdMachines.DataSource = _dt
        grdMachines.DataBind()
    End Sub

    ''' <summary>
    ''' Page method, so it is Shared and cannot reach page controls; session data is read through
    ''' HttpContext.Current instead. It expects the keys "Date" (dd/MM/yyyy; blank or unparsable
    ''' means today), "Machines", "Page" (zero-based) and "DisplayCount". The normal, no-schedule
    ''' and failure paths each return "MainData" (schedule columns) and "RightData" (summary).
    ''' </summary>
    <WebMethod()>
    Public Shared Function FillMachineSchedule(paramData As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim _clsCssdBll As New CssdBLL
        Dim _dtApp, _dtAppSlotBlocking, _dtSchedule As DataTable
        Dim _clsGeneral As New GenFunction
        _dtSchedule = New DataTable
        _dtApp = New DataTable
        _dtAppSlotBlocking = New DataTable
        Dim _stbScheduleBuilder As New System.Text.StringBuilder
        Dim _stbSummaryBuilder As New System.Text.StringBuilder
        Dim dForeach_Time As Date
        Dim drBooked(), drBlocked() As DataRow
        Dim dDate As Date
        Dim _dicResult As Dictionary(Of String, String)
        ' nSlotMultiplier is the number of slot lengths to step forward on the next iteration.
        ' Blocks, breaks and bookings set it to their span; a free slot sets it back to 1.
        Dim nSlotMultiplier, nCurrentDisplayCount, nCurrentPage, nDisplayCount As Integer
        Dim nMachineSlot As Integer = 0
        Dim nSlotCount, nSlotGridHt, nToken As Integer
        Dim nDuration As Integer = 0
        nSlotCount = 0
        nCurrentPage = 0
        nDisplayCount = 0
        Dim nMachineCount As Integer = 0
        nCurrentDisplayCount = 0
        Dim _provider As IFormatProvider
        Dim sAttributes As String = ""
        nToken = 0
        Dim sFilter As String = ""
        ' Pixel height of one slot row. A div covering k slots gets 27*k minus 14 (blocks and
        ' bookings) or minus 12 (breaks), e.g. 2 slots give 40px or 42px.
        nSlotGridHt = 27
        nSlotMultiplier = 1
        _dicResult = New Dictionary(Of String, String)
        ' The en-GB format makes Convert.ToDateTime read the built "dd/MM/yyyy HH:mm" string
        ' day-first.
        _provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat
        Dim sEvent, sHfhParam As String
        Dim dSlotEnd As Date
        Dim sSlotDateTime As String
        Dim dSlotStart As Date
        Dim dBlockToTime As Date
        Dim sBlockRemarks, sRightPanel, sAppNo As String
        Dim dSlotTime As Date
        Dim sBookedBy, sItemAdded, sBookingInfo, sProcessStatus As String
        Dim dFreeSlotTime As Date
        Try
            ' A missing "Date" key throws KeyNotFoundException, which the Catch turns into the
            ' failure text.
            If paramData("Date") = "" Then
                dDate = Date.Today
            ElseIf _clsGeneral.ConvertToDate(paramData("Date"), dDate, "dd/MM/yyyy") = False Then
                dDate = Date.Today
            End If
            ' All three tables cover the same single day and the same machine list. The schedule
            ' is also restricted by the hospital code held in the session.
            _dtSchedule = _clsCssdBll.GetScheduleForMachine(paramData("Machines"), dDate, dDate, Trim(System.Web.HttpContext.Current.Session("HoCode")))
            _dtApp = _clsCssdBll.GetAppointmentForCSSDMachine(paramData("Machines"), dDate, dDate)
            _dtAppSlotBlocking = _clsCssdBll.GetAppSlotBlockingForMachine(paramData("Machines"), dDate, dDate)
            ' Read once per call. When it is "A", rendering a past booking updates that booking in
            ' the database (see the ended branch below).
            sHfhParam = _clsCssdBll.GetParamForHFHChange()
            ' With no schedule rows the summary is not built and the right panel comes back empty.
            If _dtSchedule.Rows.Count = 0 Then
                _dicResult.Add("MainData", "No Schedule")
                _dicResult.Add("RightData", "")
                Return _dicResult
            End If
            nMachineCount = _dtSchedule.Rows.Count
            ' Implicit String-to-Integer conversions; a non-numeric value throws
            ' InvalidCastException and ends in the failure text.
            nCurrentPage = paramData("Page")
            nDisplayCount = paramData("DisplayCount")
            ' Each schedule row becomes one column. Rows are numbered from 1, and page p shows
            ' rows p*n+1 through p*n+n; with page 1 and 7 per page, rows 8 to 14 are drawn.
            For Each drSchedule As Object In _dtSchedule.Rows
                nMachineSlot = nMachineSlot + 1
                If nMachineSlot >= (nCurrentPage * nDisplayCount + 1) And nMachineSlot < (nCurrentPage * nDisplayCount + 1 + nDisplayCount) Then
                    nCurrentDisplayCount = IIf(nMachineCount < nDisplayCount, nMachineCount, nDisplayCount)
                    dForeach_Time = drSchedule("FromTime")
                    ' Column width is 100 divided by the machine count when there are fewer
                    ' machines than the page size, otherwise by the page size, truncated. For
                    ' example, 3 machines with a page size of 7 give 33%.
                    _stbScheduleBuilder.Append("<div class='divDocOuter' style='width:" & IIf(nMachineCount < nDisplayCount, Int(100 / nMachineCount), Int(100 / nDisplayCount)) & "%'>")
                    _stbScheduleBuilder.AppendLine("<div title='" & StrConv(drSchedule("MachineName"), VbStrConv.ProperCase) & "' class='DoctorHead'>" & StrConv(drSchedule("MachineName"), VbStrConv.ProperCase) & "</div>")
                    _stbScheduleBuilder.AppendLine("    <div class='DocDiv' id='DocDiv" & nMachineSlot & "'>")
                    ' Minutes divided by the slot length, assigned to an Integer so the quotient
                    ' is rounded. 09:00–12:00 with 30-minute slots gives 6, so the loop runs seven
                    ' times and the ToTime check stops the seventh. VB evaluates the For limit
                    ' once, so later changes to nSlotCount inside the loop do not change the
                    ' iteration count.
                    nDuration = DateDiff(DateInterval.Minute, drSchedule("FromTime"), drSchedule("ToTime"))
                    nSlotCount = nDuration / drSchedule("SlotDuation")
                    For nSlot As Integer = 0 To nSlotCount
                        If nSlot <> 0 Then
                            ' Steps over every slot that a previous block, break or booking
                            ' covered. After a 60-minute booking at 10:00 with 30-minute slots the
                            ' multiplier is 2, so the next start is 11:00. Because the iteration
                            ' count stays fixed, runs past ToTime are cut off by the check below.
                            dForeach_Time = dForeach_Time.AddMinutes(drSchedule("SlotDuation") * nSlotMultiplier)
                        End If
                        If dForeach_Time >= drSchedule("ToTime") Then
                            Exit For
                        End If
                        ' Running position number across all displayed columns. A multi-slot block
                        ' or break adds its span on top, so a 2-slot block at token 5 makes the
                        ' next slot token 8.
                        nToken = nToken + 1
                        ' Start and end are rebuilt from the requested date plus the time of day,
                        ' so they lie on that date whatever date part FromTime carries.
                        sSlotDateTime = String.Format("{0} {1}", Format(dDate, "dd/MM/yyyy"), dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
                        dSlotStart = Convert.ToDateTime(sSlotDateTime, _provider)
                        dSlotEnd = dSlotStart.AddMinutes(drSchedule("SlotDuation"))
                        ' Times are compared as HHmm numbers: 09:30 becomes 930. A slot counts as
                        ' blocked when the block's from value is at or before its start and its
                        ' end is at or before the block's to value, among uncancelled blocks only.
                        ' A block from 900 to 1000 therefore catches the slot 930–1000.
                        sFilter = "[EQ_CODE]='" & drSchedule("MachineCode").ToString() & "' and "
                        sFilter = sFilter & Val(dSlotStart.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                        sFilter = sFilter & Val(dSlotEnd.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " <= [ApBk_AppNTo] and "
                        sFilter &= "[BLOCK_CANCEL]='N'"
                        drBlocked = _dtAppSlotBlocking.Select(sFilter)
                        ' Only the first matching block row is used, even if several overlap the
                        ' slot.
                        If drBlocked.Count > 0 Then
                            ' The span comes from the block's own times, e.g. a 60-minute block
                            ' with 30-minute slots gives 2.
                            nDuration = DateDiff(DateInterval.Minute, drBlocked(0)("EQ_BLOCKFROMTIME"), drBlocked(0)("EQ_BLOCKTOTIME"))
                            nSlotCount = nDuration / drSchedule("SlotDuation")
                            nSlotMultiplier = nSlotCount
                            sRightPanel = ""
                            sBlockRemarks = drBlocked(0)("REMARKS").ToString()
                            sAttributes &= " data-mode='B'"
                            sAttributes = sAttributes & " data-date='" & _clsGeneral.GetDateString(dDate, "dd/MM/yyyy") & "'"
                            sAttributes = sAttributes & " data-ecod='" & drSchedule("MachineCode").ToString() & "'"
                            sAttributes = sAttributes & " data-doc='" & StrConv(drSchedule("MachineName"), VbStrConv.ProperCase) & "'"
                            sAttributes = sAttributes & " data-app='" & drBlocked(0)("EQ_BLOCK_NO").ToString() & "'"
                            sAttributes = sAttributes & " data-slot='" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "-" & drSchedule("SlotDuation").ToString() & "'"
                            sAttributes = sAttributes & " data-token='" & nToken & "'"
                            ' Single-slot cells take their height from CSS; only spans above one
                            ' get an explicit height.
                            If nSlotCount > 1 Then
                                sAttributes = sAttributes & " style='height:" & nSlotGridHt * nSlotCount - 14 & "px;'"
                            End If
                            sEvent = "appblock WCPer "
                            ' The block end time is moved onto the requested date and extended by
                            ' one slot. If that moment is now or later, the cell gets the
                            ' UnBlockEvent class.
                            If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & CDate(drBlocked(0)("EQ_BLOCKTOTIME")).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, dBlockToTime) Then
                                dBlockToTime = dBlockToTime.AddMinutes(drSchedule("SlotDuation"))
                                If dBlockToTime >= DateTime.Now Then
                                    sEvent &= " UnBlockEvent"
                                End If
                            End If
                            ' Block cell IDs combine the loop index and machine code. The remarks
                            ' are HTML-encoded before output.
                            _stbScheduleBuilder.AppendLine("<div id='Blk" & nSlot & "_" & drSchedule("MachineCode").ToString() & "' " & sAttributes & " class='" & sEvent & "'  >" & sRightPanel & "<span class='AppTime'>" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "</span> - " & System.Web.HttpUtility.HtmlEncode(StrConv(sBlockRemarks, VbStrConv.ProperCase)) & " ")
                            _stbScheduleBuilder.AppendLine("</div>")
                            If nSlotCount > 1 Then
                                nToken = nToken + nSlotCount
                            End If
                            sAttributes = ""
                        Else
                            ' Half-open range: a slot starting exactly at BreakEndTime is not a
                            ' break. A 13:00–14:00 break with 30-minute slots spans 2, raises the
                            ' token by 2 and draws a 42px cell.
                            If dForeach_Time >= drSchedule("BreakStartTime") And dForeach_Time < drSchedule("BreakEndTime") Then
                                nDuration = DateDiff(DateInterval.Minute, drSchedule("BreakStartTime"), drSchedule("BreakEndTime"))
                                nSlotCount = nDuration / drSchedule("SlotDuation")
                                nSlotMultiplier = nSlotCount
                                If nSlotCount > 1 Then
                                    nToken = nToken + nSlotCount
                                End If
                                sAttributes = ""
                                If nSlotCount > 1 Then
                                    sAttributes = " style='height:" & nSlotGridHt * nSlotCount - 12 & "px;'"
                                End If
                                _stbScheduleBuilder.AppendLine("<div class='blue WCPer' " & sAttributes & ">" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & " - Break</div>")
                            Else
                                ' Same numeric range test as for blocks, applied to the
                                ' appointment table and limited to uncancelled bookings.
                                sFilter = "[EQ_CODE]='" & drSchedule("MachineCode").ToString() & "' and "
                                sFilter = sFilter & Val(dSlotStart.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [ApBk_AppNFrom] and "
                                sFilter = sFilter & Val(dSlotEnd.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " <= [ApBk_AppNTo]  and "
                                sFilter &= " [CSC_CANCELLED]='N'"
                                drBooked = _dtApp.Select(sFilter)
                                ' A slot ending at 00:00 gives 0 here and is never drawn as
                                ' booked; it falls through to the free-slot branch.
                                If drBooked.Count > 0 And Val(dSlotEnd.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) > 0 Then
                                    sBookingInfo = ""
                                    ' The booking's own start and end set the span and the step,
                                    ' as with blocks.
                                    nDuration = DateDiff(DateInterval.Minute, drBooked(0)("CSD_STARTTIME"), drBooked(0)("CSD_ENDTIME"))
                                    nSlotCount = nDuration / drSchedule("SlotDuation")
                                    nSlotMultiplier = nSlotCount
                                    sItemAdded = "N"
                                    sBookedBy = drBooked(0)("CSC_BOOKEDBY").ToString()
                                    sAppNo = drBooked(0)("CSN_SLNO").ToString()
                                    ' The flag is normalised: "Y" and "C" are kept, and anything
                                    ' else, including blank, becomes "N".
                                    If drBooked(0)("CSC_ITEMADDED").ToString().Trim().ToUpper() = "Y" Then
                                        sItemAdded = "Y"
                                    ElseIf drBooked(0)("CSC_ITEMADDED").ToString().Trim().ToUpper() = "C" Then
                                        sItemAdded = "C"
                                    End If
                                    sProcessStatus = ""
                                    ' Branches are tested in order. Inside the slot with items
                                    ' added gives "started" and a processing icon. Inside the slot
                                    ' with none added gives StartCss. After the slot ends gives
                                    ' "ended". "C" outside those cases gives "ended", and
                                    ' everything else gives "notstarted". For a 10:00–10:30 slot
                                    ' at 10:15 with "Y", the first branch wins.
                                    If DateTime.Now >= dSlotStart And DateTime.Now <= dSlotEnd And Not sItemAdded = "C" And sItemAdded = "Y" Then
                                        sProcessStatus &= "</font> <font color='gray'> | </font> Process Started&nbsp;<img id='imgprocessstart' style='width:20px;height:20px;position:relative;margin-top:-3px;' src='../img/processing.gif' />"
                                        sAttributes = sAttributes & "data-appnmnt='" & sAppNo & "' data-itemadded='" & sItemAdded & "' data-procstat='started'"
                                        sEvent = ""
                                    ElseIf DateTime.Now >= dSlotStart And DateTime.Now <= dSlotEnd And Not sItemAdded = "C" And sItemAdded = "N" Then
                                        sAttributes = sAttributes & "data-appnmnt='" & sAppNo & "' data-itemadded='" & sItemAdded & "' data-procstat='notstarted'"
                                        sEvent = "StartCss"
                                        sProcessStatus = ""
                                    ElseIf DateTime.Now > dSlotEnd Then
                                        sAttributes = sAttributes & "data-appnmnt='" & sAppNo & "' data-itemadded='" & sItemAdded & "' data-procstat='ended'"
                                        sProcessStatus = ""
                                        ' This write happens during rendering, so each refresh of
                                        ' the grid repeats it for every past booked slot while the
                                        ' parameter is "A".
                                        If sHfhParam.Trim() = "A" AndAlso sAppNo <> "" Then
                                            _clsCssdBll.UpdateCSSDBookingAfterEndProcess(sAppNo)
                                        End If
                                        sEvent = "EndCSS"
                                    ElseIf sItemAdded = "C" Then
                                        sAttributes = sAttributes & "data-appnmnt='" & sAppNo & "' data-itemadded='" & sItemAdded & "' data-procstat='ended'"
                                        sProcessStatus = ""
                                        sEvent = "EndCSS"
                                    Else
                                        sAttributes = sAttributes & "data-appnmnt='" & sAppNo & "' data-itemadded='" & sItemAdded & "' data-procstat='notstarted'"
                                        sProcessStatus = ""
                                        sEvent = " "
                                    End If
                                    ' Explicit height for multi-slot bookings, using the same
                                    ' formula as blocks.
                                    If nSlotCount > 1 Then
                                        sAttributes = sAttributes & " style='height:" & nSlotGridHt * nSlotCount - 14 & "px;'"
                                    End If
                                    ' Booked-by text is HTML-encoded. The slot time and status
                                    ' markup go in as built.
                                    sBookingInfo = sBookingInfo & "<span style='color:navy;'  class='AppTime'> Booked By : " & System.Web.HttpUtility.HtmlEncode(StrConv(sBookedBy, VbStrConv.ProperCase)) & "<font color='gray'> | </font> <span id='tobreak'></span><font color='maroon'> Slot : " & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "<font color='green'>" & sProcessStatus & " </font>  </span> "
                                    sAttributes &= " data-mode='AS'"
                                    sAttributes = sAttributes & " data-date='" & _clsGeneral.GetDateString(dDate, "dd/MM/yyyy") & "'"
                                    sAttributes = sAttributes & " data-ecod='" & drSchedule("MachineCode").ToString() & "'"
                                    sAttributes = sAttributes & " data-doc='" & StrConv(drSchedule("MachineName"), VbStrConv.ProperCase) & "'"
                                    sAttributes = sAttributes & " data-app='" & drBooked(0)("CSN_SLNO").ToString() & "'"
                                    sAttributes = sAttributes & " data-slot='" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "-" & drSchedule("SlotDuation").ToString() & "'"
                                    sAttributes = sAttributes & " data-token='" & nToken & "'"
                                    ' The status class from the branch above is kept in front, so
                                    ' the client can tell StartCss and EndCSS cells apart from
                                    ' others.
                                    sEvent &= "    AppEditSlot app WCPer"
                                    ' "Y" only when the requested date is after today, so today's
                                    ' bookings are marked "N".
                                    If dDate.Date > DateTime.Today Then
                                        sAttributes &= "data-future ='Y'"
                                    Else
                                        sAttributes &= "data-future ='N'"
                                    End If
                                    ' EditEvent is added only when the slot start on the requested
                                    ' date is now or later.
                                    If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & dForeach_Time.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, dSlotTime) AndAlso dSlotTime >= DateTime.Now Then
                                        sEvent &= " EditEvent"
                                    End If
                                    _stbScheduleBuilder.AppendLine("<div id='AppNewSlot" & nSlot & "_" & drSchedule("MachineCode").ToString() & "' " & sAttributes & " class='" & sEvent & "'  >" & sBookingInfo & " ")
                                    _stbScheduleBuilder.AppendLine("</div>")
                                Else
                                    ' Free slot. NewEvent is added only for starts that are now or
                                    ' later, and the multiplier returns to 1 so the next cell
                                    ' follows directly.
                                    sEvent = "AppNewSlot gray WCPer"
                                    sAttributes &= " data-mode='F'"
                                    sAttributes = sAttributes & " data-date='" & _clsGeneral.GetDateString(dDate, "dd/MM/yyyy") & "'"
                                    sAttributes = sAttributes & " data-ecod='" & drSchedule("MachineCode").ToString() & "'"
                                    sAttributes = sAttributes & " data-doc='" & StrConv(drSchedule("MachineName"), VbStrConv.ProperCase) & "'"
                                    sAttributes = sAttributes & " data-slot='" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "-" & drSchedule("SlotDuation").ToString() & "'"
                                    sAttributes = sAttributes & " data-token='" & nToken & "'"
                                    If DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & dForeach_Time.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, dFreeSlotTime) AndAlso dFreeSlotTime >= DateTime.Now Then
                                        sEvent &= " NewEvent"
                                    End If
                                    _stbScheduleBuilder.AppendLine("<div id='AppNewSlot" & nSlot & "_" & drSchedule("MachineCode").ToString() & "' " & sAttributes & " class='" & sEvent & "'  >" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
                                    _stbScheduleBuilder.AppendLine("</div>")
                                    nSlotMultiplier = 1
                                End If
                            End If
                        End If
                        sAttributes = ""
                    Next
                    ' Written inside each displayed column. The page count is the last zero-based
                    ' page index: 10 machines at 7 per page gives ceiling(1.43) - 1 = 1.
                    _stbScheduleBuilder.AppendLine("<input type='hidden' id='txtCurPage' value='" & nCurrentPage & "'/>")
                    _stbScheduleBuilder.AppendLine("<input type='hidden' id='txtPageCount' value='" & Math.Ceiling(nMachineCount / nDisplayCount) - 1 & "'/>")
                    _stbScheduleBuilder.AppendLine("<input type='hidden' id='txtCurDate' value='" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'/>")
                    _stbScheduleBuilder.AppendLine(" </div>")
                    _stbScheduleBuilder.AppendLine(" </div>")
                End If
            Next
            ' The summary counts every row of the appointment table for the selected machines, not
            ' only the columns on the current page.
            _stbSummaryBuilder.AppendLine(FillAppSummary(_dtApp, dDate, dDate, paramData("Machines")))
            _dicResult.Add("MainData", _stbScheduleBuilder.ToString())
            _dicResult.Add("RightData", _stbSummaryBuilder.ToString())
            Return _dicResult
        Catch ex As Exception
            ' Logs the method name, message and requested URL, then returns the failure text under
            ' both keys.
            _clsGeneral.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _dicResult.Add("MainData", "Failed To Display Data")
            _dicResult.Add("RightData", "Failed To Display Data")
            Return _dicResult
        End Try
    End Function

    ''' <summary>
    ''' When the flag is set, the script is wrapped in a jQuery ready handler. The script element
    ''' itself always comes from the final True argument.
    ''' </summary>
    Private Sub RunScript(Script As String, Optional addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' Registered through ScriptManager, so it also reaches the browser on partial postbacks.
        ' The key joins the current second with Rnd output so that two calls in the same request
        ' get different keys; a repeated key would be ignored.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.[GetType](), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Doctor-keyed variant. Schedule rows are grouped by DocCode, appointments and blocks come
    ''' from other business classes, and the finished HTML is written straight to Response rather
    ''' than returned.
    ''' </summary>
    Private Sub FillMachineSchedule(Hospital As String, sDate As String, sMachines As String, Optional nCurrentPage As Integer = 0, Optional nDisplayCount As Integer = 7, Optional bShowScheduledDoctors As Boolean = True)
        Dim _clsGeneral As New GenFunction
        Dim _clsCssdBll As New CssdBLL
        Dim _clsAppointmentBll As New AppointmentBLL
        Dim _dtApp As New DataTable
        Dim _dtSchedule As New DataTable
        Dim _lstDoctors As New List(Of DoctorDto)
        Dim _clsDoctorBll As New DoctorBLL
        Dim _clsAppBlockBll As New AppBlockBLL
        Dim _dtAppSlotBlocking As New DataTable
        Dim _stbScheduleBuilder As New System.Text.StringBuilder
        Dim bIsDocScheduled As Boolean = False
        Dim dDate As Date
        Dim nDocSlot As Integer = 0
        Dim nDisplayCnt As Integer
        Dim nSlotSpan As Integer
        Dim nDocCount As Integer = 0
        Dim nCurrentDisplayCount As Integer = 0
        Dim nSlotGridHtKEy As Integer = 27
        Dim nBlockMinutes As Integer
        Dim nBlockedDuration As Long = 0
        Dim nBookedDuration As Long = 0
        Dim sAppointedFor As String = ""
        Dim sPrevDocCode As String = ""
        Dim _objUserRightsDto As New UserRightsDto
        Dim _clsUserProfileBll As New UserProfileBLL
        Dim objuserrights As New UserRightsDto
        Try
            nDisplayCnt = nDisplayCount
            If sDate = "" Then
                dDate = Date.Today
            ElseIf _clsGeneral.ConvertToDate(sDate, dDate, "dd/MM/yyyy") = False Then
                dDate = Date.Today
            End If

            ' The Hospital argument is overwritten with the session value, so the caller's value
            ' never reaches the queries.
            Hospital = Session("HoCode")
            _dtSchedule = _clsCssdBll.GetScheduleForMachine(sMachines, dDate, dDate, Session("HoCode"))
            _dtApp = _clsAppointmentBll.GetAppointmentAsDt(sMachines, dDate, dDate, Hospital)

            _dtAppSlotBlocking = _clsAppBlockBll.GetAppSlotBlockingForDoctor(Hospital, sMachines, dDate, dDate)

            ' With the flag set, the doctor list comes from the schedule rows; otherwise it is
            ' loaded by the supplied codes, even for doctors with nothing scheduled.
            If bShowScheduledDoctors Then
                Dim sPrevFilterCode As String = ""
                For Each dr As DataRow In _dtSchedule.Select("", "[DocCode]")
                    Dim _drDoctorDto As New DoctorDto
                    ' The Select above sorts by DocCode, so duplicate codes sit next to each other
                    ' and comparing with the previous code keeps one entry per doctor.
                    If sPrevFilterCode <> dr("DocCode") Then
                        _drDoctorDto.DoCode = dr("DocCode")
                        _drDoctorDto.DocName = dr("DocName")
                        _drDoctorDto.Speciality = dr("Speciality")
                        sPrevFilterCode = _drDoctorDto.DoCode
                        _lstDoctors.Add(_drDoctorDto)
                    End If
                Next
            Else
                Dim _drDoctorDto As New DoctorDto
                Dim _clsDrCriteria As New Criteria
                ' The comma list becomes a quoted IN list with embedded quotes doubled, e.g. A,B
                ' becomes 'A','B'.
                _clsDrCriteria.Add("DoCode", "IN", "'" + sMachines.Replace("'", "''").Replace(",", "','") + "'", "")
                _lstDoctors = _clsDoctorBll.Retrieve(_clsDrCriteria)
            End If

            nDocCount = _lstDoctors.Count


            _stbScheduleBuilder.Append("<div style='width:100%; overflow:auto'>")

            nDocSlot = 0
            For Each _DoctorDto As DoctorDto In _lstDoctors
                nDocSlot = nDocSlot + 1
                ' Same page window as the web method: rows p*n+1 through p*n+n, with n defaulting
                ' to 7.
                If nDocSlot >= (nCurrentPage * nDisplayCnt + 1) And nDocSlot < (nCurrentPage * nDisplayCnt + 1 + nDisplayCnt) Then
                    nCurrentDisplayCount = IIf(nDocCount < nDisplayCnt, nDocCount, nDisplayCnt)
                    _stbScheduleBuilder.Append("<div class='divDocOuter' style='width:" & IIf(nDocCount < nDisplayCnt, Int(100 / nDocCount), Int(100 / nDisplayCnt)) & "%'>")
                    _stbScheduleBuilder.AppendLine("<div title='Dr. " & StrConv(_DoctorDto.DocName.Trim() & " (" & _DoctorDto.Speciality.Trim(), VbStrConv.ProperCase) & ")' class='DoctorHead'>Dr. " & StrConv(_DoctorDto.DocName.Trim() & " (" & _DoctorDto.Speciality.Trim(), VbStrConv.ProperCase) & ")</div>")
                    _stbScheduleBuilder.AppendLine("    <div class='DocDiv' id='DocDiv" & nDocSlot & "'>")


                    nSlotSpan = 1
                    Dim nDocEvtSlot As Integer = 1

                    bIsDocScheduled = False
                    Dim drApp As DataRow
                    ' Each schedule row for the doctor draws its own run of slots, preceded by its
                    ' title when the title is not null.
                    For Each drApp In _dtSchedule.Select("[DocCode]='" & _DoctorDto.DoCode & "'")
                        bIsDocScheduled = True
                        Dim dForeach_Time As Date
                        dForeach_Time = drApp("fromTime")
                        If IsDBNull(drApp("ScheduleTitle")) = False Then
                            _stbScheduleBuilder.AppendLine("<div class='SchTitleDiv'>" & Trim(drApp("ScheduleTitle")) & "</div>")
                        End If
                        ' Inclusive bound, so a slot starting exactly at ToTime is still examined.
                        ' Only blocked slots produce output in this loop; other slots just advance
                        ' the time.
                        While dForeach_Time <= drApp("ToTime")
                            Dim _sFileter_blk As String = ""
                            nDocEvtSlot = nDocEvtSlot + 1
                            ' Block match uses only the slot start as an HHmm number, inclusive at
                            ' both ends of the block's range.
                            _sFileter_blk = "[AB_DoctorCode]='" & _DoctorDto.DoCode & "' and "
                            _sFileter_blk = _sFileter_blk & Val(dForeach_Time.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [AB_AppNFrom] and "
                            _sFileter_blk = _sFileter_blk & Val(dForeach_Time.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " <= [AB_AppNTo] "
                            Dim dr As DataRow() = _dtAppSlotBlocking.Select(_sFileter_blk)

                            If dr.Count > 0 Then

                                nBlockMinutes = DateDiff(DateInterval.Minute, dr(0)("AB_AppFrom"), dr(0)("AB_AppTo"))
                                ' One more than the covered slots: a 09:00–10:00 block with
                                ' 30-minute slots gives 60/30 + 1 = 3, so the time steps 90
                                ' minutes.
                                nSlotSpan = (nBlockMinutes / drApp("SlotDuation")) + 1
                                sAppointedFor = " data-date='" & drApp("datestring") & "'"
                                sAppointedFor = sAppointedFor & " data-doc='" & drApp("DocCode") & "'"
                                sAppointedFor = sAppointedFor & " data-slot='" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
                                sAppointedFor = sAppointedFor & " data-Sch='" & drApp("ScheduleCode") & "'"
                                sAppointedFor = sAppointedFor & " data-mode='B'"
                                sAppointedFor = sAppointedFor & " data-app='" & dr(0)("APBLK_NO") & "'"
                                ' The ID joins date, start time, event counter and column number,
                                ' so it differs between columns and between slots.
                                sAppointedFor = sAppointedFor & " id='divSlot" & dDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & dForeach_Time.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture) & nDocEvtSlot & nDocSlot & "'"
                                sAppointedFor = sAppointedFor & " data-token='" & nDocEvtSlot & "'"
                                If nSlotSpan > 1 Then
                                    sAppointedFor = sAppointedFor & " style='height:" & nSlotGridHtKEy * nSlotSpan - 14 & "px;'"
                                End If
                                Dim sEvent As String = "appblock WCPer "
                                ' UnBlockEvent is considered only when the rights object's Delete
                                ' flag is set. The time test matches the web method: block end
                                ' plus one slot, compared with now.
                                If objuserrights.Delete = True Then
                                    Dim _dBlockTotime As Date
                                    If (DateTime.TryParseExact(dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & CType(dr(0)("AB_AppTo"), Date).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, _dBlockTotime)) Then

                                        _dBlockTotime = _dBlockTotime.AddMinutes(drApp("SlotDuation"))
                                        If _dBlockTotime >= System.DateTime.Now() Then
                                            sEvent = sEvent & " UnBlockEvent"
                                        End If
                                    End If
                                End If


                                ' Block remarks are HTML-encoded before output.
                                _stbScheduleBuilder.AppendLine("<div " & sAppointedFor & " class='" & sEvent & "'>" & "<span class='AppTime'>" & dForeach_Time.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "</span> - " & System.Web.HttpUtility.HtmlEncode(dr(0)("AB_BlockRemarks")))
                                _stbScheduleBuilder.AppendLine("</div>")
                                ' The counter skips the extra slots the block covers, so the next
                                ' data-token continues after the span.
                                If nSlotSpan > 1 Then
                                    nDocEvtSlot = nDocEvtSlot + nSlotSpan - 1
                                End If
                                sAppointedFor = ""
                            End If
                            ' A zero span would leave dForeach_Time unchanged and the While loop
                            ' would never end, so it is forced to 1.
                            If nSlotSpan = 0 Then
                                nSlotSpan = 1
                            End If
                            dForeach_Time = dForeach_Time.AddMinutes(drApp("SlotDuation") * nSlotSpan)
                        End While

                        ' Spacer placed after every schedule row of the doctor.
                        _stbScheduleBuilder.AppendLine("<div class='WCPer' style='height:50px;float:left;'>&nbsp;</div>")

                    Next
                    ' Doctors taken from the code list may have no schedule rows; they get a "No
                    ' Schedule" panel instead of slots.
                    If bIsDocScheduled = False Then
                        _stbScheduleBuilder.AppendLine("    <div class='DocDiv' style='text-align: center;background-color: rgba(235, 235, 235, 0.62); width:100%' id='Doc01Div'>")
                        _stbScheduleBuilder.AppendLine("No Schedule")
                        _stbScheduleBuilder.AppendLine("    </div>")
                    End If
                    bIsDocScheduled = False

                    _stbScheduleBuilder.AppendLine("    </div>")
                    _stbScheduleBuilder.AppendLine("</div>")

                End If
            Next
            ' The summary and the paging inputs follow all columns inside the outer wrapper. The
            ' page count is the last zero-based page index, computed as in the web method.
            _stbScheduleBuilder.AppendLine(FillAppSummary(_dtApp, dDate, dDate, sMachines))
            _stbScheduleBuilder.AppendLine("<input type='hidden' id='txtCurPage' value='" & nCurrentPage & "'/>")
            _stbScheduleBuilder.AppendLine("<input type='hidden' id='txtPageCount' value='" & Math.Ceiling((nDocCount / nDisplayCnt)) - 1 & "'/>")
            _stbScheduleBuilder.AppendLine("<input type='hidden' id='txtCurDate' value='" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'/>")
            _stbScheduleBuilder.AppendLine("</div>")
            Response.Write(_stbScheduleBuilder.ToString())
        Catch ex As Exception
            _clsGeneral.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed to Display Machine Schedules.")
        End Try
    End Sub

    ''' <summary>
    ''' Builds three counts from one table: uncancelled ("N"), all rows, and cancelled ("Y"). Rows
    ''' with any other value appear only in Total, so 3 N, 1 Y and 1 blank give 3, 5 and 1. A count
    ''' is clickable only when it is above zero; the click calls AppointmentDetails with APP, TOT or
    ''' CAN and the date range.
    ''' </summary>
    Private Shared Function FillAppSummary(_dtApp As DataTable, dFromdate As Date, dToDate As Date, Optional MachCode As String = "") As String
        Dim nCount As Integer = 0
        Dim strbDayAppSummary As New System.Text.StringBuilder
        strbDayAppSummary.AppendLine("   <h1 class='AppStatus'>Appointment Summary</h1>")
        nCount = _dtApp.Select("[CSC_CANCELLED]='N'").Count
        Dim sFnCall As String
        sFnCall = "style='cursor:pointer;' onclick=""AppointmentDetails('APP','" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "');"""
        strbDayAppSummary.AppendLine("   <h1 class='Label'>Appointments</h1>")
        strbDayAppSummary.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sFnCall, "") & " >" & nCount & "</h1>")
        nCount = _dtApp.Select().Count
        sFnCall = "style='cursor:pointer;' onclick=""AppointmentDetails('TOT','" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "');"""
        strbDayAppSummary.AppendLine("   <h1 class='Label LGBgC'>Total</h1>")
        strbDayAppSummary.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sFnCall, "") & " >" & nCount & "</h1>")
        nCount = _dtApp.Select("[CSC_CANCELLED]='Y'").Count
        sFnCall = "style='cursor:pointer;' onclick=""AppointmentDetails('CAN','" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "');"""
        strbDayAppSummary.AppendLine("   <h1 class='Label'>Cancelled</h1>")
        strbDayAppSummary.AppendLine("   <h1 class='Values' " & IIf(nCount > 0, sFnCall, "") & " >" & nCount & "</h1>")
        ' Passes the machine code list on to the client in a hidden input.
        strbDayAppSummary.AppendLine(" <input type='hidden' id='txtSelectedDoctors' value='" & MachCode & "'>")
        ' Assigning to the function name sets the return value.
        FillAppSummary = strbDayAppSummary.ToString()
    End Function

End Class
