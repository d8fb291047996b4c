' Builds HTML fragments and one status string for AJAX billing requests, writing the HTML straight
' to the response. These are a bill dashboard for a date or date range, outlet and category search
' lists with the search text highlighted, and bill cancellation. Each handler creates its own
' BillingBLL and passes it a SQL condition fragment built from its arguments and the session keys
' HoCode, OutletCode and outletwise. It then renders the DataTable that comes back. The handlers
' and BL_CancelBill catch exceptions and log them through GenFunction.AddToLogFile; when that
' happens the page writes no HTML, and BL_CancelBill returns Nothing. ScriptArg is shared by both
' list builders to place database values safely inside javascript: links.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.Script.Serialization


Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Date that bounds the pending-request count in BL_GetDashBoard; that count does not use the
    ''' FromDate or ToDate arguments.
    ''' </summary>
    Dim sysdate As DateTime
#Region "Billing Methods"

    ''' <summary>
    ''' Writes a dashboard with two panels. The first is a table of bill count and net total for
    ''' each BMC_CACR payment code (O, C, R, M, I). The second is a list of summary counts,
    ''' including the IP/OP split from BMC_IPOP and the pending-request count from RetrieveAsDt.
    ''' </summary>
    Private Sub BL_GetDashBoard(ByVal Type As String, ByVal FromDate As String, Optional ByVal ToDate As String = "")
        Dim objGen As New GenFunction
        Dim BLBill As New BillingBLL
        Dim objStrBuilder As New StringBuilder
        Dim WhereCond As String
        Dim dtTo As DateTime
        Dim dtToFilter As String = ""
        WhereCond = ""

        Try
            Dim Bilflag As Boolean
            Dim mydtBillFin As New DataTable
            Dim cashTotal As Double = 0.00
            Dim creditTotal As Double = 0.00
            Dim opCreditTotal As Double = 0.00
            Dim complimentaryTotal As Double = 0.00
            Dim inpatientCreditTotal As Double = 0.00
            Dim frmDt As DateTime
            ' An empty FromDate and a FromDate that ConvertToDate cannot read as dd/MM/yyyy both
            ' fall back to today, so the dashboard always has a start date.
            If FromDate = "" Then
                frmDt = DateTime.Today
            Else
                Bilflag = objGen.ConvertToDate(FromDate, frmDt, "dd/MM/yyyy")
                If Bilflag = False Then
                    frmDt = DateTime.Today
                End If
            End If

            ' With no ToDate, or one that fails to parse, the end date equals the start date, so
            ' the range covers a single day.
            If ToDate = "" Then
                dtTo = frmDt
            Else
                Bilflag = objGen.ConvertToDate(ToDate, dtTo, "dd/MM/yyyy")

                If Bilflag = False Then
                    dtTo = frmDt
                End If
            End If
            WhereCond = ""
            ' The fragment starts with "and", so it only works placed after an existing condition;
            ' head office and outlet come from the session, not from the arguments.
            WhereCond = WhereCond & " and  BILLMAST.MH_CODE ='" & Session("HoCode") & "' and BILLMAST.ou_code = '" & Session("OutletCode") & "' "
            ' The branch depends on the raw ToDate string, not the parse result. An unparsable
            ' ToDate still takes the BETWEEN branch, with both ends equal to frmDt, and selects
            ' the same single day as the equality branch. BETWEEN on TRUNC includes both end days.
            If ToDate = "" Then
                WhereCond = WhereCond & " and to_char(BILLMAST.BMD_DATE,'dd/mm/yyyy') ='" & frmDt.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "'  "
            Else
                WhereCond = WhereCond & "and TRUNC (BILLMAST.BMD_DATE) BETWEEN TO_DATE ('" & frmDt.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  And TO_DATE ('" & dtTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  "

            End If
            mydtBillFin = BLBill.BL_DashBoard(WhereCond)

            opCreditTotal = 0.00
            cashTotal = 0.00
            creditTotal = 0.00
            complimentaryTotal = 0.00
            inpatientCreditTotal = 0.00
            objStrBuilder.AppendLine("<div id='DivDashBoardBL'>")
            objStrBuilder.AppendLine("   <h1>Todays Bills Summary</h1>")
            objStrBuilder.AppendLine("   	<div id='DivBilledDetails' style='Height:100%;' >")
            objStrBuilder.AppendLine("    <table width='30%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting'>")
            objStrBuilder.AppendLine("    <thead>")
            objStrBuilder.AppendLine("      <tr style='background-color :#870C0C;'>")
            objStrBuilder.AppendLine("        <th>&nbsp;&nbsp;&nbsp;</th>")
            objStrBuilder.AppendLine("        <th>Bill Type</th>")
            objStrBuilder.AppendLine("        <th>&nbsp;&nbsp;</th>")
            objStrBuilder.AppendLine("        <th  style='text-align:right;padding-right:3%;'> Count</th>")
            objStrBuilder.AppendLine("        <th>&nbsp;&nbsp;</th>")
            objStrBuilder.AppendLine("        <th style='text-align:right;padding-right:3%;'>Total </th>")
            objStrBuilder.AppendLine("        <th>&nbsp;&nbsp;</th>")
            objStrBuilder.AppendLine("        <th>&nbsp;</th>")
            objStrBuilder.AppendLine("      </tr>")
            objStrBuilder.AppendLine("     </thead>")
            objStrBuilder.AppendLine("     <tbody >")
            ' Rows with a null BMC_CACR are skipped, and codes other than the five listed add to
            ' no total. Their rows still count in the Today's Bills figure further down.
            For Each row As DataRow In mydtBillFin.Rows
                If Not IsDBNull(row("BMC_CACR")) Then
                    Dim rowVal As String
                    rowVal = row("BMC_CACR").ToString()
                    If rowVal = "O" Then
                        opCreditTotal = opCreditTotal + row("BMN_NETAMT")
                    ElseIf rowVal = "C" Then
                        cashTotal = cashTotal + row("BMN_NETAMT")
                    ElseIf rowVal = "R" Then
                        creditTotal = creditTotal + row("BMN_NETAMT")
                    ElseIf rowVal = "M" Then
                        complimentaryTotal = complimentaryTotal + row("BMN_NETAMT")
                    ElseIf rowVal = "I" Then
                        inpatientCreditTotal = inpatientCreditTotal + row("BMN_NETAMT")
                    End If
                End If
            Next
            objStrBuilder.AppendLine("<tr>")
            objStrBuilder.AppendLine("<td style='width:2%'></td>")
            objStrBuilder.AppendLine("<td align ='left'  style='width:30%'>&nbsp;OP Credit</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            ' The count comes from DataTable.Select on the same code used for the total. For
            ' example, two 'C' rows with net amounts 150.5 and 49.5 show a count of 2 and a total
            ' of 200.00, formatted with two decimals.
            objStrBuilder.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & mydtBillFin.Select("[BMC_CACR]='O'").Count & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='padding-right:3%;'>" & opCreditTotal.ToString("0.00") & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("</tr>")
            objStrBuilder.AppendLine("<tr>")
            objStrBuilder.AppendLine("<td style='width:2%'></td>")
            objStrBuilder.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Cash Bill</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & mydtBillFin.Select("[BMC_CACR]='C'").Count & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='padding-right:3%;'>" & cashTotal.ToString("0.00") & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("</tr>")
            objStrBuilder.AppendLine("<tr>")
            objStrBuilder.AppendLine("<td style='width:2%'></td>")
            objStrBuilder.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Credit Bill</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & mydtBillFin.Select("[BMC_CACR]='R'").Count & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='padding-right:3%;'>" & creditTotal.ToString("0.00") & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("</tr>")
            objStrBuilder.AppendLine("<tr>")
            objStrBuilder.AppendLine("<td style='width:2%'></td>")
            objStrBuilder.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Complimentary Bill</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & mydtBillFin.Select("[BMC_CACR]='M'").Count & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='padding-right:3%;'>" & complimentaryTotal.ToString("0.00") & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("</tr>")
            objStrBuilder.AppendLine("<tr>")
            objStrBuilder.AppendLine("<td style='width:2%'></td>")
            objStrBuilder.AppendLine("<td align ='left'  style='width:30%'>&nbsp;Inpatient Credit</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='width:20%;padding-right:3%;'>" & mydtBillFin.Select("[BMC_CACR]='I'").Count & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td align ='right' style='padding-right:3%;'>" & inpatientCreditTotal.ToString("0.00") & "</td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("<td style='width:5px'></td>")
            objStrBuilder.AppendLine("</tr>")
            objStrBuilder.AppendLine("        </tbody></table>")
            objStrBuilder.AppendLine(" </div> ")
            objStrBuilder.AppendLine(" </div> ")

            ' Cnt is reused for every summary box below; each box writes it before the next
            ' assignment.
            Dim Cnt As Integer = 0
            Dim MydtPending As New DataTable
            ' When outletwise is "Y", pending requests are filtered by the outlet (LB_CODE) and
            ' only those with a null pk_code are kept. Otherwise they are filtered by head office
            ' (PRC_MHCODE). A missing session value compares equal to Nothing, so IIf puts an
            ' empty code into the filter.
            If Session("outletwise") = "Y" Then
                dtToFilter = dtToFilter & "AND patprocdreqmst.pk_code is null and LB_CODE ='" & IIf(Session("OutletCode") <> Nothing, Session("OutletCode"), "") & "'"
            Else
                dtToFilter = dtToFilter & "and PRC_MHCODE ='" & IIf(Session("HoCode") <> Nothing, Session("HoCode"), "") & "'"
            End If
            ' Both ends of this BETWEEN are sysdate, so the pending count always covers the one
            ' day in sysdate, whatever range the bill panels show.
            dtToFilter = dtToFilter & " and TRUNC(PRD_DATE) BETWEEN TO_DATE ('" & sysdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') AND TO_DATE ('" & sysdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "

            MydtPending = BLBill.RetrieveAsDt(dtToFilter, "all")
            objStrBuilder.AppendLine("         <div id='DivRightSummary' class='LGShadow'  style='height: 457px;'>                  ")
            objStrBuilder.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            objStrBuilder.AppendLine("      <!-- Summary Values and Notes -->                               ")

            ' The total is every returned row, including rows with a null or unlisted payment
            ' code. It can therefore exceed the sum of the five per-type counts in the table
            ' above.
            Cnt = mydtBillFin.Rows.Count
            objStrBuilder.AppendLine("  <div style='height:90%; overflow-y:scroll;'>   <div class='SummaryMain'>     ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>Today's Bills</div>          ")
            objStrBuilder.AppendLine("     </div>")

            ' The IP/OP split reads BMC_IPOP, a different column from the payment code. OP and IP
            ' counts need not add up to the total if other values or nulls are present.
            Cnt = mydtBillFin.Select("[BMC_IPOP]='O'").Count
            objStrBuilder.AppendLine("     <div class='SummaryMain'>                                        ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>OP Bills</div>        ")
            objStrBuilder.AppendLine("     </div>")

            Cnt = mydtBillFin.Select("[BMC_IPOP]='I'").Count
            objStrBuilder.AppendLine("      <div class='SummaryMain'>                                       ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div> ")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>IP Bills</div>        ")
            objStrBuilder.AppendLine("     </div>  ")

            Cnt = mydtBillFin.Select("[BMC_CACR]='R'").Count
            objStrBuilder.AppendLine("     <div class='SummaryMain'>                                        ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>Credit Bills</div>              ")
            objStrBuilder.AppendLine("     </div>")

            Cnt = mydtBillFin.Select("[BMC_CACR]='C'").Count
            objStrBuilder.AppendLine("     <div class='SummaryMain'>                                        ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>Cash Bills</div>           ")
            objStrBuilder.AppendLine("     </div> ")

            Cnt = mydtBillFin.Select("[BMC_CACR]='M'").Count
            objStrBuilder.AppendLine("     <div class='SummaryMain'>                                        ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>Complimentary Bills</div>           ")
            objStrBuilder.AppendLine("     </div> ")

            Cnt = MydtPending.Rows.Count
            objStrBuilder.AppendLine("     <div class='SummaryMain'>                                        ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'>Pending Request</div>           ")
            objStrBuilder.AppendLine("     </div> ")
            Cnt = 0
            objStrBuilder.AppendLine("     <div class='SummaryMain'>                                        ")
            objStrBuilder.AppendLine("     	<div class='SummaryCount'>" & Cnt & "</div>")
            objStrBuilder.AppendLine("         <div class='SummaryNote'><b class='DocName'>Emergency Bills</b></div>  ")
            objStrBuilder.AppendLine("     </div>")
            objStrBuilder.AppendLine("     </div></div>")
            objStrBuilder.AppendLine(" </div> ")

            ' The whole page is written in one call at the end. An exception anywhere above jumps
            ' to the Catch before this line, so no partial HTML reaches the client.
            Response.Write(objStrBuilder.ToString())

        Catch ex As Exception
            objGen = New GenFunction
            objGen.AddToLogFile("Method : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Cancels a bill and returns whatever Bl_BillCancel reports. Before calling it, the method
    ''' looks up the patient's scheme code and insurance serial, plus the total discount already
    ''' given on the bill. The service-charge amount is passed as 0, and an empty string is passed
    ''' as the sales entry. A missing HoCode or UserCode session value, or a Nothing ptno, throws
    ''' inside the Try, so the caller gets Nothing after the error is logged.
    ''' </summary>
    Private Function BL_CancelBill(ByVal bmcslno As String, ByVal remarks As String, ByVal ptno As String, Optional ByVal billno As String = "") As String
        Try
            Dim BLBill As New BillingBLL
            Dim mystr As String
            Dim Schemecode As String
            Dim inssl As String
            Dim totdiscamt As Decimal
            Dim totserchgSchdwiseAmt As Decimal = 0.0
            totdiscamt = 0.0
            totserchgSchdwiseAmt = 0.0

            Dim salEntry As String = ""
            Schemecode = ""
            inssl = ""
            Dim dtSch As New DataTable
            dtSch = BLBill.GetSchemeDetailsForDiscPatient(bmcslno, Session("HoCode").ToString())
            ' Only the first scheme row is used; with no rows, the scheme code and insurance
            ' serial stay empty strings.
            If dtSch.Rows.Count > 0 Then
                Schemecode = dtSch.Rows(0).Item("sc_code").ToString
                inssl = dtSch.Rows(0).Item("ins_slno").ToString
            End If
            totdiscamt = BLBill.GetTotPrevDiscAmt(bmcslno, Session("HoCode").ToString())
            mystr = BLBill.Bl_BillCancel(bmcslno, Session("UserCode").ToString(), remarks, ptno.Trim(), totdiscamt, totserchgSchdwiseAmt, salEntry, Schemecode, inssl, billno, "")
            Return mystr

        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a ul of clickable outlet names for head office mhCode whose description contains
    ''' sString. Each item calls InsertOutlet with the description and code. When nothing matches,
    ''' an empty string is written and no ul is produced.
    ''' </summary>
    Private Sub Param_GetOutlet(ByVal mhCode As String, ByVal sString As String)
        Dim blbill As New BillingBLL()
        Dim dtOuList As New DataTable
        Dim sbString As New StringBuilder()
        Dim strCondition As String
        Try
            ' The search text is upper-cased and single quotes are doubled for the SQL literal.
            ' For example, o'neil becomes Ouc_Desc like '%O''NEIL%'.
            strCondition = " Ouc_Desc like '%" & sString.ToUpper().Replace("'", "''") & "%'"
            dtOuList = blbill.GetOutletNameAndCode(mhCode, strCondition)
            If dtOuList.Rows.Count > 0 Then
                sbString.AppendLine("<Ul>")
            End If
            For Each dRow As DataRow In dtOuList.Rows
                ' The description and the search text are both HTML-encoded before highlighting,
                ' so the search can still match inside encoded text. For example, A&B becomes
                ' A&amp;B on both sides.
                sbString.AppendLine("<li><a href=""javascript:InsertOutlet('" & ScriptArg(dRow("Ouc_Desc")) & "','" & ScriptArg(dRow("Ou_Code")) & "');"">" & GenFunction.HighlightWord(HttpUtility.HtmlEncode(dRow("Ouc_Desc").ToString()), HttpUtility.HtmlEncode(sString), "") & "</a></li>")
            Next

            If dtOuList.Rows.Count > 0 Then
                sbString.AppendLine("</Ul>")
            End If

            Response.Write(sbString.ToString())
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as Param_GetOutlet, but it searches item categories by Mcc_Desc with no
    ''' head-office argument, and each item calls InsertCategory with the description and Mc_Code.
    ''' </summary>
    Private Sub Param_GetCategory(ByVal sString As String)
        Dim blbill As New BillingBLL()
        Dim dtCtgList As New DataTable
        Dim sbString As New StringBuilder()
        Dim strCondition As String
        Try
            ' Quotes are doubled and the text upper-cased, as in the outlet search, so a quote in
            ' the search box cannot end the LIKE literal.
            strCondition = " Mcc_Desc like '%" & sString.ToUpper().Replace("'", "''") & "%'"
            dtCtgList = blbill.GetItemCategoryNameAndCode(strCondition)

            If dtCtgList.Rows.Count > 0 Then
                sbString.AppendLine("<Ul>")
            End If

            For Each dRow As DataRow In dtCtgList.Rows
                sbString.AppendLine("<li><a href=""javascript:InsertCategory('" & ScriptArg(dRow("Mcc_Desc")) & "','" & ScriptArg(dRow("Mc_Code")) & "');"">" & GenFunction.HighlightWord(HttpUtility.HtmlEncode(dRow("Mcc_Desc").ToString()), HttpUtility.HtmlEncode(sString), "") & "</a></li>")
            Next

            If dtCtgList.Rows.Count > 0 Then
                sbString.AppendLine("</Ul>")
            End If

            Response.Write(sbString.ToString())
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    Private Shared Function ScriptArg(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(value)).Replace("%", "\u0025"))
    End Function

    ''' <summary>
    ''' Maps a one-letter gender code to its label. O, and any other input including an empty string
    ''' or Nothing, returns "Other", so the result is never empty.
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function

#End Region

End Class
