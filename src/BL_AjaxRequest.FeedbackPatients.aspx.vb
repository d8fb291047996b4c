' Builds an HTML fragment for a feedback screen and writes it straight to the response: a table of
' patients for one day, followed by a summary panel of feedback counts. The Type argument picks
' the list: "I" for current inpatients, "O" for outpatient visits and "D" for inpatients with a
' discharge request. Each list comes from PatientFeedBackBLL, with an SQL condition built here
' from the chosen date and, for "I" and "O", from the signed-in user's code held in Session.
' Hospital settings are read first because they supply the photo URL base and the appointment mode
' that adds a Token column. Two feedback queries then feed the summary counts, and the whole
' string is written at the end.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text

Partial Class BL_AjaxRequest

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' FromDate is expected as day/month/year text; an empty or unparsable value falls back to
    ''' today. Type "I", "O" or "D" selects the table, and any other value renders no table but
    ''' still renders the summary panel.
    ''' </summary>
    Private Sub FB_GetPatientsList(ByVal FromDate As String, ByVal Type As String)
        ' GenFunc parses the date here and writes the log entry if anything in the Try block
        ' throws.
        Dim GenFunc As New GenFunction
        Dim PatientFeedBack As New PatientFeedBackBLL
        Dim dtInPatientList As New DataTable
        Dim dtAppointmentList As New DataTable
        Dim TempStr As String
        Dim sb As New StringBuilder
        Dim Frm, ToDate As DateTime
        ' SNo numbers the rows and also tells whether any row was rendered, which decides if the
        ' empty-list message appears.
        Dim SNo As Integer = 0
        Dim status As String = ""
        Dim OpDate As String = ""
        Dim Tests As String()
        Dim objSetting As SettingsBLL
        Dim HOS As HospitalSettingsDto

        objSetting = New SettingsBLL
        HOS = New HospitalSettingsDto

        Try

            ' A successful ConvertToDate fills Frm through its ByRef argument; only a False result
            ' or an empty string leaves today in place.
            If FromDate = "" Then
                Frm = System.DateTime.Today()
            ElseIf GenFunc.ConvertToDate(FromDate, Frm, "dd/MM/yyyy") = False Then
                Frm = System.DateTime.Today()
            End If

            ' ToDate is parsed from the same FromDate text, so the range passed to the feedback
            ' queries starts and ends on the same day.
            If FromDate = "" Then
                ToDate = System.DateTime.Today()
            ElseIf GenFunc.ConvertToDate(FromDate, ToDate, "dd/MM/yyyy") = False Then
                ToDate = System.DateTime.Today()
            End If

            ' HOS must be loaded before any rows are built, because photo URLs use WebImagePath
            ' and the outpatient table reads AppointmentMode.
            HOS = objSetting.GetHospitalSettings
            Select Case Type
                Case "I"

                    ' The condition keeps admissions with discharge request status 'N' whose stay
                    ' covers the chosen day: from the admission date, truncated to the day, up to
                    ' the discharge date, or SYSDATE while there is none. It also keeps only beds
                    ' linked through PFROOMRIGHTS to employees mapped to the session user. The
                    ' date is formatted with the invariant culture so it matches the TO_DATE mask
                    ' on any server culture, and quotes in the user code are doubled.
                    dtInPatientList = PatientFeedBack.GetInPatientListFrontDesk(" AND  IPADMISS.IPC_DICREQSTATUS = 'N' AND TO_DATE ('" & (Frm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & "',  'dd/MM/yyyy') BETWEEN TRUNC(IPADMISS.IPD_DATE)   AND   NVL(IPADMISS.IPD_DISC,SYSDATE)   AND  BED.BD_CODE in(SELECT BD_CODE FROM PFROOMRIGHTS WHERE EM_CODE in (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Replace(CStr(Session("UserCode")), "'", "''") & "' ) )", "")
                    sb.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
                    ' Inside this branch Type is "I", so the IP heading is the one emitted.
                    If Type = "O" Then
                        sb.AppendLine("   <h1> <span class='SelList'>OP Patient</span>  </h1>")
                    ElseIf Type = "I" Then
                        sb.AppendLine("   <h1> <span class='SelList'>IP Patient</span>  </h1>")
                    End If

                    ' The header has 16 cells, and each row below must emit the same number of
                    ' cells in the same order, or the values land under the wrong headings.
                    sb.AppendLine("   	<div id='DivInPatListPending' style='width: 100%;'>")
                    sb.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
                    sb.AppendLine("    <thead>")
                    sb.AppendLine("      <tr>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th align='center'>Sl#</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>Patient ID</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>Patient Name</th>")
                    sb.AppendLine("        <th>Age/Gender</th>")
                    sb.AppendLine("        <th>IP No</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>BedNo</th>")
                    sb.AppendLine("        <th>Room Type</th>")
                    sb.AppendLine("        <th>Admitted Date</th>")
                    sb.AppendLine("        <th>Discharge Date</th>")
                    sb.AppendLine("        <th>Enter Feedback</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("      </tr>")
                    sb.AppendLine("     </thead>")
                    sb.AppendLine("     <tbody >")

                    SNo = 0

                    For Each drow As DataRow In dtInPatientList.Select()
                        SNo += 1
                        sb.AppendLine("<tr>")
                        ' The red left border on the checkbox sets inpatient rows apart from the
                        ' outpatient rows, whose checkbox has no border style.
                        sb.AppendLine("<td>  <input id='chkTick' class='chk' style='border-left: 3px solid #F00; !important;' type='checkbox' /></td>")
                        sb.AppendLine("<td>" & SNo & "</td>")
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td id='pt_No'>" & HtmlText(drow("pt_no")) & "</td>")
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td></td>")
                        ' A DBNull photo shows the placeholder image. Otherwise the URL is
                        ' WebImagePath plus "/PatientPhoto/" plus the encoded file name. The name
                        ' cell is opened here and closed after the name below.
                        If IsDBNull(drow("PatientPhoto")) Then
                            sb.AppendLine("<td><img src='../img/nophoto.png' class='PInfoTd' style='width:20px;' id='imgPatient'/>")
                        Else
                            sb.AppendLine("<td><img src='" & HOS.WebImagePath & "/PatientPhoto/" & HtmlText(drow("PatientPhoto")) & "' class='PInfoTd' style='width:20px;' id='imgPatient'/>")
                        End If

                        ' The count column is compared with the string "0"; any other value adds a
                        ' rounded badge showing that count next to the patient name.
                        If drow("count") = "0" Then
                            sb.AppendLine(HtmlText(drow("PatientName")) & "</td>")
                        Else
                            sb.AppendLine(HtmlText(drow("PatientName")) & "&nbsp;<span class='UserName' style='border-radius:10px 10px 10px 10px;vertical-align: super;padding-right: 10px;margin-left:10px'>" & HtmlText(drow("count")) & "</span></td>")
                        End If
                        ' The age text adds a year, month and day part, each only when its column
                        ' is not null and is above zero. For example year 0, month 5 and day 12
                        ' give "5M 12D", and if all three are zero or null the cell shows only " /
                        ' " and the sex.
                        TempStr = ""
                        If Not IsDBNull(drow("PTN_YEARAGE")) Then
                            If (drow("PTN_YEARAGE")) > 0 Then
                                TempStr = "<span style='color:orangered;'>" & drow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If

                        If Not IsDBNull(drow("PTN_MONTHAGE")) Then
                            If (drow("PTN_MONTHAGE")) > 0 Then
                                TempStr = TempStr & "<span style='color:orangered;'>" & drow("PTN_MONTHAGE") & "</span>" & "M "
                            End If
                        End If

                        If Not IsDBNull(drow("PTN_DAYAGE")) Then
                            If (drow("PTN_DAYAGE")) > 0 Then
                                TempStr = TempStr & "<span style='color:orangered;'>" & drow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        ' The inpatient list shows PTC_SEX as stored, while the outpatient and
                        ' discharge lists pass it through GetGender first.
                        sb.AppendLine("<td>" & TempStr & " / " & HtmlText(drow("PTC_SEX")) & "</td>")

                        sb.AppendLine("<td id='ip_No'>" & HtmlText(drow("IP_NO")) & "</td>")

                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td>" & HtmlText(drow("BedNo")) & "</td>")
                        sb.AppendLine("<td>" & HtmlText(drow("RoomType")) & "</td>")
                        sb.AppendLine("<td id='admit_Date'>" & HtmlText(drow("AdmitDate")) & "</td>")
                        sb.AppendLine("<td >" & HtmlText(drow("DiscDate")) & "</td>")

                        ' status collects HTML-encoded data attributes (patient number, IP number,
                        ' admission date) that are placed on the hidden cancel image in the last
                        ' cell of the row.
                        status = ""
                        status = status & "data-ptno='" & HtmlText(drow("pt_no")) & "' "
                        status = status & "data-ipno='" & HtmlText(drow("IP_NO")) & "' "
                        status = status & "data-adDate='" & HtmlText(drow("AdmitDate")) & "' "

                        ' The Feedback Entry button carries no data attributes of its own; the
                        ' row's identifying values sit on the cancel image in the next cell and in
                        ' the cells with ids pt_No, ip_No and admit_Date.
                        sb.AppendLine("<td ><input type='button' style='font-weight: normal; '  class='Attach NewButton'   id='Attach' value='Feedback Entry' /></td>")
                        sb.AppendLine("<td  ><img src='../Img/Clear.png' style='display:none' class='PLink' " + (status) + " title='Cancel Patient Feedback'></td>")

                        status = ""
                        sb.AppendLine("</tr>")
                    Next

                    ' When no rows were rendered, one message row spanning 19 columns fills the
                    ' table body.
                    If SNo = 0 Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td colspan='19' style='text-align:center'>No IP Patients !</td>")
                        sb.AppendLine("</tr>")
                    End If
                    sb.AppendLine("        </tbody></table>")
                    sb.AppendLine("    </div>")
                    sb.AppendLine(" </div>")


                Case "O"
                    ' The condition keeps visits dated on the chosen day for patients whose
                    ' OPDMASTER entry has an OPD type the session user's employees hold rights to
                    ' through PFOPDTYPERIGHTS. The date and quote handling match the inpatient
                    ' branch.
                    dtAppointmentList = PatientFeedBack.GetOutPatientList(" AND visitdetl.vsd_date = to_date('" & (Frm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & "','dd/mm/yyyy') AND PATIENT.PT_CODE in (SELECT PTC_CODE FROM OPDMASTER WHERE OPDC_CODE IN (SELECT OPDC_CODE FROM PFOPDTYPERIGHTS WHERE EM_CODE IN (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Replace(CStr(Session("UserCode")), "'", "''") & "' )))", "")
                    sb.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
                    ' Inside this branch Type is "O", so the OP heading is the one emitted.
                    If Type = "O" Then
                        sb.AppendLine("   <h1> <span class='SelList'>OP Patient</span>  </h1>")
                    ElseIf Type = "I" Then
                        sb.AppendLine("   <h1> <span class='SelList'>IP Patient</span>  </h1>")
                    End If

                    sb.AppendLine("   	<div id='DivInPatListPending' style='width: 100%;'>")
                    sb.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
                    sb.AppendLine("    <thead>")
                    sb.AppendLine("      <tr>")
                    ' The header has 13 cells, or 14 when the Token column is added, and the
                    ' empty-list row below spans 14.
                    sb.AppendLine("        <th align='center'></th>  ")
                    sb.AppendLine("        <th align='center'>Sl#</th>")
                    sb.AppendLine("        <th>&nbsp;</th>    ")
                    sb.AppendLine("        <th>Patient ID</th>")
                    sb.AppendLine("        <th>Patient Name</th>")
                    sb.AppendLine("        <th>Age/Gender</th>")
                    sb.AppendLine("        <th>Type</th>")
                    sb.AppendLine("        <th>Nationality</th>")
                    ' The Token header and the Token cell in each row both depend on the
                    ' ServicePoint appointment mode. They must change together or the columns shift.
                    If HOS.AppointmentMode = HospitalSettingsDto.AppointmentModes.ServicePoint Then
                        sb.AppendLine("        <th>Token</th>")
                    End If
                    sb.AppendLine("        <th>Consulting date</th>")
                    sb.AppendLine("        <th>Arrived Time</th>")
                    sb.AppendLine("        <th>Status</th>")
                    sb.AppendLine("        <th width='5%'>&nbsp;</th>")
                    sb.AppendLine("        <th>Enter Feedback</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("      </tr>")
                    sb.AppendLine("     </thead>")
                    sb.AppendLine("     <tbody>")

                    SNo = 0
                    ' DataTable.Select keeps only visits with status V, A, P or C, so SNo counts
                    ' just those rows and the status cell later maps each of them to a legend.
                    For Each drow As DataRow In dtAppointmentList.Select("VSC_STATUS in ('V','A','P','C')")
                        SNo += 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>  <input id='chkTick' class='chk'  type='checkbox' /></td>")
                        sb.AppendLine("<td>" & SNo & "</td>")
                        sb.AppendLine("<td>&nbsp;</td>")
                        sb.AppendLine("<td>" & HtmlText(drow("PT_NO")) & "</td>")
                        ' The name cell holds the photo, the salutation alias and the name, and it
                        ' is closed after the name or count badge.
                        sb.AppendLine("<td style='font-weight:bold;vertical-align:middle;'  valign='middle'>")
                        If IsDBNull(drow("PATIENTPHOTO")) Then
                            sb.AppendLine("<img src='../img/nophoto.png' style='width:20px;' class='PInfoTd' id='imgPatient'/>")
                        Else
                            sb.AppendLine("<img class='PInfoTd' src='" & HOS.WebImagePath & "/PatientPhoto/" & HtmlText(drow("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If


                        ' Full stops are removed from the alias and one is added back, so an alias
                        ' of "Mr." or "Mr" both render as "Mr. " before the name.
                        sb.AppendLine(HtmlText(drow("sac_alias").ToString().Replace(".", "")) & ". ")


                        If drow("count") = "0" Then
                            sb.AppendLine(HtmlText(drow("PatientName")) & "</td>")
                        Else
                            sb.AppendLine(HtmlText(drow("PatientName")) & "&nbsp;<span class='UserName' style='border-radius:10px 10px 10px 10px;vertical-align: super;padding-right: 10px;margin-left:10px'>" & HtmlText(drow("count")) & "</span></td>")
                        End If


                        ' This uses the same age rule as the inpatient list, but reads the month
                        ' and day from the MONTHAGE and DAYAGE columns instead of the PTN_ ones.
                        TempStr = ""
                        If Not IsDBNull(drow("PTN_YEARAGE")) Then
                            If (drow("PTN_YEARAGE")) > 0 Then
                                TempStr = "<span style='color:orangered;'>" & drow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If

                        If Not IsDBNull(drow("MONTHAGE")) Then
                            If (drow("MONTHAGE")) > 0 Then
                                TempStr = TempStr & "<span style='color:orangered;'>" & drow("MONTHAGE") & "</span>" & "M "
                            End If
                        End If

                        If Not IsDBNull(drow("DAYAGE")) Then
                            If (drow("DAYAGE")) > 0 Then
                                TempStr = TempStr & "<span style='color:orangered;'>" & drow("DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        ' Unlike the inpatient list, the sex value is passed through GetGender
                        ' before encoding.
                        sb.AppendLine("<td>" & TempStr & " / " & HtmlText(GetGender(drow("PTC_SEX"))) & "</td>")
                        If Not IsDBNull(drow("VSC_FIRST")) Then
                            ' A VSC_FIRST of "R" shows Old, any other non-null value shows New,
                            ' and null leaves the cell empty so the column count stays the same.
                            sb.AppendLine("<td>" & IIf(drow("VSC_FIRST") = "R", "Old", "New") & "</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If

                        sb.AppendLine("<td>" & HtmlText(drow("Nationality")) & "</td>")
                        If HOS.AppointmentMode = HospitalSettingsDto.AppointmentModes.ServicePoint Then
                            sb.AppendLine("<td>" & HtmlText(drow("vsn_token")) & "</td>")
                        End If
                        ' A null visit date still emits an empty cell so the following columns
                        ' stay aligned under their headers.
                        If Not IsDBNull(drow("VSD_DATE")) Then
                            sb.AppendLine("<td id='Cons'>" & HtmlText(drow("VSD_DATE")) & "</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If

                        sb.AppendLine("<td>" & HtmlText(drow("VISIT")) & "</td>")
                        ' V and P share the Arrived legend, A shows Pre-Consult and C shows
                        ' Consulted. The CSS class on each div matches the legend text.
                        Select Case drow("VSC_STATUS")
                            Case "V", "P"
                                sb.AppendLine("<td><div class='Arrived RowLegend'>Arrived</div></td>")
                            Case "A"
                                sb.AppendLine("<td><div class='Pre-Consult RowLegend'>Pre-Consult</div></td>")
                            Case "C"
                                sb.AppendLine("<td><div class='Consulted RowLegend'>Consulted</div></td>")
                            Case Else
                                sb.AppendLine("<td></td>")
                        End Select

                        OpDate = ""
                        ' The visit date text is split on "-" and joined with commas, trimming
                        ' every part after the first, so "a - b - c" becomes "a,b,c".
                        Tests = drow("VSD_DATE").Split("-")
                        If Tests.Length > 0 Then
                            For i = 0 To Tests.Length - 1
                                If OpDate = "" Then
                                    OpDate = Tests(i)
                                Else
                                    OpDate = OpDate & "," & Tests(i).Trim()
                                End If
                            Next
                        End If

                        status = drow("PT_NO") & ",00," & OpDate
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td style='text-align:left'><input type='button' style='font-weight: normal; '  class='Attach NewButton'   id='Attach' value='Feedback Entry' /></td>")

                        status = ""
                        ' Outpatient rows set data-ipno empty and put the visit date in
                        ' data-adDate, so these attributes have the same shape as on inpatient
                        ' rows.
                        status = status & "data-ipno='' "
                        status = status & "data-ptno='" & HtmlText(drow("PT_NO")) & "' "
                        status = status & "data-adDate='" & HtmlText(drow("VSD_DATE")) & "' "

                        sb.AppendLine("<td  ><img src='../Img/Clear.png' style='display:none' class='PLink' " + (status) + " title='Cancel Patient Feedback'></td>")

                        sb.AppendLine("</tr>")
                    Next
                    ' The empty-list message spans 14 columns.
                    If SNo = 0 Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td colspan='14' style='text-align:center'>No Patient Waiting for Visit !</td>")
                        sb.AppendLine("</tr>")
                    End If
                    sb.AppendLine("        </tbody></table>")
                    sb.AppendLine("    </div>")
                    sb.AppendLine(" </div>")
                Case "D"
                    ' The condition keeps admissions with discharge request status 'Y' that have a
                    ' DISREQUESTDETL entry whose request date, truncated to the day, equals the
                    ' chosen day.
                    dtInPatientList = PatientFeedBack.GetInPatientListFrontDesk(" AND  IPADMISS.IPC_DICREQSTATUS ='Y' AND IPADMISS.IP_NO in (SELECT IP_NO FROM DISREQUESTDETL WHERE TRUNC(DISREQUESTDETL.REQ_DATE) =TO_DATE ('" & (Frm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & "',  'dd/MM/yyyy')) ", "")
                    ' This branch uses its own container and table ids (DivDashBoardOP,
                    ' tblPatientList) and a fixed height, unlike the other two lists.
                    sb.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")
                    sb.AppendLine("   <h1>Discharge Requested IP Patients List</h1>")
                    sb.AppendLine("   	<div id='DivOutPatListPending' style='height:85%'>")
                    sb.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblPatientList' >")
                    sb.AppendLine("    <thead>")
                    sb.AppendLine("      <tr>")
                    ' The header has 15 cells, starting with a "$" column, and the empty-list row
                    ' below spans 16.
                    sb.AppendLine("        <th>$</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th align='center'>Sl#</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>Patient ID</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>Patient Name</th>")
                    sb.AppendLine("        <th>Age/Gender</th>")
                    sb.AppendLine("        <th>IP No</th>")
                    sb.AppendLine("        <th>&nbsp;</th>")
                    sb.AppendLine("        <th>BedNo</th>")
                    sb.AppendLine("        <th>Room Type</th>")
                    sb.AppendLine("        <th>Admitted Date</th>")
                    sb.AppendLine("        <th width='5%'>&nbsp;</th>")
                    sb.AppendLine("      </tr>")
                    sb.AppendLine("     </thead>")
                    sb.AppendLine("     <tbody >")

                    SNo = 0
                    For Each drow As DataRow In dtInPatientList.Select()
                        SNo += 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td>  <input id='chkTick' class='chk' type='checkbox' /></td>")
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td>" & SNo & "</td>")
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td>" & HtmlText(drow("pt_no")) & "</td>")
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle' width:10%>")
                        If IsDBNull(drow("PatientPhoto")) Then
                            sb.AppendLine("<td><img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            sb.AppendLine("<td><img src='" & HOS.WebImagePath & "/PatientPhoto/" & HtmlText(drow("PatientPhoto")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If

                        ' The patient name is written as plain encoded text; this list shows no
                        ' count badge.
                        sb.AppendLine(HtmlText(drow("PatientName")) & "</td>")
                        TempStr = ""
                        If Not IsDBNull(drow("PTN_YEARAGE")) Then
                            If (drow("PTN_YEARAGE")) > 0 Then
                                TempStr = "<span style='color:orangered;'>" & drow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If

                        If Not IsDBNull(drow("PTN_MONTHAGE")) Then
                            If (drow("PTN_MONTHAGE")) > 0 Then
                                TempStr = TempStr & "<span style='color:orangered;'>" & drow("PTN_MONTHAGE") & "</span>" & "M "
                            End If
                        End If

                        If Not IsDBNull(drow("PTN_DAYAGE")) Then
                            If (drow("PTN_DAYAGE")) > 0 Then
                                TempStr = TempStr & "<span style='color:orangered;'>" & drow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If

                        ' Age uses the PTN_ columns with the same rule as above, and sex goes
                        ' through GetGender as in the outpatient list.
                        sb.AppendLine("<td>" & TempStr & " / " & HtmlText(GetGender(drow("PTC_SEX"))) & "</td>")
                        sb.AppendLine("<td>" & HtmlText(drow("IP_NO")) & "</td>")
                        sb.AppendLine("<td></td>")
                        sb.AppendLine("<td>" & HtmlText(drow("BedNo")) & "</td>")
                        sb.AppendLine("<td>" & HtmlText(drow("RoomType")) & "</td>")
                        sb.AppendLine("<td>" & HtmlText(drow("AdmitDate")) & "</td>")

                        status = ""
                        sb.AppendLine("<td></td>")
                        OpDate = ""
                        status = status & "data-ptno='" & drow("PT_NO") & "' "

                        status = ""

                        sb.AppendLine("</tr>")
                    Next
                    ' The empty-list message spans 16 columns.
                    If SNo = 0 Then
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td colspan='16' style='text-align:center'>No IP Patients !</td>")
                        sb.AppendLine("</tr>")
                    End If
                    sb.AppendLine("        </tbody></table>")
                    sb.AppendLine("    </div>")
                    sb.AppendLine(" </div>")
            End Select


            ' Count adds up the five category figures below to give the total shown last.
            Dim Count As Integer = 0
            Dim Fbstr As String = ""
            Dim dtAllfeedbacks As New DataTable
            Dim dtDateFilterfeedback As New DataTable
            ' Both queries use the session user, the one-day range and the same Type. The second
            ' one passes "PAll" as its fifth argument, and the figures below draw on one table or
            ' both.
            dtAllfeedbacks = PatientFeedBack.GetFeedBackList(CStr(Session("UserCode")), Frm, ToDate, Type, "", "", "", "")
            dtDateFilterfeedback = PatientFeedBack.GetFeedBackList(CStr(Session("UserCode")), Frm, ToDate, Type, "PAll", "", "", "")
            sb.AppendLine("         <div id='DivRightSummary' class='LGShadow' >                  ")
            sb.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sb.AppendLine("      <!-- Summary Values and Notes -->                               ")



            ' Each category is a SummaryMain block holding a SummaryCount div and a SummaryNote
            ' div, and the panel closes after the total.
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            'ActionStatus can be verified or unverified

            Dim Filtercnt As Integer
            'Pending Feedbacks
            Filtercnt = dtDateFilterfeedback.Select("[fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count
            ' The pending figure comes only from the PAll table: rows neither cancelled nor
            ' closed.
            Count = Count + Filtercnt
            sb.AppendLine("     	<div class='SummaryCount'>" & Filtercnt & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Pending Feedbacks</div>          ")
            sb.AppendLine("     </div>")


            'Verified  Feedbacks
            Filtercnt = dtAllfeedbacks.Select("[fb_ActionStatus]='Y' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            ' The verified figure comes from the first table: action status 'Y', neither cancelled
            ' nor closed.
            Count = Count + Filtercnt
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & Filtercnt & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Verified Feedbacks</div>        ")
            sb.AppendLine("     </div>")


            'Un Verified  Feedbacks
            Filtercnt = dtAllfeedbacks.Select("[fb_ActionStatus]='N' AND [fb_PendStatus]='N' AND [fb_CancStatus]='N' AND [fb_ClosedStatus]='N'").Count()
            ' The unverified figure comes from the first table: action status 'N', pending status
            ' 'N', neither cancelled nor closed.
            Count = Count + Filtercnt
            sb.AppendLine("      <div class='SummaryMain'>                                       ")
            sb.AppendLine("     	<div class='SummaryCount'>" & Filtercnt & "</div> ")
            sb.AppendLine("         <div class='SummaryNote'>Unverified Feedbacks</div>        ")
            sb.AppendLine("     </div>  ")

            'Cancelled Feedbacks FB_CancStatus

            Filtercnt = dtAllfeedbacks.Select("[fb_CancStatus]='Y' AND [fb_PendStatus]='N' AND [fb_ClosedStatus]='N'").Count() + dtDateFilterfeedback.Select("[fb_CancStatus]='Y' AND [fb_ClosedStatus]='N'").Count()
            ' The cancelled figure adds cancelled, not-closed rows with pending status 'N' from
            ' the first table to cancelled, not-closed rows from the PAll table.
            Count = Count + Filtercnt
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & Filtercnt & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Cancelled Feedbacks</div>           ")
            sb.AppendLine("     </div> ")

            'Closed Feedbacks
            Filtercnt = dtAllfeedbacks.Select("[fb_ClosedStatus]='Y' AND [fb_PendStatus]='N'").Count() + dtDateFilterfeedback.Select("[fb_ClosedStatus]='Y'").Count()
            ' The closed figure adds closed rows with pending status 'N' from the first table to
            ' all closed rows from the PAll table.
            Count = Count + Filtercnt
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & Filtercnt & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Closed Feedbacks</div>           ")
            sb.AppendLine("     </div> ")

            'Total Feedbacks
            Filtercnt = Count
            ' The total is the plain sum of the five figures above. For example 3 pending, 2
            ' verified, 1 unverified, 0 cancelled and 4 closed give 10.
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & Filtercnt & "</div>")
            sb.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Feedbacks</b></div>  ")
            sb.AppendLine("     </div>")

            sb.AppendLine(" </div> ")
            ' The markup is written only once it is complete, so an exception anywhere earlier
            ' writes nothing from this method.
            Response.Write(sb.ToString())
        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL, and the exception itself is passed along with them.
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
