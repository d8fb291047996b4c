' Builds an HTML unordered list of procedure aliases and writes it straight to the response for an
' AJAX caller. Each item's link passes alias, description, code, rates, category, insurance and
' approval fields to the client-side InsertProcCodeList function. The scheme-code variant fetches
' its rows through BillingBLL.GetProcedureAliasListBySchemeCode and hands them to the general
' method; when given no rows, the general method calls GetProcedureAliasList itself. Exceptions
' are logged with the method name and request URL rather than rethrown.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.Script.Services
Imports System.Web.Services
Imports GenFunctions

Partial Class BL_AjaxRequest
    Inherits System.Web.UI.Page

#Region "Get Procedure Alias"
    ''' <summary>
    ''' Writes the procedures of result, or when none are given those of GetProcedureAliasList, as a
    ''' list whose items call InsertProcCodeList.
    ''' </summary>
    Private Sub Billing_GetProcedureAliasList(ByVal MhCode As String, ByVal OuCode As String, Optional ByVal SearchVal As String = "", Optional ByVal result As DataTable = Nothing)
        Dim objBillingBLL As New BillingBLL

        Dim str As New Text.StringBuilder
        Dim PDN_RATE As Decimal = 0
        Dim _PDN_RATE As String
        ' QTY is never changed, so the computed rate always equals the parsed rate.
        Dim QTY As Decimal = 1
        _PDN_RATE = ""
        Try
            If result Is Nothing Then result = objBillingBLL.GetProcedureAliasList(MhCode, OuCode, SearchVal)
            If result.Rows.Count > 0 Then
                str.AppendLine("<Ul>")
                For Each rowitem As DataRow In result.Rows
                    ' A missing or DBNull rate becomes "0.00" so that Convert.ToDecimal below
                    ' still gets a parseable value.
                    If IsNothing(rowitem("PDN_RATE")) OrElse IsDBNull(rowitem("PDN_RATE")) Then
                        _PDN_RATE = "0.00"
                    Else
                        _PDN_RATE = rowitem("PDN_RATE")
                    End If

                    ' Surrounding spaces are removed first, then any leading or trailing "D"
                    ' characters; for example, " 150.00D" becomes "150.00", and 150.00 × 1 gives
                    ' 150.00.
                    PDN_RATE = Convert.ToDecimal(_PDN_RATE.Trim.Trim("D")) * QTY
                    ' Script arguments pass through ScriptArgument and descriptions are
                    ' URL-encoded. The fourth argument is the raw PDN_RATE column value, while the
                    ' ninth is the computed rate. The link text is the HTML-encoded alias, with
                    ' the encoded search term highlighted.
                    str.AppendLine("<li>" & _
                            "<a href='javascript:void(0)' onclick=" & """" & "javascript:InsertProcCodeList('" & ScriptArgument(rowitem("PDC_ALIAS")) & "','" & Server.UrlEncode(rowitem("PDC_DESC")) & "','" & ScriptArgument(rowitem("PD_CODE")) & "','" & ScriptArgument(rowitem("PDN_RATE")) & "','" & Server.UrlEncode(rowitem("PCC_DESC")) & "','" & ScriptArgument(rowitem("insured")) & "','" & ScriptArgument(rowitem("SC_APPROVALREQ")) & "','" & QTY.ToString & "','" & PDN_RATE.ToString & "','" & ScriptArgument(rowitem("SC_APPROVALREQ")) & "','" & ScriptArgument(rowitem("Slno")) & "','" & ScriptArgument(rowitem("PCC_TYPE")) & "');" & """" & ">" & GenFunction.HighlightWord(Server.HtmlEncode(rowitem("PDC_ALIAS").ToString), Server.HtmlEncode(SearchVal), "") & "</a>" & _
                            "</li>")
                Next
                str.AppendLine("</Ul>")
            Else
                ' An empty result still produces a list, holding one red "No Data Found" item.
                str.AppendLine("<Ul>")
                str.AppendLine("<li>" & _
                        "<a><span style='color:red'>No Data Found</span></a>" & _
                        "</li>")
                str.AppendLine("</Ul>")
            End If
            Response.Write(str.ToString)

        Catch ex As Exception
            Dim objGenFun As New GenFunctions.GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The alias list priced by scheme schemeCode (see BillingBLL.GetProcedureAliasListBySchemeCode);
    ''' the category comes in the request's pccode.
    ''' </summary>
    Private Sub Billing_GetProcedureAliasListBySchemeCode(ByVal MhCode As String, ByVal OuCode As String, ByVal schemeCode As String, ByVal ipop As String, ByVal schemeonly As String, ByVal outletwiseitem As String, ByVal aliasbased As String, ByVal categseletion As String, ByVal Billmode As String, ByVal searchval As String)
        Try
            ' Because a non-null table is passed in, the general method skips its own lookup. The
            ' search value is still used there for highlighting, and the category comes from the
            ' request's pccode.
            Billing_GetProcedureAliasList(MhCode, OuCode, searchval, New BillingBLL().GetProcedureAliasListBySchemeCode(MhCode, OuCode, schemeCode, ipop, schemeonly, outletwiseitem, aliasbased, categseletion, Billmode, searchval, Request("pccode")))
        Catch ex As Exception
            Dim objGenFun As New GenFunctions.GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

End Class
