Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Billing look-ups, the bill dashboard and bill cancellation. Members that take a WHERE
    ''' fragment append it to their query as it is; their own values go in as parameters.
    ''' </summary>
    Public Class BillingBLL

        Public Function GetDiscAuthorityList(ByVal SearchVal As String) As DataTable
            Return GetTable("SELECT DA_CODE, DAC_DESC FROM DISCAUTHORITY WHERE DAC_DESC LIKE '%' || @p0 || '%' ORDER BY DAC_DESC", SearchVal)
        End Function

        Public Function GetDiscCategoryList(ByVal SearchVal As String, ByVal DcCode As String) As DataTable
            Return GetTable("SELECT DC_CODE, DCC_DESC FROM DISCCATEGORY WHERE DCC_DESC LIKE '%' || @p0 || '%' ORDER BY DCC_DESC", SearchVal)
        End Function

        Public Function Billing_GetReferenceDoctor(ByVal SearchVal As String, ByVal DoCode As String) As DataTable
            Return GetTable("SELECT DO_CODE, DOC_NAME FROM DOCTOR WHERE DOC_NAME LIKE '%' || @p0 || '%' ORDER BY DOC_NAME", SearchVal)
        End Function

        ''' <summary>
        ''' Procedures of the hospital whose description holds SearchVal, at their own rates. The page
        ''' sends SearchVal with its quotes doubled, so they are undone before the search.
        ''' </summary>
        Public Function GetProcedureList(ByVal MhCode As String, ByVal OuCode As String, ByVal SearchVal As String) As DataTable
            ' Quotes the page has doubled are turned back into single quotes, and a null search
            ' counts as empty. The search runs on the description, with no scheme and every filter
            ' flag set to "N".
            Return ProcedureList(MhCode, OuCode, "", "N", "N", "N", "", False, If(SearchVal, "").Replace("''", "'"))
        End Function

        Public Function GetProcedureAliasList(ByVal MhCode As String, ByVal OuCode As String, ByVal SearchVal As String) As DataTable
            ' Same as GetProcedureList, but it matches on the alias and passes SearchVal through
            ' unchanged.
            Return ProcedureList(MhCode, OuCode, "", "N", "N", "N", "", True, SearchVal)
        End Function

        Public Function GetProcedureListBySchemeCode(ByVal MhCode As String, ByVal OuCode As String, ByVal SchemeCode As String, ByVal IpOp As String, ByVal SchemeOnly As String, ByVal OutletWiseItem As String, ByVal RcCode As String, ByVal PcCode As String, ByVal BillMode As String, ByVal SearchVal As String, ByVal AliasEntry As String, ByVal CatSelStatus As String, ByVal OutletItem As String, ByVal SchemeProc As String) As DataTable
            ' An AliasEntry of "Y" switches the search to the alias. CatSelStatus decides whether
            ' PcCode filters the category.
            Return ProcedureList(MhCode, OuCode, SchemeCode, SchemeOnly, OutletWiseItem, CatSelStatus, PcCode, AliasEntry = "Y", SearchVal)
        End Function

        Public Function GetProcedureAliasListBySchemeCode(ByVal MhCode As String, ByVal OuCode As String, ByVal SchemeCode As String, ByVal IpOp As String, ByVal SchemeOnly As String, ByVal OutletWiseItem As String, ByVal AliasBased As String, ByVal CategorySelection As String, ByVal BillMode As String, ByVal SearchVal As String, ByVal PcCode As String) As DataTable
            ' An AliasBased of "Y" switches the search to the alias. CategorySelection decides
            ' whether PcCode filters the category.
            Return ProcedureList(MhCode, OuCode, SchemeCode, SchemeOnly, OutletWiseItem, CategorySelection, PcCode, AliasBased = "Y", SearchVal)
        End Function

        ''' <summary>
        ''' Procedures of hospital MhCode matching SearchVal on the alias or the description. The
        ''' scheme SchemeCode prices those it lists and marks them insured; the others keep their own
        ''' rate. "Y" flags keep only the scheme's procedures, those of outlet OuCode, or those of
        ''' category PcCode.
        ''' </summary>
        Private Function ProcedureList(ByVal MhCode As String, ByVal OuCode As String, ByVal SchemeCode As String, ByVal SchemeOnly As String, ByVal OutletWise As String, ByVal CategoryOnly As String, ByVal PcCode As String, ByVal AliasSearch As Boolean, ByVal SearchVal As String) As DataTable
            ' NVL takes the scheme's rate when a SCHEMEPROCEDURE row matches this scheme, and
            ' otherwise the procedure's own rate. insured is 'Y' exactly when that row matched.
            ' Slno numbers the rows through ROWNUM.
            Dim sql As String = "SELECT PROCEDUREMAST.PDC_ALIAS, PROCEDUREMAST.PDC_DESC, PROCEDUREMAST.PD_CODE, NVL(SCHEMEPROCEDURE.SPN_RATE, PROCEDUREMAST.PDN_RATE) AS PDN_RATE," &
                " PROCEDURECATEGORY.PCC_DESC, CASE WHEN SCHEMEPROCEDURE.PD_CODE IS NULL THEN 'N' ELSE 'Y' END AS insured, NVL(SCHEME.SC_APPROVALREQ, 'N') AS SC_APPROVALREQ," &
                " ROWNUM AS Slno, NVL(SCHEME.SC_CODE, '') AS sc_code, PROCEDUREMAST.CPT_CODE, PROCEDURECATEGORY.PCC_TYPE" &
                " FROM PROCEDUREMAST JOIN PROCEDURECATEGORY ON PROCEDURECATEGORY.PC_CODE = PROCEDUREMAST.PC_CODE" &
                " LEFT JOIN SCHEMEPROCEDURE ON SCHEMEPROCEDURE.PD_CODE = PROCEDUREMAST.PD_CODE AND SCHEMEPROCEDURE.SC_CODE = @p2" &
                " LEFT JOIN SCHEME ON SCHEME.SC_CODE = SCHEMEPROCEDURE.SC_CODE" &
                " WHERE PROCEDUREMAST.MH_CODE = @p0 AND " & If(AliasSearch, "PROCEDUREMAST.PDC_ALIAS", "PROCEDUREMAST.PDC_DESC") & " LIKE '%' || @p3 || '%'"
            ' Each filter is appended only for "Y". GetTable still receives all five values in
            ' fixed positions (@p0 MhCode, @p1 OuCode, @p2 SchemeCode, @p3 SearchVal, @p4 PcCode),
            ' so the placeholder numbers keep their meaning whichever filters are present.
            If SchemeOnly = "Y" Then sql &= " AND SCHEMEPROCEDURE.PD_CODE IS NOT NULL"
            If OutletWise = "Y" Then sql &= " AND PROCEDUREMAST.OU_CODE = @p1"
            If CategoryOnly = "Y" Then sql &= " AND PROCEDUREMAST.PC_CODE = @p4"
            ' Results are ordered by description even when the search ran on the alias.
            Return GetTable(sql & " ORDER BY PROCEDUREMAST.PDC_DESC", MhCode, OuCode, SchemeCode, SearchVal, PcCode)
        End Function

        Public Function GetLabList(ByVal SearchVal As String) As DataTable
            Return GetTable("SELECT LB_CODE, LBC_DESC FROM LAB WHERE LBC_DESC LIKE '%' || @p0 || '%' ORDER BY LBC_DESC", SearchVal)
        End Function

        Public Function GetDatatableForCustomer(ByVal sWhere As String) As DataTable
            ' The caller's fragment forms the entire condition and is spliced in verbatim.
            Return GetTable("SELECT CU_CODE, CUC_NAME, CUC_GSTIN, CUC_APPLYIGST, CUC_BLACKLISTED FROM CUSTOMER WHERE " & sWhere & " ORDER BY CUC_NAME")
        End Function

        ''' <summary>
        ''' Packages matching the fragment; a payment type, when given, keeps only the packages sold
        ''' for it.
        ''' </summary>
        Public Function GetDatatableForPackage(ByVal sWhere As String, ByVal PaymentType As String) As DataTable
            ' The payment-type condition is appended only for a non-empty type. PaymentType is
            ' passed as @p0 either way.
            If PaymentType <> "" Then sWhere &= " AND PKC_PAYMENTTYPE = @p0"
            Return GetTable("SELECT PK_CODE, PKC_DESC FROM PACKAGEMAST WHERE " & sWhere & " ORDER BY PKC_DESC", PaymentType)
        End Function

        Public Function GetOutlets(ByVal MhCode As String) As DataTable
            ' The description is aliased BCC_DESC so callers read the same column name as from
            ' GetUserWiseOutlets.
            Return GetTable("SELECT OU_CODE, OUC_DESC AS BCC_DESC FROM OUTLET WHERE MH_CODE = @p0 ORDER BY OUC_DESC", MhCode)
        End Function

        Public Function GetUserWiseOutlets(ByVal MhCode As String, ByVal UserCode As String) As DataTable
            ' The join keeps only outlets that USEROUTLET links to this user.
            Return GetTable("SELECT OUTLET.OU_CODE, OUTLET.OUC_DESC AS BCC_DESC FROM OUTLET JOIN USEROUTLET ON USEROUTLET.OU_CODE = OUTLET.OU_CODE WHERE OUTLET.MH_CODE = @p0 AND USEROUTLET.US_CODE = @p1 ORDER BY OUTLET.OUC_DESC", MhCode, UserCode)
        End Function

        Public Function GetCounter(ByVal MhCode As String) As DataTable
            Return GetTable("SELECT CN_CODE, BCC_OPCNCODE, CNC_DESC FROM BILLCOUNTER WHERE MH_CODE = @p0 ORDER BY CNC_DESC", MhCode)
        End Function

        Public Function GetOPD(ByVal OuCode As String) As DataTable
            ' The left join still returns the outlet row when it has no OPD master record;
            ' OPDC_DESC is then null.
            Return GetTable("SELECT OUTLET.BCC_OPDCODE, OPDMASTER.OPDC_DESC, OUTLET.OUTLETWISE_ITEMS FROM OUTLET LEFT JOIN OPDMASTER ON OPDMASTER.OPDC_CODE = OUTLET.BCC_OPDCODE WHERE OUTLET.OU_CODE = @p0", OuCode)
        End Function

        Public Function BL_CommonProcedure(ByVal sWhere As String) As DataTable
            ' The whole condition comes from the caller, and there is no ORDER BY, so rows arrive
            ' in whatever order the database returns them.
            Return GetTable("SELECT CO_CODE, COC_DESC FROM COMMONPROCEDUREMAST WHERE " & sWhere)
        End Function

        ''' <summary>
        ''' Bills with their patient and doctor, for a fragment that starts with "and".
        ''' </summary>
        Public Function BL_DashBoard(ByVal sWhere As String) As DataTable
            ' WHERE 1 = 1 lets the fragment start with "and". The patient join drops bills without
            ' a patient row, while salutation and doctor are optional. Rows are ordered by date,
            ' then bill number.
            Return GetTable("SELECT BILLMAST.BMD_DATE, BILLMAST.BM_NO, BILLMAST.BMC_SLNO, BILLMAST.BMC_CACR, BILLMAST.BMC_IPOP, BILLMAST.BMC_CANCEL, BILLMAST.BMN_NETAMT," &
                " BILLMAST.BMD_COLLDATE, BILLMAST.PT_NO, PATIENT.PATIENTPHOTO, SALUTATION.SAC_ALIAS, PATIENT.PTC_PTNAME AS PTC_NAME, BILLMAST.DO_CODE, DOCTOR.DOC_NAME" &
                " FROM BILLMAST JOIN PATIENT ON PATIENT.PT_NO = BILLMAST.PT_NO LEFT JOIN SALUTATION ON SALUTATION.SA_CODE = PATIENT.SA_CODE" &
                " LEFT JOIN DOCTOR ON DOCTOR.DO_CODE = BILLMAST.DO_CODE WHERE 1 = 1 " & sWhere & " ORDER BY BILLMAST.BMD_DATE, BILLMAST.BM_NO")
        End Function

        ''' <summary>
        ''' Procedure requests still waiting for a bill, for a fragment that starts with "and".
        ''' </summary>
        Public Function RetrieveAsDt(ByVal sWhere As String, ByVal Mode As String) As DataTable
            ' The same 1 = 1 pattern lets the fragment start with "and". Every column of
            ' PATPROCDREQMST is returned.
            Return GetTable("SELECT * FROM PATPROCDREQMST WHERE 1 = 1 " & sWhere)
        End Function

        Public Function GetOutletNameAndCode(ByVal MhCode As String, ByVal sWhere As String) As DataTable
            ' The hospital is bound as a parameter and the fragment follows AND, so the fragment
            ' must be a complete condition on its own.
            Return GetTable("SELECT OUC_DESC, OU_CODE FROM OUTLET WHERE MH_CODE = @p0 AND " & sWhere & " ORDER BY OUC_DESC", MhCode)
        End Function

        Public Function GetItemCategoryNameAndCode(ByVal sWhere As String) As DataTable
            Return GetTable("SELECT MCC_DESC, MC_CODE FROM ITEMCATEGORY WHERE " & sWhere & " ORDER BY MCC_DESC")
        End Function

        Public Function GetSchemeDetailsForDiscPatient(ByVal BmcSlno As String, ByVal MhCode As String) As DataTable
            ' Only bills with this serial number in this hospital that carry a scheme code are
            ' returned.
            Return GetTable("SELECT SC_CODE, INS_SLNO FROM BILLMAST WHERE BMC_SLNO = @p0 AND MH_CODE = @p1 AND SC_CODE IS NOT NULL", BmcSlno, MhCode)
        End Function

        Public Function GetTotPrevDiscAmt(ByVal BmcSlno As String, ByVal MhCode As String) As Decimal
            ' The aggregate always yields exactly one row, and NVL turns an empty sum into 0, so
            ' Rows(0)(0) always converts. For example, discounts of 10 and 15 give 25.
            Return CDec(GetTable("SELECT NVL(SUM(BMN_DISCAMT), 0) FROM BILLMAST WHERE BMC_SLNO = @p0 AND MH_CODE = @p1", BmcSlno, MhCode).Rows(0)(0))
        End Function

        ''' <summary>
        ''' Marks the bill cancelled (BMC_CANCEL = 'C') with the user and the remarks.
        ''' </summary>
        Public Function Bl_BillCancel(ByVal BmcSlno As String, ByVal UserCode As String, ByVal Remarks As String, ByVal PtNo As String, ByVal DiscAmt As Decimal, ByVal ServiceChargeAmt As Decimal, ByVal SalEntry As String, ByVal SchemeCode As String, ByVal InsSlno As String, ByVal BillNo As String, ByVal Reason As String) As String
            ' The cancel date comes from the database's SYSDATE. When Execute returns 0, the
            ' caller gets "Bill not found" instead of "Bill cancelled".
            If Execute("UPDATE BILLMAST SET BMC_CANCEL = 'C', BMC_CANCELUSER = @p1, BMC_CANCELREMARKS = @p2, BMD_CANCELDATE = SYSDATE WHERE BMC_SLNO = @p0", BmcSlno, UserCode, Remarks) = 0 Then Return "Bill not found"
            Return "Bill cancelled"
        End Function

    End Class

End Namespace
