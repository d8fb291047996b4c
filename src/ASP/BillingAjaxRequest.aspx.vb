' ASP.NET page for the Billing AJAX request path, inheriting its behaviour from BL_AjaxRequest and
' validating request input during framework initialization.
Namespace ASP
Public Class billing_billingajaxrequest_aspx
    Inherits Global.BL_AjaxRequest

    Public Sub New()
        Me.AppRelativeVirtualPath = "~/Billing/BillingAjaxRequest.aspx"
    End Sub

    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            ' False stops ASP.NET from automatically wiring Page_Load-style handlers by their
            ' method names.
            Return False
        End Get
    End Property

    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        InitializeCulture()
        Request.ValidateInput()
    End Sub

    Public Overrides Function GetTypeHashCode() As Integer
        Return 5381
    End Function
End Class
End Namespace
