Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' One hospital; HospitalDecimal is the number of decimals its amounts are shown with.
    ''' </summary>
    Public Class HospitalDto
        Public Property HospitalDecimal As Integer
    End Class

    ''' <summary>
    ''' Search criteria handed to Retrieve; the page sets none.
    ''' </summary>
    Public Class Criteria
    End Class

End Namespace
