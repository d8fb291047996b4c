Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        ''' <summary>
        ''' The hospital's settings, from the one row of HOSPITALSETTINGS.
        ''' </summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Rows(0) needs at least one row: an empty HOSPITALSETTINGS makes it throw. With
            ' several rows, only the first one the database returns is read, since the query has
            ' no ORDER BY.
            Dim row As DataRow = GetTable("SELECT WEBIMAGEPATH, APPOINTMENTMODE FROM HOSPITALSETTINGS").Rows(0)
            ' ToString turns a null image path into an empty string, but CInt on a null
            ' APPOINTMENTMODE throws.
            Return New HospitalSettingsDto With {.WebImagePath = row("WEBIMAGEPATH").ToString(), .AppointmentMode = CInt(row("APPOINTMENTMODE"))}
        End Function

        ''' <summary>
        ''' The patient types matching the page's fragment; PtDesc is passed empty and not used.
        ''' </summary>
        Public Function Getpatienttype(ByVal sWhere As String, ByVal PtDesc As String) As DataTable
            ' sWhere is pasted in straight after WHERE with no leading AND, so the caller must
            ' supply the whole condition.
            Return GetTable("SELECT PT_CODE, PTC_DESC FROM PATIENTTYPE WHERE " & sWhere & " ORDER BY PTC_DESC")
        End Function

    End Class

    Public Class SalutationBLL

        Public Function RetrieveAsDt() As DataTable
            Return GetTable("SELECT SA_CODE AS SaCode, SAC_ALIAS AS SaAlias, SAC_SEX FROM SALUTATION ORDER BY SAC_ALIAS")
        End Function

    End Class

    Public Class HospitalBLL

        Public Function Retrieve(ByVal Criteria As Criteria) As List(Of HospitalDto)
            Dim list As New List(Of HospitalDto)
            ' Criteria is never read. The method builds one HospitalDto per HOSPITAL row, in
            ' MH_CODE order, with only HospitalDecimal filled.
            For Each row As DataRow In GetTable("SELECT MHN_DECIMAL FROM HOSPITAL ORDER BY MH_CODE").Rows
                list.Add(New HospitalDto With {.HospitalDecimal = CInt(row("MHN_DECIMAL"))})
            Next
            Return list
        End Function

    End Class

End Namespace
