' Builds an HTML table of patients for feedback generation and writes it straight into the page
' response, choosing the patient list from the Type code: "I" for in-patients, "D" for in-patients
' with a discharge request, "O" for today's out-patient visits. One date, parsed from FromDate or
' falling back to today, drives the two in-patient queries, while hospital settings loaded once
' supply the photo path and the appointment mode for every branch. Each branch queries
' PatientFeedBackBLL for a DataTable, emits a fixed header, one row per record with a running
' serial number, an empty-list row when nothing matched, and then the closing tags.
Imports System.Text
Imports System.Web

Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Functionalities "

    ''' <summary>
    ''' FromDate is expected day-first, as dd/MM/yyyy; an empty or unparsable value falls back to
    ''' today. Type values other than "I", "D" or "O" match no branch, so nothing is written to the
    ''' response and no error is raised.
    ''' </summary>
    Private Sub FB_GetPatientsForFbGeneration(FromDate As String, [Type] As String)
        Dim _genFun As New GenFunction
        Dim _Date As Date
        Dim objHosSetDto As HospitalSettingsDto
        Dim objPatientFeedBackBLL As New PatientFeedBackBLL
        Dim ObjDOPPatient As New DataTable
        Dim ObjDIPPatient As New DataTable
        Dim stbHtml As New StringBuilder
        Dim ObjBSetting As Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim dRow As DataRow
        Dim viewIP As String = ""
        ' slno is both the serial number shown in each row and the empty-list test after each
        ' loop, so it is reset to zero at the start of every branch.
        Dim slno As Integer = 0
        ObjBSetting = New Cylaza.Mediware.CAS.Domain.SettingsBLL
        objHosSetDto = New HospitalSettingsDto

        Try


            ' An empty string skips parsing entirely and uses today's date, so a caller can ask
            ' for the current day by sending nothing.
            If FromDate = "" Then
                _Date = Date.Today
            Else
                ' When ConvertToDate returns False, _Date is reset to today, so a malformed date
                ' quietly shows today's list instead of failing the request.
                If _genFun.ConvertToDate(FromDate, _Date, "dd/MM/yyyy") = False Then
                    _Date = Date.Today
                End If
            End If

            ' Settings are read once, before the branch is chosen, because WebImagePath is used
            ' for photos in all three branches and AppointmentMode decides whether the out-patient
            ' table has a Token column.
            objHosSetDto = ObjBSetting.GetHospitalSettings

            ' Matching is case-sensitive string comparison on the exact codes, so "i" or "o" fall
            ' through and produce an empty response.
            Select Case [Type]
                Case "I"
                    ' The date is formatted with InvariantCulture so the "/" in the format string
                    ' stays a literal slash; under some cultures it would become that culture's
                    ' date separator and TO_DATE would fail on the dd/MM/yyyy mask. The clause
                    ' keeps admissions on or before that day that have no IPD_DISC and no
                    ' IPC_STATUS value.
                    ObjDIPPatient = objPatientFeedBackBLL.GetInPatientListFrontDesk("AND TRUNC(IPADMISS.IPD_DATE) <= TO_DATE ('" & _Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') AND IPADMISS.IPD_DISC is null AND IPADMISS.IPC_STATUS is null", "")
                    ' The header has sixteen cells; each data row below appends the same number of
                    ' td elements so the columns line up.
                    stbHtml.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")
                    stbHtml.AppendLine("   <h1>IP Patients List</h1>")
                    stbHtml.AppendLine("   " & vbTab & "<div id='DivOutPatListPending' style='height:362px'>")
                    stbHtml.AppendLine("    <table width='30%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting' >")
                    stbHtml.AppendLine("    <thead>")
                    stbHtml.AppendLine("      <tr>")
                    stbHtml.AppendLine("        <th></th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th align='center'>Sl#</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Patient ID</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Patient Name</th>")
                    stbHtml.AppendLine("        <th>Age/Gender</th>")
                    stbHtml.AppendLine("        <th>IP No</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>BedNo</th>")
                    stbHtml.AppendLine("        <th>Room Type</th>")
                    stbHtml.AppendLine("        <th>Admitted Date</th>")
                    stbHtml.AppendLine("        <th width='5%'>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Feedback count</th>")
                    stbHtml.AppendLine("      </tr>")
                    stbHtml.AppendLine("     </thead>")
                    stbHtml.AppendLine("     <tbody >")
                    slno = 0
                    ' Select() with no filter expression returns every row of the table, so all
                    ' in-patients returned by the query are listed.
                    For Each dRow In ObjDIPPatient.Select()
                        slno = slno + 1
                        stbHtml.AppendLine("<tr>")
                        ' Only this in-patient branch gives the checkbox a red left border; the
                        ' other branches use a plain checkbox with the same id and class.
                        stbHtml.AppendLine("<td>  <input id='chkTick' class='chk' style='border-left: 3px solid #F00; !important' type='checkbox' /></td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td>" & slno & "</td>")
                        stbHtml.AppendLine("<td></td>")
                        ' This branch alone puts ids pt_No, ip_No and admit_Date on the patient
                        ' ID, IP number and admission date cells. Every value from the data row is
                        ' HTML-encoded before being written.
                        stbHtml.AppendLine("<td id='pt_No'>" & HttpUtility.HtmlEncode(dRow("pt_no").ToString()) & "</td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle' width:10%>")
                        ' A DBNull photo shows the local placeholder image; otherwise the URL is
                        ' WebImagePath plus "/PatientPhoto/" plus the encoded stored file name.
                        If IsDBNull(dRow("PatientPhoto")) = True Then
                            stbHtml.AppendLine("<td><img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            stbHtml.AppendLine("<td><img src='" & objHosSetDto.WebImagePath & "/PatientPhoto/" & HttpUtility.HtmlEncode(dRow("PatientPhoto").ToString()) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        stbHtml.AppendLine(HttpUtility.HtmlEncode(dRow("PatientName").ToString()) & "</td>")
                        Dim Ageyear As String
                        Ageyear = ""
                        ' The age text is assembled from up to three parts, each added only when
                        ' it is not DBNull and greater than zero. For example year 5, month 0 and
                        ' day 3 gives "5Y 3D" with the numbers in orange-red, and all three zero
                        ' or null gives an empty string, leaving just " / " and the gender.
                        If Not (IsDBNull(dRow("PTN_YEARAGE"))) = True Then
                            If dRow("PTN_YEARAGE") > 0 Then
                                Ageyear = "<span style='color:orangered;'>" & dRow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If
                        If Not (IsDBNull(dRow("PTN_MONTHAGE"))) = True Then
                            If dRow("PTN_MONTHAGE") > 0 Then
                                Ageyear = Ageyear & "<span style='color:orangered;'>" & dRow("PTN_MONTHAGE") & "</span>" & "M "
                            End If
                        End If
                        If Not (IsDBNull(dRow("PTN_DAYAGE"))) = True Then
                            If dRow("PTN_DAYAGE") > 0 Then
                                Ageyear = Ageyear & "<span style='color:orangered;'>" & dRow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If
                        ' GetGender turns the raw PTC_SEX value into the text shown after the
                        ' slash.
                        stbHtml.AppendLine("<td>" & Ageyear & " / " & GetGender(dRow("PTC_SEX")) & "</td>")
                        stbHtml.AppendLine("<td id='ip_No'>" & HttpUtility.HtmlEncode(dRow("IP_NO").ToString()) & "</td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("BedNo").ToString()) & "</td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("RoomType").ToString()) & "</td>")
                        stbHtml.AppendLine("<td id='admit_Date'>" & HttpUtility.HtmlEncode(dRow("AdmitDate").ToString()) & "</td>")
                        viewIP = ""
                        stbHtml.AppendLine("<td></td>")
                        ' The count column is the last cell of each row and shows the value of the
                        ' row's count field as returned by the list query.
                        stbHtml.AppendLine("<td style='text-align: center;'>" & HttpUtility.HtmlEncode(dRow("count").ToString()) & "</td>")
                        viewIP = viewIP & "data-ptno='" & dRow("PTC_MOBILE") & "' "
                        viewIP = ""
                        stbHtml.AppendLine("</tr>")
                    Next

                    ' No loop iteration means slno is still zero, so a single message row is
                    ' written in place of patient rows.
                    If slno = 0 Then
                        stbHtml.AppendLine("<tr>")
                        stbHtml.AppendLine("<td colspan='12' style='text-align:center'>No IP Patients !</td>")
                        stbHtml.AppendLine("</tr>")
                    End If

                    ' The closing tags are written whether or not any rows were found, so the
                    ' fragment is always balanced at the table and container level.
                    stbHtml.AppendLine("        </tbody></table>")
                    stbHtml.AppendLine("    </div>")
                    stbHtml.AppendLine(" </div>")
                    ' The whole fragment is written in one call at the end of the branch, so an
                    ' exception earlier in the branch sends none of it.
                    Response.Write(stbHtml.ToString())
                Case "D"
                    ' Rows must have IPC_DICREQSTATUS set to 'Y' and an IP_NO with a
                    ' DISREQUESTDETL request on the chosen day; the admission date is not filtered
                    ' here, unlike the "I" branch. The same InvariantCulture date formatting
                    ' applies.
                    ObjDIPPatient = objPatientFeedBackBLL.GetInPatientListFrontDesk("AND  IPADMISS.IPC_DICREQSTATUS ='Y' AND IPADMISS.IP_NO in (SELECT IP_NO FROM DISREQUESTDETL WHERE TRUNC(DISREQUESTDETL.REQ_DATE) =TO_DATE ('" & _Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')) ", "")
                    stbHtml.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")
                    stbHtml.AppendLine("   <h1>Discharge Requested IP Patients List</h1>")
                    stbHtml.AppendLine("   " & vbTab & "<div id='DivOutPatListPending' style='height:362px'>")
                    ' Unlike the "I" table this one uses cellpadding 0 and a "$" first header
                    ' cell, but it keeps the same sixteen columns and ids.
                    stbHtml.AppendLine("    <table width='30%'  border='0' cellspacing='0' cellpadding='0' class='CommonTable' id='tblOpWaiting' >")
                    stbHtml.AppendLine("    <thead>")
                    stbHtml.AppendLine("      <tr>")
                    stbHtml.AppendLine("        <th>$</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th align='center'>Sl#</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Patient ID</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Patient Name</th>")
                    stbHtml.AppendLine("        <th>Age/Gender</th>")
                    stbHtml.AppendLine("        <th>IP No</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>BedNo</th>")
                    stbHtml.AppendLine("        <th>Room Type</th>")
                    stbHtml.AppendLine("        <th>Admitted Date</th>")
                    stbHtml.AppendLine("        <th width='5%'>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Feedback Count</th>")
                    stbHtml.AppendLine("      </tr>")
                    stbHtml.AppendLine("     </thead>")
                    stbHtml.AppendLine("     <tbody >")
                    slno = 0
                    ' Row building matches the "I" branch except that the checkbox has no red
                    ' border and the ID, IP number and admission date cells carry no ids.
                    For Each dRow In ObjDIPPatient.Select()
                        slno = slno + 1
                        stbHtml.AppendLine("<tr>")
                        stbHtml.AppendLine("<td>  <input id='chkTick' class='chk' type='checkbox' /></td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td>" & slno & "</td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("pt_no").ToString()) & "</td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle' width:10%>")
                        If IsDBNull(dRow("PatientPhoto")) = True Then
                            stbHtml.AppendLine("<td><img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            stbHtml.AppendLine("<td><img src='" & objHosSetDto.WebImagePath & "/PatientPhoto/" & HttpUtility.HtmlEncode(dRow("PatientPhoto").ToString()) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        stbHtml.AppendLine(HttpUtility.HtmlEncode(dRow("PatientName").ToString()) & "</td>")
                        Dim Ageyear As String
                        Ageyear = ""
                        ' Same year, month and day rule as the in-patient list: only non-null
                        ' positive parts are shown, in year, month, day order.
                        If Not (IsDBNull(dRow("PTN_YEARAGE"))) = True Then
                            If dRow("PTN_YEARAGE") > 0 Then
                                Ageyear = "<span style='color:orangered;'>" & dRow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If
                        If Not (IsDBNull(dRow("PTN_MONTHAGE"))) = True Then
                            If dRow("PTN_MONTHAGE") > 0 Then
                                Ageyear = Ageyear & "<span style='color:orangered;'>" & dRow("PTN_MONTHAGE") & "</span>" & "M "
                            End If
                        End If
                        If Not (IsDBNull(dRow("PTN_DAYAGE"))) = True Then
                            If dRow("PTN_DAYAGE") > 0 Then
                                Ageyear = Ageyear & "<span style='color:orangered;'>" & dRow("PTN_DAYAGE") & "</span>" & "D"
                            End If
                        End If
                        stbHtml.AppendLine("<td>" & Ageyear & " / " & GetGender(dRow("PTC_SEX")) & "</td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("IP_NO").ToString()) & "</td>")
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("BedNo").ToString()) & "</td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("RoomType").ToString()) & "</td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("AdmitDate").ToString()) & "</td>")
                        viewIP = ""
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td style='text-align: center;'>" & HttpUtility.HtmlEncode(dRow("count").ToString()) & "</td>")
                        viewIP = viewIP & "data-ptno='" & dRow("PTC_MOBILE") & "' "
                        viewIP = ""
                        stbHtml.AppendLine("</tr>")

                    Next

                    ' The empty-list row spans sixteen columns, matching this table's header.
                    If slno = 0 Then
                        stbHtml.AppendLine("<tr>")
                        stbHtml.AppendLine("<td colspan='16' style='text-align:center'>No IP Patients !</td>")
                        stbHtml.AppendLine("</tr>")
                    End If
                    stbHtml.AppendLine("        </tbody></table>")
                    stbHtml.AppendLine("    </div>")
                    stbHtml.AppendLine(" </div>")
                    Response.Write(stbHtml.ToString())
                Case "O"
                    ' This branch ignores FromDate and _Date; the visit filter uses the database's
                    ' own current date through trunc(sysdate).
                    ObjDOPPatient = objPatientFeedBackBLL.GetOutPatientList(" AND TRUNC(visitdetl.vsd_date) = trunc(sysdate)", "")
                    stbHtml.AppendLine(" <div id='DivDashBoardApp' class='LGShadow' style='height: 408px;width:100%;'>")
                    stbHtml.AppendLine("    <h1>OP Patients List</h1>")
                    stbHtml.AppendLine("        <div id='DivAppList' style='height:362px'>")
                    ' The out-patient table has its own column set, thirteen columns or fourteen
                    ' when the Token column is added below.
                    stbHtml.AppendLine("<table width='30%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting'>  ")
                    stbHtml.AppendLine("    <thead>")
                    stbHtml.AppendLine("      <tr>")
                    stbHtml.AppendLine("        <th align='center'>$</th>  ")
                    stbHtml.AppendLine("        <th align='center'>Sl#</th>")
                    stbHtml.AppendLine("        <th>&nbsp;</th>    ")
                    stbHtml.AppendLine("        <th>&nbsp;</th>    ")
                    stbHtml.AppendLine("        <th>Patient ID</th>")
                    stbHtml.AppendLine("        <th>Patient Name</th>")
                    stbHtml.AppendLine("        <th>Age/Gender</th>")
                    stbHtml.AppendLine("        <th>Type</th>")
                    stbHtml.AppendLine("        <th>Nationality</th>")
                    ' The Token header is added only in ServicePoint mode; the matching cell in
                    ' each row is guarded by the same test so headers and cells stay aligned.
                    If objHosSetDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.ServicePoint Then
                        stbHtml.AppendLine("        <th>Token</th>")
                    End If
                    stbHtml.AppendLine("        <th>Arrived Time</th>")
                    stbHtml.AppendLine("        <th>Status</th>")
                    stbHtml.AppendLine("        <th width='5%'>&nbsp;</th>")
                    stbHtml.AppendLine("        <th>Feedback Count</th>")
                    stbHtml.AppendLine("      </tr>")
                    stbHtml.AppendLine("     </thead>")
                    stbHtml.AppendLine("     <tbody>")
                    slno = 0
                    ' Only visits whose VSC_STATUS is V, A, P or C are listed, and slno counts
                    ' only those rows, so filtered-out visits do not leave gaps in the numbering.
                    For Each dRow In ObjDOPPatient.Select("VSC_STATUS in ('V','A','P','C')")
                        slno = slno + 1
                        stbHtml.AppendLine("<tr>")
                        stbHtml.AppendLine("<td>  <input id='chkTick' class='chk' type='checkbox' /></td>")
                        stbHtml.AppendLine("<td>" & slno & "</td>")
                        stbHtml.AppendLine("<td>&nbsp;</td>")
                        stbHtml.AppendLine("<td>&nbsp;</td>")
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("PT_NO").ToString()) & "</td>")
                        stbHtml.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")
                        ' Out-patient columns are upper-case PATIENTPHOTO and PATIENTNAME, and the
                        ' photo and name share one cell without the extra nested td used in the
                        ' in-patient lists.
                        If IsDBNull(dRow("PATIENTPHOTO")) = True Then
                            stbHtml.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                        Else
                            stbHtml.AppendLine("<img src='" & objHosSetDto.WebImagePath & "/PatientPhoto/" & HttpUtility.HtmlEncode(dRow("PATIENTPHOTO").ToString()) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                        End If
                        ' Dots are removed from sac_alias and a single ". " is added before the
                        ' name, so an alias of "X.Y" renders as "XY. " followed by the encoded
                        ' name, and an alias without dots just gains the ". ".
                        stbHtml.AppendLine(HttpUtility.HtmlEncode(dRow("sac_alias").ToString.Replace(".", "")) & ". " & HttpUtility.HtmlEncode(dRow("PATIENTNAME").ToString()) & "</td>")
                        Dim Ageyear As String
                        Ageyear = ""
                        ' The out-patient query supplies month and day as MONTHAGE and DAYAGE
                        ' rather than the PTN_ names used for in-patients; the year column keeps
                        ' its PTN_ name.
                        If Not (IsDBNull(dRow("PTN_YEARAGE"))) = True Then
                            If dRow("PTN_YEARAGE") > 0 Then
                                Ageyear = "<span style='color:orangered;'>" & dRow("PTN_YEARAGE") & "</span>" & "Y "
                            End If
                        End If
                        If Not (IsDBNull(dRow("MONTHAGE"))) = True Then
                            If dRow("MONTHAGE") > 0 Then
                                Ageyear = Ageyear & "<span style='color:orangered;'>" & dRow("MONTHAGE") & "</span>" & "M "
                            End If
                        End If
                        If Not (IsDBNull(dRow("DAYAGE"))) = True Then
                            If dRow("DAYAGE") > 0 Then
                                Ageyear = Ageyear & "<span style='color:orangered;'>" & dRow("DAYAGE") & "</span>" & "D"
                            End If
                        End If
                        stbHtml.AppendLine("<td>" & Ageyear & " / " & GetGender(dRow("PTC_SEX")) & "</td>")
                        ' A VSC_FIRST of "R" shows "Old" and any other non-null value shows "New";
                        ' DBNull leaves the cell empty.
                        If IsDBNull(dRow("VSC_FIRST")) = False Then
                            stbHtml.AppendLine("<td>" & IIf(dRow("VSC_FIRST") = "R", "Old", "New") & "</td>")
                        Else
                            stbHtml.AppendLine("<td></td>")
                        End If
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("Nationality").ToString()) & "</td>")
                        ' This check must stay in step with the header check above, or every later
                        ' column shifts by one.
                        If objHosSetDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.ServicePoint Then
                            stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("vsn_token").ToString()) & "</td>")
                        End If
                        stbHtml.AppendLine("<td>" & HttpUtility.HtmlEncode(dRow("VISIT").ToString()) & "</td>")
                        viewIP = ""
                        ' V and P both render as "Arrived", A as "Pre-Consult" and C as
                        ' "Consulted"; the row filter above means only these four codes reach
                        ' here, so the empty Case Else cell is a fallback.
                        Select Case dRow("VSC_STATUS")
                            Case "V", "P"
                                stbHtml.AppendLine("<td><div class='Arrived RowLegend'>Arrived</div></td>")
                            Case "A"
                                stbHtml.AppendLine("<td><div class='Pre-Consult RowLegend'>Pre-Consult</div></td>")
                            Case "C"
                                stbHtml.AppendLine("<td><div class='Consulted RowLegend'>Consulted</div></td>")
                            Case Else
                                stbHtml.AppendLine("<td></td>")
                        End Select
                        stbHtml.AppendLine("<td></td>")
                        stbHtml.AppendLine("<td style='text-align: center;'>" & HttpUtility.HtmlEncode(dRow("count").ToString()) & "</td>")
                        viewIP = "data-visitno='" & dRow("vsc_slno") & "' "
                        viewIP = viewIP & "data-ptno='" & dRow("PT_NO") & "' "
                        If IsDBNull(dRow("VSD_DATE")) = False Then
                            viewIP = viewIP & "data-visitdate='" & dRow("VSD_DATE") & "' "
                        End If
                        If IsDBNull(dRow("VSC_STATUS")) = False Then
                            viewIP = viewIP & "data-visitstatus='" & dRow("VSC_STATUS") & "'"
                        End If
                        viewIP = ""
                        stbHtml.AppendLine("</tr>")
                    Next

                    ' The no-visit message row spans fourteen columns.
                    If slno = 0 Then
                        stbHtml.AppendLine("<tr>")
                        stbHtml.AppendLine("<td colspan='14' style='text-align:center'>No Patient Waiting for Visit !</td>")
                        stbHtml.AppendLine("</tr>")
                    End If
                    stbHtml.AppendLine("        </tbody></table>")
                    stbHtml.AppendLine("    </div>")
                    stbHtml.AppendLine(" </div>")
                    ' As in the in-patient branches, the output is written only after the whole
                    ' table has been built.
                    Response.Write(stbHtml.ToString())

            End Select


        Catch ex As Exception
            ' Any failure is logged with the method name, the exception message and the raw
            ' request URL and then swallowed, so the caller gets no error and no table, since
            ' nothing has been written yet.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
