' Builds HTML fragments for the AJAX requests of the feedback and employee lookup screens and
' writes them straight to the response. The two search methods turn a typed word into a LIKE
' filter, fetch matching rows through business-layer classes, and emit a list whose links call
' client functions with script-encoded arguments and show the word highlighted. The
' pending-feedback method settles a date range, loads rows for the session's user code and renders
' a table whose columns depend on whether Type is "O" or "I". Every database value passes through
' HtmlText or ScriptArgument before output, and each method writes only after its markup is
' complete, so a failure is logged and leaves nothing written.
Imports System.Web
Imports System.Reflection
Imports System.Linq
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data

Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Writes a clickable list of employees whose name contains the word; InsertDoctor receives the
    ''' employee's name and code.
    ''' </summary>
    Private Sub EMR_EmployeeList(ByVal sWord As String)
        Dim oHouseKeepingBLL As New HouseKeepingBLL
        Dim dtEmp As New DataTable
        Dim sbFill As New StringBuilder
        Try
            ' The word is upper-cased and its quotes doubled, so O'neil becomes the pattern
            ' '%O''NEIL%'; an empty word gives '%%'.
            Dim sWhere As String = "  AND EMPMASTER.EMC_NAME like '%" + sWord.ToUpper.Replace("'", "''") + "%'"
            dtEmp = oHouseKeepingBLL.GetEmployee("PF", "", sWhere)
            ' The list wrapper is opened and closed only when rows exist, so no match writes an
            ' empty string.
            If dtEmp.Rows.Count > 0 Then
                sbFill.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dtEmp.Rows
                ' Both the name and the search word are HTML-encoded before highlighting, so a
                ' word containing "&" still matches the encoded "&amp;" in the name.
                sbFill.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctor('" & ScriptArgument(dr("EMPNAME")) & "','" & ScriptArgument(dr("EMPCODE")) & "');"">" & GenFunction.HighlightWord(HtmlText(dr("EMPNAME")), HttpUtility.HtmlEncode(sWord)) & "</a></li>")

            Next
            If dtEmp.Rows.Count > 0 Then
                sbFill.AppendLine("</Ul>")
            End If
            ' Output is written in one call after the loop, so an exception part-way leaves the
            ' response empty.
            Response.Write(sbFill.ToString)
        Catch ex As Exception
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as the employee search, for feedback options; SelectOption receives the option
    ''' text and its PFOP_SLNO.
    ''' </summary>
    Private Sub FB_GetOptionList(ByVal sWord As String)
        Dim oPatientFeedBackBLL As New PatientFeedBackBLL()
        Dim df As New DataTable
        Dim sbFill As New StringBuilder
        Try
            ' This filter has no leading AND, so it is passed to GetOptions as a whole condition
            ' rather than an addition to one.
            Dim sWhere As String = " PFC_OPTION like '%" + sWord.ToUpper.Replace("'", "''") + "%'"
            df = oPatientFeedBackBLL.GetOptions(sWhere)
            If df.Rows.Count > 0 And Not IsNothing(df) Then
                sbFill.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In df.Rows
                sbFill.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:SelectOption('" & ScriptArgument(dr("PFC_OPTION")) & "','" & ScriptArgument(dr("PFOP_SLNO")) & "');"">" & GenFunction.HighlightWord(HtmlText(dr("PFC_OPTION")), HttpUtility.HtmlEncode(sWord)) & "</a></li>")
            Next
            If df.Rows.Count > 0 Then
                sbFill.AppendLine("</Ul>")
            End If
            Response.Write(sbFill.ToString)
        Catch ex As Exception
            Dim objGenFun As New GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the pending-feedback table for IP ("I") or OP ("O") patients in a date range, one
    ''' row per feedback with a checkbox and its serial number.
    ''' </summary>
    Private Sub FB_GetPendingFeedBacksForCancel(ByVal FromDate As String, Optional ByVal ToDate As String = "", Optional ByVal Type As String = "I", Optional ByVal PatientId As String = "", Optional ByVal Flag As String = "", Optional ByVal Mode As String = "")
        Dim GenBLL As New GenFunction
        Dim oPatientFeedBackBLL As New PatientFeedBackBLL
        Dim dtOutPatListPending As New DataTable
        Dim sbDisplay As New System.Text.StringBuilder
        Dim dtActualFillDt As DateTime
        Dim dtActualToDate As DateTime
        Dim rowCount As Integer = 0
        Dim oPatientBLL As New PatientBLL
        Dim oSettingsBLL As New SettingsBLL
        Dim oHospitalSettingsDto As New HospitalSettingsDto
        Try
            'Validate Date
            If FromDate = "" Then
                dtActualFillDt = DateTime.Today
            ElseIf Not GenBLL.ConvertToDate(FromDate, dtActualFillDt, "dd/MM/yyyy") Then
                dtActualFillDt = DateTime.Today
            End If

            ' ToDate falls back to the settled FromDate, so a valid FromDate with a blank ToDate
            ' queries that single day.
            If ToDate = "" Then
                dtActualToDate = dtActualFillDt
            ElseIf Not GenBLL.ConvertToDate(ToDate, dtActualToDate, "dd/MM/yyyy") Then
                dtActualToDate = dtActualFillDt
            End If

            ' The typed patient number is converted by PatientBLL before the query; a blank one is
            ' passed on unchanged.
            If PatientId <> "" Then PatientId = oPatientBLL.PatientNumberConvert(PatientId)


            dtOutPatListPending = oPatientFeedBackBLL.GetFeedBackList(Session("UserCode"), dtActualFillDt, dtActualToDate, Type, "PendingAll", PatientId, Flag)

            ' Hospital settings supply WebImagePath, the base of each patient photo URL.
            oHospitalSettingsDto = oSettingsBLL.GetHospitalSettings

            sbDisplay.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='height: 408px;width:100%;'>")

            ' A Type other than "O" or "I" gets no heading and none of the type-specific columns.
            If Type = "O" Then
                sbDisplay.AppendLine("   <h1>Pending <span class='SelList'>OP Patient</span> Feedbacks </h1>")
            ElseIf Type = "I" Then
                sbDisplay.AppendLine("   <h1>Pending <span class='SelList'>IP Patient</span> Feedbacks </h1>")
            End If

            sbDisplay.AppendLine("   " & vbTab & "<div id='DivOutPatListPending' style='height:362px'>")
            sbDisplay.AppendLine("    <table width='30%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting' >")
            sbDisplay.AppendLine("    <thead>")
            sbDisplay.AppendLine("      <tr>")
            sbDisplay.AppendLine("        <th align='center'>Sl#</th>")
            sbDisplay.AppendLine("        <th>Patient ID</th>")
            sbDisplay.AppendLine("        <th>Patient Name</th>")
            sbDisplay.AppendLine("        <th>Age/Gender</th>")
            sbDisplay.AppendLine("        <th>Type</th>")
            ' Header columns and row cells must change together: OP has 12 columns and IP has 14
            ' (IP No, Admitted and Discharge added, Consulting dropped), matching the colspans of
            ' the empty-table row.
            If Type = "I" Then
                sbDisplay.AppendLine("        <th>IP No</th>")
            End If
            sbDisplay.AppendLine("        <th></th>")
            sbDisplay.AppendLine("        <th>Feedback Date</th>")
            If Type = "O" Then
                sbDisplay.AppendLine("        <th>Consulting Date</th>")
            ElseIf Type = "I" Then
                sbDisplay.AppendLine("        <th>Admitted Date</th>")
                sbDisplay.AppendLine("        <th>Discharge Date</th>")
            End If
            sbDisplay.AppendLine("        <th>Status</th>")
            sbDisplay.AppendLine("        <th width='5%'>&nbsp;</th>")
            sbDisplay.AppendLine("        <th>Close</th>")
            sbDisplay.AppendLine("        <th>&nbsp;</th>")
            sbDisplay.AppendLine("      </tr>")
            sbDisplay.AppendLine("     </thead>")
            sbDisplay.AppendLine("     <tbody >")
            rowCount = 0

            ' rowCount doubles as the serial number shown in the first cell and as the
            ' empty-result test after the loop.
            For Each dr As DataRow In dtOutPatListPending.Rows
                rowCount = rowCount + 1
                sbDisplay.AppendLine("<tr>")
                sbDisplay.AppendLine("<td>" & rowCount & "</td>")
                sbDisplay.AppendLine("<td>" & HtmlText(dr("fb_PtNo")) & "</td>")
                sbDisplay.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")
                ' A null photo shows the placeholder image; otherwise the stored file name is
                ' joined to WebImagePath and /PatientPhoto/.
                If IsDBNull(dr("PATIENTPHOTO")) Then
                    sbDisplay.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                Else
                    sbDisplay.AppendLine("<img src='" & oHospitalSettingsDto.WebImagePath & "/PatientPhoto/" & HtmlText(dr("PATIENTPHOTO")) & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                End If
                ' Periods are stripped from the alias before one is appended, so "Mr." and "Mr"
                ' both print as "Mr. ".
                sbDisplay.AppendLine(HttpUtility.HtmlEncode(dr("fb_AliasName").ToString.Replace(".", "")) & ". " & HtmlText(dr("fb_PtName")) & "</td>")

                Dim strAge As String = ""

                ' Each age part is shown only when non-null and above zero, and AndAlso keeps a
                ' DBNull out of the comparison; YearAge 2, MonthAge 0, DayAge 5 gives 2Y 5D.
                If Not IsDBNull(dr("YearAge")) AndAlso dr("YearAge") > 0 Then
                    strAge = "<span style='color:orangered;'>" & dr("YearAge") & "</span>" & "Y "
                End If

                If Not IsDBNull(dr("MonthAge")) AndAlso dr("MonthAge") > 0 Then
                    strAge = strAge & "<span style='color:orangered;'>" & dr("MonthAge") & "</span>" & "M "
                End If

                If Not IsDBNull(dr("DayAge")) AndAlso dr("DayAge") > 0 Then
                    strAge = strAge & "<span style='color:orangered;'>" & dr("DayAge") & "</span>" & "D"
                End If

                sbDisplay.AppendLine("<td>" & strAge & " / " & GetGender(dr("Sex")) & "</td>")
                sbDisplay.AppendLine("<td>" & HtmlText(dr("fb_Type")) & "</td>")
                If Type = "I" Then
                    sbDisplay.AppendLine("<td>" & HtmlText(dr("fb_IpNo")) & "</td>")
                End If
                sbDisplay.AppendLine("<td></td>")
                sbDisplay.AppendLine("<td>" & HtmlText(dr("fb_editDate")) & "</td>")
                If Type = "O" Then
                    sbDisplay.AppendLine("<td>" & HtmlText(dr("consultOrDischDate")) & "</td>")
                ElseIf Type = "I" Then
                    sbDisplay.AppendLine("<td>" & HtmlText(dr("fb_AdmnDate")) & "</td>")
                    sbDisplay.AppendLine("<td>" & HtmlText(dr("fb_DiscDate")) & "</td>")
                End If
                ' A pending feedback takes priority: the action status is checked only when
                ' fb_PendStatus is not "Y".
                If dr("fb_PendStatus") = "Y" Then
                    sbDisplay.AppendLine("<td><div class='Completed RowLegend'>Feedback Pending</div></td>")
                ElseIf dr("fb_ActionStatus") = "N" Then
                    sbDisplay.AppendLine("<td><div class='Arrived RowLegend'>Action Pending</div></td>")
                End If

                sbDisplay.AppendLine("<td></td>")
                sbDisplay.AppendLine("<td>  <input id='chkTick' class='chk' type='checkbox' style='border-left: 3px solid #F00; !important' /></td>")
                ' The hidden field pairs each row's checkbox with its fb_pfbSlNo value.
                sbDisplay.AppendLine("<td>   <input type ='hidden' id='hdnPfbSlNo' value='" & HtmlText(dr("fb_pfbSlNo")) & "' /></td>")
                sbDisplay.AppendLine("</tr>")

            Next

            If rowCount = 0 Then
                sbDisplay.AppendLine("<tr>")
                ' Colspans 12 and 14 equal the header counts for OP and IP, so the message spans
                ' the whole table.
                If Type = "O" Then
                    sbDisplay.AppendLine("<td colspan='12' style='text-align:center'>No Feedbacks !</td>")
                ElseIf Type = "I" Then
                    sbDisplay.AppendLine("<td colspan='14' style='text-align:center'>No Feedbacks !</td>")
                End If

                sbDisplay.AppendLine("</tr>")

            End If
            sbDisplay.AppendLine("        </tbody></table>")
            sbDisplay.AppendLine("    </div>")
            sbDisplay.AppendLine(" </div>")

            Response.Write(sbDisplay.ToString)
        Catch ex As Exception
            GenBLL.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Null and DBNull become an empty string; anything else is converted with CStr and
    ''' HTML-encoded for use as text or attribute content.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function

    ''' <summary>
    ''' The value is first escaped for a single-quoted JavaScript string and then attribute-encoded,
    ''' because it sits inside a double-quoted onclick attribute; the browser undoes the attribute
    ''' encoding before the script runs, so the order matters.
    ''' </summary>
    Private Shared Function ScriptArgument(ByVal value As Object) As String
        Dim text As String = If(value Is Nothing OrElse IsDBNull(value), String.Empty, CStr(value))
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(text))
    End Function

    ''' <summary>
    ''' With addScriptTag True the script is wrapped in a jQuery document-ready handler rather than
    ''' a script tag; the final True argument makes ScriptManager add the tag.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If

        ' The key combines the current second with a random number, so repeated calls get distinct
        ' keys and ScriptManager does not drop a block as a duplicate.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub


End Class
