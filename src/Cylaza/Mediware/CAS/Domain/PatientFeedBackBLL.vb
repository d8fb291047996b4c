Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Patient feedback: the option list, the feedbacks themselves and the in- and out-patient
    ''' lists that feedbacks are taken from. Fragments start with "AND" unless said otherwise.
    ''' </summary>
    Public Class PatientFeedBackBLL

        ''' <summary>
        ''' Feedback options, for a fragment with no leading "AND".
        ''' </summary>
        Public Function GetOptions(ByVal sWhere As String) As DataTable
            Return GetTable("SELECT PFOP_SLNO, PFC_OPTION FROM PFOPTIONS WHERE " & sWhere & " ORDER BY PFC_OPTION")
        End Function

        ''' <summary>
        ''' The user's feedbacks of one type dated FromDate to ToDate, for one patient when PtNo is
        ''' given. Status "PAll" keeps those still to be filled, "PendingAll" the open ones (neither
        ''' cancelled nor closed) still awaiting the feedback or the action; any other, all.
        ''' </summary>
        Public Function GetFeedBackList(ByVal UserCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal Type As String, ByVal Status As String, ByVal PtNo As String, ByVal Flag As String, Optional ByVal Mode As String = "") As DataTable
            Dim sql As String = "SELECT PATFEEDBACK.PT_NO AS fb_PtNo, SALUTATION.SAC_ALIAS AS fb_AliasName, PATIENT.PTC_PTNAME AS fb_PtName, PATIENT.PATIENTPHOTO," &
                " PATIENT.PTN_YEARAGE AS YearAge, PATIENT.PTN_MONTHAGE AS MonthAge, PATIENT.PTN_DAYAGE AS DayAge, PATIENT.PTC_SEX AS Sex, PATFEEDBACK.PFC_TYPE AS fb_Type," &
                " PATFEEDBACK.IP_NO AS fb_IpNo, TO_CHAR(PATFEEDBACK.PFD_DATE, 'dd/mm/yyyy') AS fb_editDate," &
                " TO_CHAR(NVL(PATFEEDBACK.PFD_VISITDATE, IPADMISS.IPD_DISC), 'dd/mm/yyyy') AS consultOrDischDate," &
                " TO_CHAR(IPADMISS.IPD_DATE, 'dd/mm/yyyy') AS fb_AdmnDate, TO_CHAR(IPADMISS.IPD_DISC, 'dd/mm/yyyy') AS fb_DiscDate," &
                " PATFEEDBACK.PFC_PENDSTATUS AS fb_PendStatus, PATFEEDBACK.PFC_ACTIONSTATUS AS fb_ActionStatus, PATFEEDBACK.PFC_CANCSTATUS AS fb_CancStatus," &
                " PATFEEDBACK.PFC_CLOSEDSTATUS AS fb_ClosedStatus, PATFEEDBACK.PFB_SLNO AS fb_pfbSlNo" &
                " FROM PATFEEDBACK JOIN PATIENT ON PATIENT.PT_NO = PATFEEDBACK.PT_NO LEFT JOIN SALUTATION ON SALUTATION.SA_CODE = PATIENT.SA_CODE" &
                " LEFT JOIN IPADMISS ON IPADMISS.IP_NO = PATFEEDBACK.IP_NO" &
                " WHERE PATFEEDBACK.US_CODE = @p0 AND TRUNC(PATFEEDBACK.PFD_DATE) BETWEEN @p1 AND @p2 AND PATFEEDBACK.PFC_TYPE = @p3"
            If PtNo <> "" Then sql &= " AND PATFEEDBACK.PT_NO = @p4"
            Select Case Status
                Case "PAll"
                    sql &= " AND PATFEEDBACK.PFC_PENDSTATUS = 'Y'"
                Case "PendingAll"
                    sql &= " AND PATFEEDBACK.PFC_CANCSTATUS = 'N' AND PATFEEDBACK.PFC_CLOSEDSTATUS = 'N' AND (PATFEEDBACK.PFC_PENDSTATUS = 'Y' OR PATFEEDBACK.PFC_ACTIONSTATUS = 'N')"
            End Select
            Return GetTable(sql & " ORDER BY PATFEEDBACK.PFB_SLNO", UserCode, FromDate.Date, ToDate.Date, Type, PtNo)
        End Function

        ''' <summary>
        ''' Admissions with their patient and bed; count is the admission's number of feedbacks.
        ''' </summary>
        Public Function GetInPatientListFrontDesk(ByVal sWhere As String, ByVal OrderBy As String) As DataTable
            Return GetTable("SELECT IPADMISS.PT_NO AS pt_no, PATIENT.PTC_PTNAME AS PatientName, PATIENT.PATIENTPHOTO AS PatientPhoto, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGE," &
                " PATIENT.PTN_DAYAGE, PATIENT.PTC_SEX, PATIENT.PTC_MOBILE, IPADMISS.IP_NO, BED.BDC_DESC AS BedNo, BED.BDC_ROOMTYPE AS RoomType," &
                " TO_CHAR(IPADMISS.IPD_DATE, 'dd/mm/yyyy') AS AdmitDate, TO_CHAR(IPADMISS.IPD_DISC, 'dd/mm/yyyy') AS DiscDate," &
                " (SELECT COUNT(*) FROM PATFEEDBACK WHERE PATFEEDBACK.IP_NO = IPADMISS.IP_NO) AS ""count""" &
                " FROM IPADMISS JOIN PATIENT ON PATIENT.PT_NO = IPADMISS.PT_NO JOIN BED ON BED.BD_CODE = IPADMISS.BD_CODE WHERE 1 = 1 " & sWhere & " ORDER BY IPADMISS.IP_NO")
        End Function

        ''' <summary>
        ''' Visits with their patient; VSD_DATE comes as dd-mm-yyyy text, VISIT is the arrival time
        ''' and count the patient's number of out-patient feedbacks.
        ''' </summary>
        Public Function GetOutPatientList(ByVal sWhere As String, ByVal OrderBy As String) As DataTable
            Return GetTable("SELECT VISITDETL.PT_NO, SALUTATION.SAC_ALIAS, PATIENT.PTC_PTNAME AS PATIENTNAME, PATIENT.PATIENTPHOTO, PATIENT.PTN_YEARAGE," &
                " PATIENT.PTN_MONTHAGE AS MONTHAGE, PATIENT.PTN_DAYAGE AS DAYAGE, PATIENT.PTC_SEX, VISITDETL.VSC_FIRST, VISITDETL.VSC_STATUS," &
                " PATIENT.PTC_NATIONALITY AS Nationality, VISITDETL.VSN_TOKEN, TO_CHAR(VISITDETL.VSD_ARRIVED, 'HH24:MI') AS VISIT," &
                " (SELECT COUNT(*) FROM PATFEEDBACK WHERE PATFEEDBACK.PT_NO = VISITDETL.PT_NO AND PATFEEDBACK.PFC_TYPE = 'O') AS ""count""," &
                " VISITDETL.VSC_SLNO, TO_CHAR(VISITDETL.VSD_DATE, 'dd-mm-yyyy') AS VSD_DATE" &
                " FROM VISITDETL JOIN PATIENT ON PATIENT.PT_NO = VISITDETL.PT_NO LEFT JOIN SALUTATION ON SALUTATION.SA_CODE = PATIENT.SA_CODE" &
                " WHERE 1 = 1 " & sWhere & " ORDER BY VISITDETL.VSC_SLNO")
        End Function

    End Class

End Namespace
