Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Globalization
Imports Cylaza.Mediware.Cas.Domain
Imports System.IO
Imports Cylaza.Mediware.Cas.Core

Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page

#Region " Bill"
    ''' <summary>
    ''' Builds one SQL condition from the session scope and the optional filters, loads the matching
    ''' bills with BillingBLL.BL_DashBoard, and renders them as an HTML table followed by a summary
    ''' panel. Everything is collected in one StringBuilder and written to the response once, at the
    ''' end. The method returns nothing to its caller. Dates are read as dd/MM/yyyy through
    ''' GenFunction.ConvertToDate, which fills the ByRef date and reports whether the parse
    ''' succeeded.
    ''' </summary>
    Private Sub BL_GetSearch(FromDate As String, billno As String, ToDate As String, Optional Type As String = "I", Optional Status As String = "All", Optional ptno As String = "", Optional ptname As String = "", Optional billvalue As String = "")
        Try

            Dim oGenFun As New GenFunction
            Dim billBLL As New Cylaza.Mediware.Cas.Domain.BillingBLL
            Dim To_date As Date
            Dim From_date As Date
            Dim dtToday As Date = Date.Today
            Dim dtDBSearch As New DataTable
            Dim sb As New System.Text.StringBuilder
            Dim Condition As String = ""
            Dim iSlNo As Integer = 0
            Dim strCondition As String
            strCondition = ""
            ' The settings and hospital objects are read further down, for the patient photo path
            ' and for the number of decimal places shown in the net amount column.
            Dim SettingsBLL As New Cylaza.Mediware.Cas.Domain.SettingsBLL
            Dim objHospitalSettingsDto As New Cylaza.Mediware.Cas.Core.HospitalSettingsDto
            Dim HospitalDto As New Cylaza.Mediware.Cas.Core.HospitalDto
            Dim HospitalBLL As New Cylaza.Mediware.Cas.Domain.HospitalBLL
            Dim Criteria As New Cylaza.Mediware.Cas.Core.Criteria
            ' An empty FromDate, or one that ConvertToDate cannot parse as dd/MM/yyyy, falls back
            ' to today. The search therefore always has a start day.
            If (FromDate = "") Then
                From_date = Today
            Else
                If (oGenFun.ConvertToDate(FromDate, From_date, "dd/MM/yyyy") = False) Then
                    From_date = Today
                End If
            End If
            ' An empty or unparseable ToDate takes the start day, so by default the range is that
            ' single day.
            If (ToDate = "") Then
                To_date = From_date
            Else
                If (oGenFun.ConvertToDate(ToDate, To_date, "dd/MM/yyyy") = False) Then
                    To_date = From_date
                End If
            End If

            ' The patient number is converted by PatientNumberConvert before it is used in the
            ' filter. The converted value is the one echoed later in the hidden hdnConvertPtNo
            ' input, so the client can see the form the search actually used.
            If ptno.Trim.Length > 0 Then
                Dim objPatientBLL As Cylaza.Mediware.Cas.Domain.PatientBLL
                objPatientBLL = New Cylaza.Mediware.Cas.Domain.PatientBLL
                ptno = objPatientBLL.PatientNumberConvert(ptno.Trim)

            End If
            ' Each fragment starts with "and", so BL_DashBoard has to append the whole string
            ' after a where clause of its own. Rows are limited to the session's head office,
            ' outlet and user codes. A missing session value becomes an empty code and matches
            ' nothing that has a code.
            Condition = Condition & " and  BILLMAST.MH_CODE ='" & Session("HoCode") & "' and BILLMAST.ou_code = '" & Session("OutletCode") & "' "
            Condition = Condition & " and BILLMAST.US_CODE ='" & Session("UserCode") & "' "

            ' Both branches cover the range from 00:00:00 on the start day to 23:59:59 on the end
            ' day. The test uses the raw ToDate string, so an unparseable ToDate takes the second
            ' branch with To_date already equal to From_date, which gives the same single day.
            ' Formatting with the invariant culture keeps the "/" separator, which the dd/MM/yyyy
            ' mask in TO_DATE needs.
            If ToDate = "" Then
                Condition = Condition + " and BILLMAST.BMD_DATE between TO_DATE ('" & From_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & From_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            Else
                Condition = Condition + "and BILLMAST.BMD_DATE between TO_DATE ('" & From_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & To_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            End If
            ' A bill number that is blank or exactly "0" means no bill-number filter. Quotes are
            ' removed from the value rather than doubled.
            If billno.ToString.Trim.Length > 0 And billno.ToString <> "0" Then
                Condition = Condition & " and BILLMAST.BM_NO ='" & billno.Replace("'", "") & "'  "
            End If
            ' Doubling each quote keeps it literal inside the SQL string. For example, AB'1 is
            ' sent as AB''1.
            If ptno.ToString.Trim.Length > 0 And ptno.ToString <> "" Then
                Condition = Condition & " and BILLMAST.PT_NO ='" & ptno.Replace("'", "''") & "'  "
            End If
            ' Upper-casing both sides makes the name match case-insensitive. The % wildcards turn
            ' it into a substring match: typing " ann " gives LIKE '%ANN%'. Quotes in the name are
            ' removed.
            If ptname.ToString.Trim.Length > 0 And ptname.ToString <> "" Then
                Condition = Condition & " and upper(PTC_PTNAME) LIKE '%" & ptname.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' In Visual Basic a String compared with Nothing is also equal to "", so this guard
            ' skips both a missing and an empty billvalue. The value filters on the payment code
            ' BMC_CACR, whose letters are rendered in the bill type column below.
            If billvalue <> Nothing Then
                If billvalue.ToString.Trim.Length > 0 And billvalue.ToString <> "" Then
                    Condition = Condition & " and BILLMAST.BMC_CACR ='" & billvalue.Replace("'", "''") & "'  "
                End If
            End If


            ' This first query feeds the bill table. A second, broader query is run later for the
            ' summary panel.
            dtDBSearch = billBLL.BL_DashBoard(Condition)
            objHospitalSettingsDto = SettingsBLL.GetHospitalSettings()
            sb.AppendLine("<input type='hidden' id='hdnConvertPtNo' value='" & ptno & "'/>")

            sb.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height:100%;' >")
            sb.AppendLine("   <h1>Bill List</h1>")
            sb.AppendLine("   	<div id='DivOutPatListPending' style='Height:100%;padding:0px;padding-top:0px;box-sizing:border-box;' >")
            sb.AppendLine("    <table width='100%' border='0' cellspacing='0'  margin-top='1px' cellpadding='0' class='CommonTable' id='tblOpWaiting' style='margin-top:1px;width:100%;' >")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr>")
            sb.AppendLine("        <th align='center' style='width:1%'>Sl#</th>")
            sb.AppendLine("        <th style='width:10%'>Bill Date</th>")
            sb.AppendLine("        <th style='width:5%'>Bill#</th>")
            sb.AppendLine("        <th style='width:7%'>Bill Type</th>")
            sb.AppendLine("        <th style='width:6%'>Patient ID</th>")
            sb.AppendLine("        <th style='width:10%'>Patient Name</th>")
            sb.AppendLine("        <th style='width:7%'>Type</th>")
            sb.AppendLine("        <th style='text-align:right;width:7%'>Net Amount</th>")
            sb.AppendLine("        <th style='width:11%;padding-left:5px'>Doctor</th>")
            sb.AppendLine("        <th style='width:5%'>Status</th>")
            sb.AppendLine("        <th style='width:1%'>&nbsp;&nbsp</th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody >")

            ' Only the first hospital record returned is used. It sets decimalCount, the number of
            ' decimals shown in the net amount column. An empty result throws and lands in the
            ' Catch, so nothing at all is written to the response.
            iSlNo = 0
            HospitalDto = HospitalBLL.Retrieve(Criteria)(0)
            decimalCount = Convert.ToDecimal(HospitalDto.HospitalDecimal)
            ' iSlNo is the 1-based serial shown in the first column. It is also the row count
            ' checked after the loop to decide whether to show the empty-table row.
            For Each dr As DataRow In dtDBSearch.Rows
                iSlNo = iSlNo + 1
                sb.AppendLine("<tr>")
                sb.AppendLine("<td style=''>" & iSlNo & "</td>")

                ' The hidden inputs carry the cancel flag, the bill serial and the collection date
                ' as data- attributes, so client script can read them from the row without extra
                ' columns.
                sb.AppendLine("<td style=''>" & dr.Item("BMD_DATE") & " <input id='cancel' type='hidden'  data-cancel='" & dr.Item("BMC_CANCEL") & "' class ='noclass' />   </td>")
                sb.AppendLine("<td style=''>" & dr.Item("BM_NO") & " <input id='slno' type='hidden'  data-slno='" & dr.Item("BMC_SLNO") & "' class ='noclass' />   </td>")
                If Not IsDBNull(dr.Item("BMC_CACR")) Then
                    Dim objType As String = dr.Item("BMC_CACR").ToString
                    If objType = "O" Then
                        sb.AppendLine("<td style=''>OP Credit</td>")
                    ElseIf objType = "C" Then
                        sb.AppendLine("<td style=''>Cash Bill</td>")
                    ElseIf objType = "R" Then
                        sb.AppendLine("<td style=''>Credit Bill</td>")
                    ElseIf objType = "M" Then
                        sb.AppendLine("<td style=''>Complimentary</td>")
                    ElseIf objType = "I" Then
                        sb.AppendLine("<td style=''>Inpatient Credit</td>")
                    End If
                Else
                    sb.AppendLine("<td style=''></td>")
                End If
                sb.AppendLine("<td  style=''>" & dr.Item("PT_NO") & " <input id='colldate' type='hidden'  data-colldate='" & dr.Item("BMD_COLLDATE") & "' class ='noclass' />   </td>")
                sb.AppendLine("<td style='font-weight:bold;vertical-align:middle;width:10%' class='PInfoTd' valign='middle'>")
                ' A null photo uses the placeholder image. Otherwise the image path is
                ' WebImagePath + "/PatientPhoto/" + the file name passed through HtmlText.
                ' data-docode is emitted only in the photo branch.
                If IsDBNull(dr.Item("PATIENTPHOTO")) Then
                    sb.AppendLine("<img src='../img/nophoto.png' style='width:20px;height:auto;' id='imgPatient' class='PLink' data-ptno='" & dr.Item("PT_NO") & "'/>")
                Else
                    sb.AppendLine("<img src='" & objHospitalSettingsDto.WebImagePath & "/PatientPhoto/" & HtmlText(dr.Item("PATIENTPHOTO")) & "' style='width:20px;height:auto;' id='imgPatient' class='PLink' data-ptno='" & dr.Item("PT_NO") & "'   data-docode='" & dr.Item("DO_CODE") & "'/>")
                End If
                ' Dots are stripped from the salutation alias and a single ". " is added back, so
                ' both "Mr" and "Mr." display as "Mr. " before the name.
                sb.AppendLine("<span class='spnPatientName'>" & HtmlText(dr.Item("SAC_ALIAS").ToString.Replace(".", "")) & ". " & HtmlText(dr.Item("PTC_NAME")) & "</span></td>")
                If Not IsDBNull(dr.Item("BMC_IPOP")) Then
                    Dim objType As String = dr.Item("BMC_IPOP").ToString
                    If objType = "O" Then
                        sb.AppendLine("<td style=''>OP</td>")
                    ElseIf objType = "I" Then
                        sb.AppendLine("<td style=''>IP</td>")
                    End If
                Else
                    sb.AppendLine("<td style=''></td>")
                End If
                ' Net amount uses decimalCount decimals. With 2, the value 1234.5 shows as
                ' 1234.50, and grouping and the leading zero follow the current culture's
                ' defaults.
                sb.AppendLine("<td style='text-align:right;'>" & FormatNumber(dr.Item("BMN_NETAMT"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                sb.AppendLine("<td style='padding-left:5px'><span class='spnPatientName'>" & dr.Item("DOC_NAME") & "</span></td>")
                ' Only the flag "C" shows Cancelled. Any other value, including DBNull, which
                ' converts to "", shows Billed.
                If dr.Item("BMC_CANCEL").ToString = "C" Then
                    sb.AppendLine("<td style=''><div class='Cancelled RowLegend'>Cancelled</div></td>")
                Else
                    sb.AppendLine("<td style=''><div class='Consulted RowLegend'>Billed</div></td>")
                End If
                ' The edit image starts hidden through its inline display:none.
                sb.AppendLine("<td  class ='btnclass' style=''>  <img id='btnEdit' src='../img/Edit.png' CssClass ='btnclass' style='display:none;'  alt='' title ='Edit Bill' />")
                sb.AppendLine("</tr>")
            Next
            ' With no bills, one row spans all 11 header columns and shows the "No Bills !"
            ' message.
            If iSlNo = 0 Then
                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='11' style='text-align:center'>No Bills !</td>")
                sb.AppendLine("</tr>")

            End If
            sb.AppendLine("        </tbody></table>")
            sb.AppendLine("    </div>")

            ' The summary condition is rebuilt with only the session scope and the date range. The
            ' bill number, patient, name and payment-type filters are dropped, so the counts below
            ' cover all of this user's bills in the range, not only the rows listed above.
            Condition = ""
            Condition = Condition & " and  BILLMAST.MH_CODE ='" & Session("HoCode") & "' and BILLMAST.ou_code = '" & Session("OutletCode") & "' "
            Condition = Condition & " and BILLMAST.US_CODE ='" & Session("UserCode") & "' "

            If ToDate = "" Then
                Condition = Condition + " and BILLMAST.BMD_DATE between TO_DATE ('" & From_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & From_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            Else
                Condition = Condition + "and BILLMAST.BMD_DATE between TO_DATE ('" & From_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & To_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            End If
            dtDBSearch = billBLL.BL_DashBoard(Condition)
            Dim iCount As Integer
            Dim dtPendingRQ As New DataTable
            ' When outlet-wise is "Y", pending requests are filtered by lab outlet and limited to
            ' rows with a null pk_code. Otherwise they are filtered by head office. IIf turns a
            ' missing session code into an empty string.
            If Session("outletwise") = "Y" Then
                strCondition = strCondition & "AND patprocdreqmst.pk_code is null and LB_CODE ='" & IIf(Session("OutletCode") <> Nothing, Session("OutletCode"), "") & "'"
            Else
                strCondition = strCondition & "and PRC_MHCODE ='" & IIf(Session("HoCode") <> Nothing, Session("HoCode"), "") & "'"
            End If
            ' The pending-request window has no lower bound. It takes every request up to the end
            ' of the day captured in dtToday, whatever FromDate and ToDate are.
            strCondition = strCondition & " and PRD_DATE <= TO_DATE ('" & dtToday.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            dtPendingRQ = billBLL.RetrieveAsDt(strCondition, "all")
            sb.AppendLine("         <div id='DivRightSummary' class='LGShadow'  style=''>                  ")
            sb.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sb.AppendLine("      <!-- Summary Values and Notes -->                               ")


            ' Total Bills counts every row of the broader summary query. The per-type counts below
            ' select on BMC_CACR, so rows with a null or other code appear only in the total.
            iCount = dtDBSearch.Rows.Count
            sb.AppendLine("  <div style='height:90%;overflow:auto;'>   <div class='SummaryMain'>       ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Total Bills</div>          ")
            sb.AppendLine("     </div>")
            iCount = dtDBSearch.Select("[BMC_CACR]='C'").Count
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Cash Bills</div>           ")
            sb.AppendLine("     </div> ")

            iCount = dtDBSearch.Select("[BMC_CACR]='R'").Count
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Credit Bills</div>              ")
            sb.AppendLine("     </div>")

            iCount = dtDBSearch.Select("[BMC_CACR]='O'").Count
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>OP Credit Bills</div>        ")
            sb.AppendLine("     </div>")

            iCount = dtDBSearch.Select("[BMC_CACR]='I'").Count
            sb.AppendLine("      <div class='SummaryMain'>                                       ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div> ")
            sb.AppendLine("         <div class='SummaryNote'>IP Credit Bills</div>        ")
            sb.AppendLine("     </div>  ")

            iCount = dtDBSearch.Select("[BMC_CACR]='M'").Count
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Complimentary Bills</div>           ")
            sb.AppendLine("     </div> ")

            iCount = dtPendingRQ.Rows.Count
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Pending Request</div>           ")
            sb.AppendLine("     </div> ")
            ' The Emergency Bills count is always written as 0.
            iCount = 0
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount'>" & iCount & "</div>")
            sb.AppendLine("         <div class='SummaryNote'>Emergency Bills</div>  ")
            sb.AppendLine("     </div>")

            sb.AppendLine("     </div></div>")
            sb.AppendLine(" </div> ")
            ' This is the only write to the response. If any step above throws, the body stays
            ' empty and the error is only logged.
            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFun As New GenFunction
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")


        End Try

    End Sub
#End Region

End Class
