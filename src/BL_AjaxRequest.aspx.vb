' Serves as the entry point of the AJAX request page: Page_Load reads ReqType from the request and
' passes the named request values to one handler per request type, and that handler writes the
' whole response. A request whose session has no user code gets "Session Expired." and reaches no
' handler. An unrecognised ReqType matches no Case and writes nothing. An exception raised by a
' handler is logged with the method name and raw URL.
Imports Microsoft.VisualBasic
Imports DataFactory.IP.TableNames
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mail
Imports System.data.SqlClient
Imports System.Web.Configuration
Imports ClinicalSupport
Imports System
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.WebControls.ListControl
Imports System.Web.UI.MasterPage
Imports BL_BO.BL_BillingMode
Imports DataFactory.OP
Imports System.Web.UI.page


Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page
    Private decimalCount As Decimal

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' sysdate is set to today's date on every request, before the session check runs.
        sysdate = System.DateTime.Today
        Dim GN As New GenFunction
        ' Len of a missing session value is 0, so a session with no UserCode fails this check just
        ' as an empty one does.
        If Len(Session("UserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Exit Sub
        End If
        Try
            ' Request(...) looks the name up across query string, form, cookies and server
            ' variables; ReqType values mix hyphens and underscores and must match the client's
            ' text exactly.
            Select Case Request("ReqType")
                Case "Billing-GetCustomer"
                    Billing_GetCustomer(Request("Word"))
                Case "Billing-GetPackage"
                    Billing_GetPackage(Request("Word"), Request("paymentType"))
                Case "Billing_GetPatientType"
                    Billing_GetPatientType(Request("Word"))
                Case "Billing_GetSalutation"
                    Billing_GetSalutation(Request("Word"))
                Case "Billing-GetProcedureList"
                    Billing_GetProcedureList(Request("MhCode"), Request("OuCode"), Request("searchval"))
                Case "Billing_GetLabList"
                    Billing_GetLabList(Request("searchval"))
                Case "Billing_GetDiscAuthorityList"
                    Billing_GetDiscAuthorityList(Request("searchval"))
                Case "Billing_GetDiscCategoryList"
                    Billing_GetDiscCategoryList(Request("searchval"))
                Case "Billing_GetReferenceDoctor"
                    Billing_GetReferenceDoctor(Request("Word"))
                Case "BL_SetMHCode"
                    BL_SetMHCodeSession(Request("MH_Code"), Request("Out_Code"), Request("CounterCode"), Request("outletwise"), Request("outletname"))
                Case "BL_SetBLOutLet"
                    BL_SetBLBindOutlet(Request("MHCODE"), Request("UserOutlet"))
                Case "BL_SetBLCounter"
                    BL_SetBLBindCounter(Request("MHCODE"))
                Case "BL-LoadPatientInfo"
                    BL_LoadPatientInfo(Request("pt_no"), "")
                Case "BL_CommonProcedure"
                    BL_GetCommonProcedure(Request("Word"))
                Case "BL_SetBLOPD"
                    BL_SetBLOPD(Request("oucode"))
                Case "BL_CancelBill"
                    BL_CancelBill(Request("bmcslno"), Request("remarks"), Request("ptno"), Request("billno"))
                Case "BL-Search"
                    BL_GetSearch(Request("Date"), Request("billno"), Request("TDate"), Request("Type"), Request("Status"), Request("ptno"), Request("ptname"), Request("BillValue"))
                Case "BL-DashBoard"
                    ' The dashboard handler gets an empty string as its third argument on this
                    ' path.
                    BL_GetDashBoard(Request("Type"), Request("Date"), "")
                Case "Billing-GetProcedureListBySchemeCode"
                    Billing_GetProcedureListBySchemeCode(Request("MhCode"), Request("OuCode"), Request("schemeCode"), Request("ipop"), Request("schemeonly"), Request("outletwiseitem"), Request("rccode"), Request("pccode"), Request("Billmode"), Request("searchval"), Request("aliasentry"), Request("catselstatus"), Request("ouletitem"), Request("schemeproc"))
                Case "Billing-GetProcedureAliasList"
                    Billing_GetProcedureAliasList(Request("MhCode"), Request("OuCode"), Request("searchval"))
                Case "Billing-GetProcedureAleasListBySchemeCode"
                    Billing_GetProcedureAliasListBySchemeCode(Request("MhCode"), Request("OuCode"), Request("schemeCode"), Request("ipop"), Request("ipop"), Request("outletwiseitem"), Request("aliasbased"), Request("categseletion"), Request("Billmode"), Request("searchval"))
                Case "Billing_GetAuthority"
                    Billing_GetAuthority(Request("searchval"))
                Case "Billing_GetCategory"
                    Billing_GetCategory(Request("searchval"))
                Case "Param_GetOutlet"
                    Param_GetOutlet(Request("MhCode"), Request("searchval"))
                Case "Param_GetCategory"
                    Param_GetCategory(Request("searchval"))
                Case "EMR_EmployeeList"
                    EMR_EmployeeList(Request("Word"))
                Case "FB_GetOptionList"
                    FB_GetOptionList(Request("Word"))
                Case "FB_GetPendingFeedBacksForCancel"
                    ' The client's Date, TDate and ptno values map to FromDate, ToDate and
                    ' PatientId; blank dates are settled inside the handler.
                    FB_GetPendingFeedBacksForCancel(Request("Date"), Request("TDate"), Request("Type"), Request("ptno"), Request("Flag"), Request("Mode"))
                Case "FB_GetPatientsForFbGeneration"
                    FB_GetPatientsForFbGeneration(Request("Date"), Request("Type"))
                Case "FB_GetPatientsList"
                    FB_GetPatientsList(Request("Date"), Request("Type"))
                Case "EMR_GetDateTime"
                    EMR_GetDateTime()
                Case "EMR_LoadPatientInfo"
                    EMR_LoadPatientInfo(Request("pt_no"))

            End Select

        Catch ex As Exception
            GN = New GenFunction
            ' Nothing extra is written here, so the client receives only what the handler wrote
            ' before it failed.
            GN.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
