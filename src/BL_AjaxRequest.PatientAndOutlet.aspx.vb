Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Web
Imports Cylaza.Mediware.CAS.Core
Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Looks up the patient, builds an age text, and writes one HTML fragment. The fragment holds
    ''' the photo, number, titled name, gender with date of birth, age, mobile number, and a toolbar
    ''' carrying the visit number and date from the request. Only the first row of the lookup is
    ''' used.
    ''' </summary>
    Private Sub EMR_LoadPatientInfo(ByVal sPatientNo As String)
        Dim PatBO As New PatientBLL(), GF As GenFunction
        Dim oSettingsBLL As New SettingsBLL()
        Dim HspSettings As New HospitalSettingsDto()
        Dim ds As New DataTable()
        Dim Strui As New System.Text.StringBuilder()
        GF = New GenFunction
        Dim sAge As String = ""
        Try
            'Patient Basic Data from Registration Screen

            HspSettings = oSettingsBLL.GetHospitalSettings()
            ' The four empty strings leave the other lookup arguments blank, so the search goes by
            ' patient number alone.
            ds = PatBO.GetPatientById(sPatientNo, "", "", "", "")
            If ds.Rows.Count = 0 Then
                ' When no patient matches, nothing is written, and the caller receives an empty
                ' response rather than an error.
                Exit Sub
            End If
            ' The age joins its year, month and day parts, skipping any part that is zero. For
            ' example, 5 years, 0 months and 3 days gives "5 Years, 3 Days". A comma goes in only
            ' when some earlier part is already present.
            If ds.Rows(0)("PTN_YEARAGE") > 0 Then sAge = ds.Rows(0)("PTN_YEARAGE") & " Years"
            If ds.Rows(0)("PTN_MONTHAGE") > 0 Then
                If sAge <> "" Then sAge = sAge & ", "
                sAge = sAge & ds.Rows(0)("PTN_MONTHAGE") & " Months"
            End If
            If ds.Rows(0)("PTN_DAYAGE") > 0 Then
                If sAge <> "" Then sAge = sAge & ", "
                sAge = sAge & ds.Rows(0)("PTN_DAYAGE") & " Days"
            End If

            ' All markup is collected in Strui and written only at the end. So an exception
            ' part-way sends nothing to the client; it only leaves a log entry.
            Strui.AppendLine("<div id='divPatDG' style='width:100%;margin-bottom: 20px;'>")
            Strui.AppendLine(" <img  id='PatimgPhoto' class='LGShadow LGBorder' ")
            ' A stored photo is served from the hospital's WebImagePath plus the PatientPhoto
            ' folder, using the HTML-encoded file name. A null photo falls back to the placeholder
            ' image.
            If IsDBNull(ds.Rows(0)("PatientPhoto")) = False Then
                Strui.AppendLine("src='" & HspSettings.WebImagePath & "\PatientPhoto\" & HtmlText(ds.Rows(0)("PatientPhoto")) & "'")
            Else
                Strui.AppendLine("src='../Img/nophoto.png'")
            End If
            Strui.AppendLine("style='padding: 4px;border-color: rgb(168, 168, 168);margin-bottom: 5px;height:88px;float:left; margin-right:10px' align='middle'>")
            Strui.AppendLine("<div id='lblPatId' style='color: rgb(255, 0, 41);'>" & ds.Rows(0)("PT_NO") & "</div>")
            ' Dots are removed from the title and a single ". " is added before the name, then the
            ' whole text is proper-cased. For example, "MR." and "JOHN SMITH" give "Mr. John
            ' Smith".
            Strui.AppendLine("  <div id='lblPatName' style='font-weight: bold;color: rgb(11, 172, 248);'>" & HtmlText(StrConv(ds.Rows(0)("PTC_TITLE").ToString().Replace(".", "") + ". " & ds.Rows(0)("PTC_PTNAME"), vbProperCase)) & " </div>")

            ' The date of birth is shown as dd/MM/yyyy after the gender text. When it is null,
            ' only the gender is written.
            If Not IsDBNull(ds.Rows(0)("PTD_DOB")) Then
                Strui.AppendLine(" <div id='lblPatDOB'>" + GetGender(CStr(ds.Rows(0)("PTC_SEX"))) & ", " & GF.GetDateString(ds.Rows(0)("PTD_DOB"), "dd/MM/yyyy") & "</div>")
            Else
                Strui.AppendLine(" <div id='lblPatDOB'>" + GetGender(CStr(ds.Rows(0)("PTC_SEX"))) & "</div>")
            End If
            Strui.AppendLine(" <div id='lblPatAge'>" + sAge + "</div>")
            Strui.AppendLine("<div id='lblPatContact' style=''>" & ds.Rows(0)("PTC_MOBILE").ToString + "</div>   ")

            Strui.AppendLine(" </div>")
            ' Without a photo, the toolbar gets a 40px top margin and bottom alignment. With a
            ' photo it gets no inline style.
            If IsDBNull(ds.Rows(0)("PatientPhoto")) = False Then
                Strui.AppendLine("<div id='divPatientToolBar'>")
            Else
                Strui.AppendLine("<div id='divPatientToolBar' style='margin-top:40px;vertical-align:bottom'>")
            End If

            Strui.AppendLine(" <div style='float:right;'>")
            Strui.AppendLine("  <img src='../img/Info.png' id='btnToolInfo' class='NewButton PToolClick' title='Patient Information' />")
            Strui.AppendLine("  <img src='../img/PatientLog.png' id='btnToolPLog' class='NewButton PToolClick' title='Patient Log' />")
            ' The visit number and date are echoed from the request, HTML-encoded, into hidden
            ' inputs. A missing request value leaves the value attribute empty.
            Strui.AppendLine("<input type='hidden' id='hdnVisitNo' value='" & HttpUtility.HtmlEncode(Request("VisitSlno")) & "'/>")
            Strui.AppendLine("<input type='hidden' id='hdnVisitDate' value='" & HttpUtility.HtmlEncode(Request("VisitDate")) & "'/>")
            Strui.AppendLine(" </div>")
            Strui.AppendLine("</div>")
            Response.Write(Strui.ToString())
        Catch ex As Exception
            GF = New GenFunction
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            GF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' The search fragment matches descriptions containing the upper-cased word, with single quotes
    ''' doubled. For example, "o'neil" becomes '%O''NEIL%'. The fragment is capped at 50 rows
    ''' through ROWNUM. BL_CommonProcedure appends it after WHERE exactly as built.
    ''' </summary>
    Private Sub BL_GetCommonProcedure(ByVal sWord As String)
        Dim objBilling As New BillingBLL
        Dim ds As New DataTable
        Dim sb As New System.Text.StringBuilder
        Try
            Dim sWhere As String
            sWhere = " COMMONPROCEDUREMAST.COC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND ROWNUM <= 50 "
            ' Only a Type of "BL" in the request narrows the list to procedures of type 'B'.
            If Request("Type") = "BL" Then
                sWhere = sWhere & " AND COC_TYPE='B'"
            End If
            ds = objBilling.BL_CommonProcedure(sWhere)
            ' When nothing matches, no list is written at all, not even an empty one.
            If ds.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In ds.Rows
                ' Each item calls InsertCommonprocedure with the description and the code. Single
                ' quotes in the description are backslash-escaped so the script string stays
                ' intact. The visible text marks the search word through HighlightWord.
                sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCommonprocedure('" + dr("COC_DESC").ToString().Replace("'", "\'") & "','" & dr("CO_CODE") & "');"">" & GenFunction.HighlightWord(dr("COC_DESC").ToString(), sWord, "") & "</a></li>")
            Next
            If ds.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' The hospital, outlet, counter, outlet-wise flag and outlet are stored in session. The outlet
    ''' goes under both OUTLET and OUTLETP. Session.Add replaces any earlier value under the same
    ''' key. The function returns MHCode unchanged.
    ''' </summary>
    Private Function BL_SetMHCodeSession(ByVal MHCode As String, ByVal OutCode As String, ByVal CNRCode As String, outletwise As String, outlet As String) As String
        Session.Add("HoCode", MHCode)
        Session.Add("OutletCode", OutCode)
        Session.Add("CounterCode", CNRCode)
        Session.Add("outletwise", outletwise)
        Session.Add("OUTLET", outlet)
        Session.Add("OUTLETP", outlet)
        'Used in PTServiceDetails Common Page. For audit log table updation
        Session.Add("Billingoucode", OutCode)
        ' OpCounter is stored only when the request carries a non-empty value. Otherwise the
        ' previous session value stays. Len of a missing value is 0.
        If Len(Request("OpCounter")) > 0 Then
            Session.Add("OpCounter", Request("OpCounter"))
        End If
        BL_SetMHCodeSession = MHCode
    End Function
    ''' <summary>
    ''' Stores the hospital in session, then writes outlet options. A UserOutlet of "Y" limits them
    ''' to outlets linked to the session user; any other value lists all outlets of the hospital.
    ''' </summary>
    Sub BL_SetBLBindOutlet(ByVal MHCode As String, ByVal UserOutlet As String)
        Session.Add("HoCode", MHCode)
        Dim BillingBLL As New BillingBLL
        Dim dt As New DataTable
        Dim sb As New System.Text.StringBuilder
        If UserOutlet = "Y" Then
            dt = BillingBLL.GetUserWiseOutlets(MHCode, Session("UserCode"))
        Else
            dt = BillingBLL.GetOutlets(MHCode)
        End If
        ' The placeholder with value 0 is always written first, so an empty result still yields
        ' one option.
        sb.AppendLine("<Option value=0>--Select an outlet--</Option>")
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ' Both outlet queries alias the outlet description as BCC_DESC, so this line reads
                ' either result.
                sb.AppendLine("<Option value=" + dr("OU_CODE").ToString + ">" + dr("BCC_DESC").ToString + "</Option>")
            Next
        End If
        Response.Write(sb)
    End Sub
    Sub BL_SetBLBindCounter(ByVal MHCode As String)
        Dim BillingBLL As New BillingBLL
        Dim dt As New DataTable
        Dim sb As New System.Text.StringBuilder
        dt = BillingBLL.GetCounter(MHCode)
        sb.AppendLine("<Option value=0>--Select a counter--</Option>")
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ' Each counter option carries its BCC_OPCNCODE in a data-opcncode attribute,
                ' beside the counter code as its value.
                sb.AppendLine("<Option value=" + dr("CN_CODE").ToString + " data-opcncode='" + dr("BCC_OPCNCODE").ToString + "'>" + dr("CNC_DESC").ToString + "</Option>")
            Next
        End If
        Response.Write(sb)
    End Sub
    'OPD checking, If OPD then visit list need to show.
    Sub BL_SetBLOPD(ByVal oucode As String)
        Dim BillingBLL As New BillingBLL
        Dim dt As New DataTable
        Dim sb As New System.Text.StringBuilder
        ' The outlet is saved as Billingoucode before the lookup. So it is set even when the
        ' outlet has no row.
        Session.Item("Billingoucode") = oucode
        dt = BillingBLL.GetOPD(oucode)
        ' An unknown outlet writes an empty response.
        If dt.Rows.Count > 0 Then
            sb.AppendLine(" <tr>")
            ' The OPD cell appears only when the outlet's OPD code is not "N". Because GetOPD
            ' left-joins the OPD master, its description may be blank.
            If dt.Rows(0)("BCC_OPDCODE").ToString <> "N" Then
                sb.AppendLine(" <td width='20%'>OPD</td>")
                sb.AppendLine("<td>")
                sb.AppendLine(" <span id='DoctorContentPlaceHolder_lblopd' >" + dt.Rows(0)("OPDC_DESC").ToString + "</span>")
                sb.AppendLine("  <input id='OPDcode' type='hidden'  value=" + dt.Rows(0)("BCC_OPDCODE").ToString + " />")
                sb.AppendLine("</td>")
            End If
            sb.AppendLine("<td>")
            ' The outlet-wise flag is written in a hidden input whenever the outlet row exists,
            ' whether or not the OPD cell was shown.
            sb.AppendLine("  <input id='outletwise'  type='hidden' runat='server'  value='" + dt.Rows(0)("OUTLETWISE_ITEMS").ToString + "' />")
            sb.AppendLine("</td>")
            sb.AppendLine(" </tr>")
        End If
        Response.Write(sb)
    End Sub
    ''' <summary>
    ''' Works like EMR_LoadPatientInfo, but first normalises the entered number. It shows the name
    ''' without the title and combines gender with age on one line.
    ''' </summary>
    Private Sub BL_LoadPatientInfo(ByVal sPatientNo As String, Optional type As String = "")
        Dim PatBO As New PatientBLL(), GF As GenFunction
        Dim sex As String
        Dim oSettingsBLL As New SettingsBLL()
        Dim HspSettings As New HospitalSettingsDto()
        Dim ds As New DataTable()
        Dim Strui As New System.Text.StringBuilder()
        GF = New GenFunction
        Dim sAge As String = ""
        Try
            'Patient Basic Data from Registration Screen
            HspSettings = oSettingsBLL.GetHospitalSettings()
            ' A non-blank number is converted by PatientNumberConvert and written back into
            ' txtPatientID through script. A blank number is looked up as it is.
            If sPatientNo.Trim.Length > 0 Then
                sPatientNo = PatBO.PatientNumberConvert(sPatientNo.Trim())
                RunScript("$('#txtPatientID').val('" + sPatientNo + "');", False)
            End If

            ds = PatBO.GetPatientById(sPatientNo, "", "", "", "")
            If ds.Rows.Count = 0 Then
                Exit Sub
            End If
            If ds.Rows(0)("PTN_YEARAGE") > 0 Then sAge = ds.Rows(0)("PTN_YEARAGE") & " Years"
            If ds.Rows(0)("PTN_MONTHAGE") > 0 Then
                If sAge <> "" Then sAge = sAge & ", "
                sAge = sAge & ds.Rows(0)("PTN_MONTHAGE") & " Months"
            End If
            If ds.Rows(0)("PTN_DAYAGE") > 0 Then
                If sAge <> "" Then sAge = sAge & ", "
                sAge = sAge & ds.Rows(0)("PTN_DAYAGE") & " Days"
            End If
            Strui.AppendLine("<div id='divPatDG' style='width:100%;margin-bottom: 20px;'>")
            Strui.AppendLine(" <img  id='PatimgPhoto' class='LGShadow LGBorder' ")
            If IsDBNull(ds.Rows(0)("PatientPhoto")) = False Then
                Strui.AppendLine("src='" & HspSettings.WebImagePath & "\PatientPhoto\" & HtmlText(ds.Rows(0)("PatientPhoto")) & "'")
            Else
                Strui.AppendLine("src='../Img/nophoto.png'")
            End If
            Strui.AppendLine("style='padding: 4px;border-color: rgb(168, 168, 168);margin-bottom: 5px;height:88px;float:left; margin-right:10px' align='middle'>")
            Strui.AppendLine("<div id='lblPatId' style='color: rgb(255, 0, 41);'>" & ds.Rows(0)("PT_NO") & "</div>")
            Strui.AppendLine("  <div id='lblPatName' style='font-weight: bold;color:black;'>" & HtmlText(StrConv(ds.Rows(0)("PTC_PTNAME"), vbProperCase)) & " </div>")

            ' The sex code M, F, T or O maps to its word; any other code also gives "Other". For
            ' example, "F" with age "30 Years" shows "Female/ 30 Years".
            Dim SEX1 As Object = ds.Rows(0)("PTC_SEX")
            If SEX1 = "M" Then
                sex = "Male"
            ElseIf SEX1 = "F" Then
                sex = "Female"
            ElseIf SEX1 = "T" Then
                sex = "Transgender"
            ElseIf SEX1 = "O" Then
                sex = "Other"
            Else
                sex = "Other"
            End If
            Strui.AppendLine(" <div id='lblPatAge'>" + sex + "/ " + sAge + "</div>")
            Strui.AppendLine("<div id='lblPatContact' style=''>" & ds.Rows(0)("PTC_MOBILE").ToString + "</div>   ")


            Strui.AppendLine(" </div>")

            ' This toolbar always uses the same layout, whether or not a photo is present.
            Strui.AppendLine("<div id='divPatientToolBar'>")
            Strui.AppendLine(" <div style='float:right;'>")
            Strui.AppendLine("  <img src='../img/Info.png' id='btnToolInfo' class='NewButton PToolClick' title='Patient Information' />")
            Strui.AppendLine("  <img src='../img/PatientLog.png' id='btnToolPLog' class='NewButton PToolClick' title='Patient Log' />")
            Strui.AppendLine("<input type='hidden' id='hdnVisitNo' value='" & HttpUtility.HtmlEncode(Request("VisitSlno")) & "'/>")
            Strui.AppendLine("<input type='hidden' id='hdnVisitDate' value='" & HttpUtility.HtmlEncode(Request("VisitDate")) & "'/>")
            Strui.AppendLine(" </div>")
            Strui.AppendLine("</div>")
            Response.Write(Strui.ToString())
        Catch ex As Exception
            ' GF is created before the Try block, so the handler can log without building a new
            ' instance.
            GF.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
