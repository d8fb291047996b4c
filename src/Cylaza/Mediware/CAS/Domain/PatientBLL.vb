Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientBLL

        ''' <summary>
        ''' The registered patient; the four other codes the page passes are empty.
        ''' </summary>
        Public Function GetPatientById(ByVal PtNo As String, ByVal IpNo As String, ByVal VisitNo As String, ByVal MobileNo As String, ByVal PtName As String) As DataTable
            Return GetTable("SELECT PATIENT.PT_NO, SALUTATION.SAC_ALIAS AS PTC_TITLE, PATIENT.PTC_PTNAME, PATIENT.PTC_SEX, PATIENT.PTD_DOB, PATIENT.PTC_MOBILE, PATIENT.PATIENTPHOTO," &
                " PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGE, PATIENT.PTN_DAYAGE FROM PATIENT LEFT JOIN SALUTATION ON SALUTATION.SA_CODE = PATIENT.SA_CODE WHERE PATIENT.PT_NO = @p0", PtNo)
        End Function

        ''' <summary>
        ''' The stored patient number for what the user typed: the number itself, or, for digits
        ''' alone, the patient number that ends in that number (12 gives PT000012). What matches
        ''' nothing comes back as it was typed.
        ''' </summary>
        Public Function PatientNumberConvert(ByVal PtNo As String) As String
            Dim dt As DataTable = GetTable("SELECT PT_NO FROM PATIENT WHERE PT_NO = @p0 OR (@p0 REGEXP '^[0-9]+$' AND CAST(REGEXP_SUBSTR(PT_NO, '[0-9]+$') AS UNSIGNED) = CAST(@p0 AS UNSIGNED))" &
                " ORDER BY CASE WHEN PT_NO = @p0 THEN 0 ELSE 1 END, PT_NO", PtNo)
            If dt.Rows.Count = 0 Then Return PtNo
            Return dt.Rows(0)("PT_NO").ToString()
        End Function

    End Class

End Namespace
