Namespace Cylaza.Mediware.CAS.Domain

    Public Class HouseKeepingBLL

        ''' <summary>
        ''' Employees, for a fragment that starts with "AND".
        ''' </summary>
        Public Function GetEmployee(ByVal ModuleCode As String, ByVal DeptCode As String, ByVal sWhere As String) As DataTable
            Return GetTable("SELECT EM_CODE AS EMPCODE, EMC_NAME AS EMPNAME FROM EMPMASTER WHERE 1 = 1 " & sWhere & " ORDER BY EMC_NAME")
        End Function

    End Class

End Namespace
