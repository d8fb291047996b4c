Imports System.Web
Imports System.Text
Imports System.Globalization
Imports Cylaza.Mediware.CAS.Domain

Partial Class BL_AjaxRequest
    Inherits System.Web.UI.Page
#Region "EMR"

    ''' <summary>
    ''' Writes the server's current date and time as two spans. The date uses the invariant pattern
    ''' "dd dddd, MMM yyyy", which gives the day number, the full weekday name, the short month name
    ''' and the year. The time is 12-hour with an AM/PM marker and a trailing space.
    ''' </summary>
    Private Sub EMR_GetDateTime()
        Dim label As String = ""
        label = "<span id='spnServerDate' class='ServerDate'>" + DateTime.Today.ToString("dd dddd, MMM yyyy", CultureInfo.InvariantCulture) & "</span>"
        label &= "<span style='margin-left:15px;' id='spnServerTime' class='ServerTime'>" + DateTime.Now.ToString("hh:mm:ss tt ", CultureInfo.InvariantCulture) & "</span> "
        Response.Write(label)
    End Sub

#End Region

    'Start Billing
    Private Sub Billing_GetCustomer(ByVal sWord As String)
        ' Writes an autocomplete list of customers whose name contains sWord, each item calling
        ' the client function InsertCustomer. No matches, or an exception, leave the response
        ' empty.
        Dim oBillingBll As New BillingBLL
        Dim otbl As New DataTable
        Dim strSql As String
        Dim StrReturn As New StringBuilder

        Try

            ' A missing CustCode request value converts to Nothing, which Visual Basic treats as
            ' equal to "". In both cases only the name filter applies. When a code is given, the
            ' name match is also limited to that customer code. Quotes are doubled so they stay
            ' inside the SQL literals.
            If CType(Request("CustCode"), String) <> "" Then
                strSql = " CUC_NAME like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND CU_CODE='" & CType(Request("CustCode"), String).Trim.Replace("'", "''") & "'"
            Else
                strSql = " CUC_NAME like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If

            otbl = oBillingBll.GetDatatableForCustomer(strSql)

            ' The list tags are written only when rows exist, so an empty body tells the client
            ' there are no suggestions.
            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
            End If

            ' When ctrlId is supplied, it is passed as the second argument of InsertCustomer. The
            ' code, GSTIN and IGST flag then move one position to the right, so the client
            ' function must handle both argument layouts. The name is URL-encoded so it can sit
            ' inside the quoted script argument.
            If CType(Request("ctrlId"), String) <> "" Then
                For Each drow As DataRow In otbl.Rows
                    ' HighlightWord marks sWord inside the displayed name. A CUC_BLACKLISTED value
                    ' of "Y" appends a Blacklisted badge after the name.
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCustomer('" + Server.UrlEncode(drow("CUC_NAME").ToString()) + "','" + ScriptArgument(Request("ctrlId")) + "','" & drow("CU_CODE") & "','" & drow("CUC_GSTIN") & "','" & drow("CUC_APPLYIGST").ToString() & "');"">" + GenFunction.HighlightWord(drow("CUC_NAME").ToString(), sWord, "") & IIf(drow("CUC_BLACKLISTED") = "Y", "<span class='Blacklisted'>Blacklisted</span>", "") & "</a></li>")
                Next
            Else
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCustomer('" + Server.UrlEncode(drow("CUC_NAME").ToString()) + "','" & drow("CU_CODE") & "','" & drow("CUC_GSTIN") & "','" & drow("CUC_APPLYIGST").ToString() & "');"">" + GenFunction.HighlightWord(drow("CUC_NAME").ToString(), sWord, "") & IIf(drow("CUC_BLACKLISTED") = "Y", "<span class='Blacklisted'>Blacklisted</span>", "") & "</a></li>")
                Next
            End If

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("</Ul>")
            End If

            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Works like the customer lookup, but for packages. paymentType is handed to
    ''' GetDatatableForPackage along with the description filter. Quotes in the description are
    ''' escaped as \' for the script string.
    ''' </summary>
    Private Sub Billing_GetPackage(ByVal sWord As String, Optional ByRef paymentType As String = "")
        Dim oBillingBll As New BillingBLL
        Dim otbl As New DataTable
        Dim strSql As String
        Dim StrReturn As New StringBuilder

        Try

            ' A PacCode request value further limits the description match to that single package
            ' code.
            If CType(Request("PacCode"), String) <> "" Then
                strSql = " PKC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND PK_CODE='" & CType(Request("PacCode"), String).Trim.Replace("'", "''") & "'"
            Else
                strSql = " PKC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If

            otbl = oBillingBll.GetDatatableForPackage(strSql, paymentType)

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
            End If

            ' When ctrlId is present, InsertPackage receives the control id between the
            ' description and the package code.
            If CType(Request("ctrlId"), String) <> "" Then
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPackage('" + drow("PKC_DESC").ToString().Replace("'", "\'") + "','" + ScriptArgument(Request("ctrlId")) + "','" & drow("PK_CODE") & "');"">" + GenFunction.HighlightWord(drow("PKC_DESC").ToString(), sWord, "") & "</a></li>")
                Next
            Else
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPackage('" + drow("PKC_DESC").ToString().Replace("'", "\'") + "','" & drow("PK_CODE") & "');"">" + GenFunction.HighlightWord(drow("PKC_DESC").ToString(), sWord, "") & "</a></li>")
                Next
            End If

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("</Ul>")
            End If

            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists patient types whose description contains sWord, each item calling InsertPatientType.
    ''' An optional PatientCode limits the list to that single type code.
    ''' </summary>
    Private Sub Billing_GetPatientType(ByVal sWord As String)
        Dim oSettingsBLL As New SettingsBLL
        Dim otbl As New DataTable
        Dim strSql As String
        Dim StrReturn As New StringBuilder

        Try

            If CType(Request("PatientCode"), String) <> "" Then
                strSql = " PTC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND PT_CODE='" & CType(Request("PatientCode"), String).Trim.Replace("'", "''") & "'"
            Else
                strSql = " PTC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If

            ' The second argument to Getpatienttype is always an empty string here.
            otbl = oSettingsBLL.Getpatienttype(strSql, "")

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
            End If

            If CType(Request("ctrlId"), String) <> "" Then
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPatientType('" + drow("PTC_DESC").ToString().Replace("'", "\'") + "','" + ScriptArgument(Request("ctrlId")) + "','" & drow("PT_CODE") & "');"">" + GenFunction.HighlightWord(drow("PTC_DESC").ToString(), sWord, "") & "</a></li>")
                Next
            Else
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPatientType('" + drow("PTC_DESC").ToString().Replace("'", "\'") + "','" & drow("PT_CODE") & "');"">" + GenFunction.HighlightWord(drow("PTC_DESC").ToString(), sWord, "") & "</a></li>")
                Next
            End If

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("</Ul>")
            End If

            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists salutations for the client function InsertSalutation, passing each alias, its code and
    ''' its Sac_Sex value.
    ''' </summary>
    Private Sub Billing_GetSalutation(ByVal sWord As String)
        Dim oSalutationBLL As New SalutationBLL
        Dim otbl As New DataTable
        Dim strSql As String
        Dim StrReturn As New StringBuilder

        Try

            If CType(Request("PatientCode"), String) <> "" Then
                strSql = " PTC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%' AND PT_CODE='" & CType(Request("PatientCode"), String).Trim & "')"
            Else
                strSql = " PTC_DESC like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If

            ' RetrieveAsDt takes no condition, so every salutation is listed. sWord only drives
            ' the highlighting.
            otbl = oSalutationBLL.RetrieveAsDt()

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
            End If

            If CType(Request("ctrlId"), String) <> "" Then
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertSalutation('" + drow("SaAlias").ToString().Replace("'", "\'") + "','" + ScriptArgument(Request("ctrlId")) + "','" & drow("SaCode") & "','" & drow("Sac_Sex") & "');"">" + GenFunction.HighlightWord(drow("SaAlias").ToString(), sWord, "") & "</a></li>")
                Next
            Else
                For Each drow As DataRow In otbl.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertSalutation('" + drow("SaAlias").ToString().Replace("'", "\'") + "','" & drow("SaCode") & "','" & drow("Sac_Sex") & "');"">" + GenFunction.HighlightWord(drow("SaAlias").ToString(), sWord, "") & "</a></li>")
                Next
            End If

            If otbl.Rows.Count > 0 Then
                StrReturn.AppendLine("</Ul>")
            End If

            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Writes the procedures of oDtDet, or when none are given those of GetProcedureList, as a list
    ''' whose items call InsertProcList.
    ''' </summary>
    Private Sub Billing_GetProcedureList(ByVal MhCode As String, ByVal OuCode As String, Optional ByVal SearchVal As String = "", Optional ByVal oDtDet As DataTable = Nothing)
        ' decUnit is fixed at 1, so each item's Amount equals its parsed rate.
        Dim oBillingBll As New BillingBLL
        Dim StrReturn As New StringBuilder
        Dim Amount As Decimal = 0
        Dim decRate As String
        Dim decUnit As Decimal = 1
        decRate = ""
        Try
            ' The procedure table is loaded here only when the caller passed none. The
            ' scheme-based variant supplies its own table, and this query is skipped.
            If oDtDet Is Nothing Then oDtDet = oBillingBll.GetProcedureList(MhCode, OuCode, SearchVal.Replace("'", "''"))
            If oDtDet.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
                For Each drow As DataRow In oDtDet.Rows
                    ' A missing or null rate is treated as "0.00", so the decimal conversion below
                    ' always has a number to parse.
                    If IsNothing(drow("PDN_RATE")) OrElse IsDBNull(drow("PDN_RATE")) Then
                        decRate = "0.00"
                    Else
                        decRate = drow("PDN_RATE")
                    End If
                    ' The rate is trimmed of spaces and then of any leading or trailing D
                    ' characters before it is parsed. For example, "150.00D" becomes 150.00, and
                    ' times the unit of 1 the amount is 150.00. Convert.ToDecimal parses with the
                    ' current culture.
                    Amount = (Convert.ToDecimal(decRate.Trim.Trim("D"c)) * decUnit)
                    ' InsertProcList receives 13 arguments in a fixed order. The raw PDN_RATE is
                    ' sent alongside the computed unit and amount, and the description and
                    ' category text are URL-encoded.
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertProcList('" & drow("PDC_ALIAS") & "','" & Server.UrlEncode(drow("PDC_DESC")) & "','" & drow("PD_CODE") & "','" & drow("PDN_RATE") & "','" & Server.UrlEncode(drow("PCC_DESC")) & "','" & drow("insured") & "','" & drow("SC_APPROVALREQ") & "','" & decUnit.ToString() & "','" & Amount.ToString() & "','" & drow("Slno") & "','" & drow("sc_code") & "','" & drow("cpt_code") & "','" & drow("pcc_type") & "');"">" + GenFunction.HighlightWord(drow("PDC_DESC").ToString(), SearchVal, "") & "</a></li>")
                Next
                StrReturn.AppendLine("</Ul>")
            Else
                ' Unlike the customer and package lookups, an empty result still returns a list,
                ' holding a single red "No Data Found" item.
                StrReturn.AppendLine("<Ul>")
                StrReturn.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                StrReturn.AppendLine("</Ul>")
            End If
            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' The procedure list priced by scheme schemeCode (see BillingBLL.GetProcedureListBySchemeCode).
    ''' </summary>
    Private Sub Billing_GetProcedureListBySchemeCode(ByVal MhCode As String, ByVal OuCode As String, ByVal schemeCode As String, ByVal ipop As String, ByVal schemeonly As String, ByVal outletwiseitem As String, ByVal rccode As String, ByVal pccode As String, ByVal Billmode As String, ByVal searchval As String, ByVal aliasentry As String, ByVal catselstatus As String, ByVal ouletitem As String, ByVal schemeproc As String)
        ' Exceptions from the scheme query are logged here. Those raised while rendering are
        ' logged inside Billing_GetProcedureList.
        Try
            ' The scheme-priced table is passed in as oDtDet, so Billing_GetProcedureList renders
            ' it directly. searchval is still passed and used to highlight the matched text.
            Billing_GetProcedureList(MhCode, OuCode, searchval, New BillingBLL().GetProcedureListBySchemeCode(MhCode, OuCode, schemeCode, ipop, schemeonly, outletwiseitem, rccode, pccode, Billmode, searchval, aliasentry, catselstatus, ouletitem, schemeproc))
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists labs for InsertLabList. The description goes through ScriptArgument for the script
    ''' string, while the lab code is written as it is.
    ''' </summary>
    Private Sub Billing_GetLabList(Optional ByVal SearchVal As String = "")
        Dim oBillingBll As New BillingBLL
        Dim oDtDet As New DataTable
        Dim StrReturn As New StringBuilder
        Try
            oDtDet = oBillingBll.GetLabList(SearchVal)
            If oDtDet.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
                For Each drow As DataRow In oDtDet.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertLabList('" & ScriptArgument(drow("LBC_DESC")) & "','" & drow("LB_CODE") & "');"">" + GenFunction.HighlightWord(drow("LBC_DESC").ToString(), SearchVal, "") & "</a></li>")
                Next
                StrReturn.AppendLine("</Ul>")
            Else
                ' When no labs match, a single red "No Data Found" item is returned instead of an
                ' empty body.
                StrReturn.AppendLine("<Ul>")
                StrReturn.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                StrReturn.AppendLine("</Ul>")
            End If
            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists discount authorities for InsertDiscountAuthorityList, in the same shape as the lab
    ''' lookup, including the "No Data Found" item when nothing matches.
    ''' </summary>
    Private Sub Billing_GetDiscAuthorityList(Optional ByVal SearchVal As String = "")
        Dim oBillingBll As New BillingBLL
        Dim oDtDet As New DataTable
        Dim StrReturn As New StringBuilder
        Try
            oDtDet = oBillingBll.GetDiscAuthorityList(SearchVal)
            If oDtDet.Rows.Count > 0 Then
                StrReturn.AppendLine("<Ul>")
                For Each drow As DataRow In oDtDet.Rows
                    StrReturn.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDiscountAuthorityList('" & ScriptArgument(drow("DAC_DESC")) & "','" & drow("DA_CODE") & "');"">" + GenFunction.HighlightWord(drow("DAC_DESC").ToString(), SearchVal, "") & "</a></li>")
                Next
                StrReturn.AppendLine("</Ul>")
            Else
                StrReturn.AppendLine("<Ul>")
                StrReturn.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                StrReturn.AppendLine("</Ul>")
            End If
            Response.Write(StrReturn.ToString())
        Catch ex As Exception
            Call New GenFunction().AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    'End Billing
End Class
