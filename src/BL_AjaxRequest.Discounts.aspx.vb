' Each method runs one BillingBLL lookup filtered by SearchVal and writes the rows straight to the
' response as an HTML unordered list with one link per row. Clicking a link calls a client-side
' function with that row's description and code, so the requesting page must define
' InsertAuthority, InsertDiscountCategoryList, InsertCategory or InsertRefDoctor. The methods
' share no state, and each writes once at the end. An empty result gives a single red No Data
' Found item, and an exception is logged instead of rethrown.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Partial Public Class BL_AjaxRequest
    Inherits System.Web.UI.Page

    Private Sub Billing_GetAuthority(Optional SearchVal As String = "")

        Dim BillingBLL As New BillingBLL()
        Dim DT As New DataTable()
        Dim sb As New System.Text.StringBuilder()

        Try
            ' SearchVal is passed through unchanged, so the default empty string reaches
            ' GetDiscAuthorityList as is; the same term is later used for highlighting.
            DT = BillingBLL.GetDiscAuthorityList(SearchVal)
            If DT.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In DT.Rows
                    ' The value is JavaScript-encoded first and HTML-attribute-encoded second
                    ' because the browser decodes the double-quoted onclick attribute before
                    ' running the script. For example, a description containing a double quote
                    ' becomes \" after the first step and \&quot; after the second, which the
                    ' browser turns back into \" inside the quoted JavaScript argument. The
                    ' visible label comes from GenFunction.HighlightWord with SearchVal as the
                    ' term.
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertAuthority('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DAC_DESC").ToString())) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DA_CODE").ToString())) & "');"">" & GenFunction.HighlightWord(dr("DAC_DESC").ToString(), SearchVal, "") & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                ' A list with one item is still written, so the caller receives the same ul markup
                ' shape whether or not rows were found.
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            ' Output is written only after the whole list is built, so an exception in the loop
            ' leaves nothing from this method in the response.
            Response.Write(sb.ToString())

        Catch ex As Exception
            ' The log entry records the method name, message and raw URL. The caller gets no error
            ' text back, only whatever the response already held.
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    Private Sub Billing_GetDiscCategoryList(Optional SearchVal As String = "")

        Dim BillingBLL As New BillingBLL()
        Dim DT As New DataTable()
        Dim sb As New System.Text.StringBuilder()

        Try
            ' This is the same query as Billing_GetCategory, with an empty second argument. The
            ' two methods differ only in which client function the links call.
            DT = BillingBLL.GetDiscCategoryList(SearchVal, "")
            If DT.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In DT.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDiscountCategoryList('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DCC_DESC").ToString())) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DC_CODE").ToString())) & "');"">" & GenFunction.HighlightWord(dr("DCC_DESC").ToString(), SearchVal, "") & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString())

        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    Private Sub Billing_GetCategory(Optional SearchVal As String = "")
        Dim BillingBLL As New BillingBLL()
        Dim DT As New DataTable()
        Dim sb As New System.Text.StringBuilder()

        Try
            DT = BillingBLL.GetDiscCategoryList(SearchVal, "")
            If DT.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In DT.Rows
                    ' The markup matches the discount category list except that a click calls
                    ' InsertCategory.
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertCategory('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DCC_DESC").ToString())) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DC_CODE").ToString())) & "');"">" & GenFunction.HighlightWord(dr("DCC_DESC").ToString(), SearchVal, "") & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString())

        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    Private Sub Billing_GetReferenceDoctor(Optional SearchVal As String = "")
        Dim BillingBLL As New BillingBLL()
        Dim DT As New DataTable()
        Dim sb As New System.Text.StringBuilder()

        Try
            ' Doctor rows are read by DOC_NAME for the label and DO_CODE for the code, so a change
            ' to the table returned by Billing_GetReferenceDoctor must keep those column names.
            DT = BillingBLL.Billing_GetReferenceDoctor(SearchVal, "")
            If DT.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In DT.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertRefDoctor('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DOC_NAME").ToString())) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("DO_CODE").ToString())) & "');"">" & GenFunction.HighlightWord(dr("DOC_NAME").ToString(), SearchVal, "") & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString())

        Catch ex As Exception
            Dim GF As New GenFunction
            GF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
