Imports Xunit

''' <summary>
''' The billing screen's jobs, each through the page as the client calls it.
''' </summary>
Public Class BillingTests
    Inherits SiteTest

    ''' <summary>
    ''' Inserts one BILLMAST row for hospital MH1, user U1, doctor D1, scheme SC1 and insurance
    ''' INS1. Type fills BMC_CACR and IpOp fills BMC_IPOP. A Day left at Nothing is the zero date,
    ''' which is read as "not given" and replaced by the current time, so a bill is dated today
    ''' unless a day is passed.
    ''' </summary>
    Private Shared Sub Bill(ByVal Slno As String, ByVal BillNo As String, ByVal Type As String, ByVal IpOp As String, ByVal NetAmount As Decimal, Optional ByVal OuCode As String = "OU1", Optional ByVal PtNo As String = "PT000012", Optional ByVal Day As Date = Nothing)
        ' The values fill @p0 to @p7 by position, so their order follows the placeholders, not the
        ' column list: the date comes third and NetAmount last.
        Sql("INSERT INTO BILLMAST (BMC_SLNO, BM_NO, BMD_DATE, MH_CODE, OU_CODE, US_CODE, PT_NO, DO_CODE, BMC_CACR, BMC_IPOP, BMN_NETAMT, SC_CODE, INS_SLNO) VALUES (@p0, @p1, @p2, 'MH1', @p3, 'U1', @p4, 'D1', @p5, @p6, @p7, 'SC1', 'INS1')",
            Slno, BillNo, If(Day = Nothing, DateTime.Now, Day), OuCode, PtNo, Type, IpOp, NetAmount)
    End Sub

    ''' <summary>Signs in and chooses hospital MH1, outlet OuCode and counter CN1, as the billing screen does first.</summary>
    Private Sub OpenCounter(Optional ByVal Outletwise As String = "N", Optional ByVal OuCode As String = "OU1")
        ' SignIn comes first because the page refuses any request without a session user.
        ' BL_SetMHCode then stores the hospital, outlet and counter that the search, dashboard and
        ' cancel calls below depend on.
        SignIn()
        Ask("BL_SetMHCode", "MH_Code", "MH1", "Out_Code", OuCode, "CounterCode", "CN1", "outletwise", Outletwise, "outletname", "Main")
    End Sub

    ''' <summary>BL-Search with every parameter the client sends.</summary>
    Private Function Search(Optional ByVal FromDate As String = "", Optional ByVal BillNo As String = "", Optional ByVal ToDate As String = "", Optional ByVal PtNo As String = "", Optional ByVal PtName As String = "", Optional ByVal BillValue As String = "") As String
        ' Type and Status always go empty. With both dates empty, the page searches today only,
        ' which is why the three-day-old bill 1003 is missing from an unfiltered search.
        Return Ask("BL-Search", "Date", FromDate, "billno", BillNo, "TDate", ToDate, "Type", "", "Status", "", "ptno", PtNo, "ptname", PtName, "BillValue", BillValue)
    End Function

    ''' <summary>
    ''' The LAB row exists, yet without SignIn the page answers nothing but the expiry message.
    ''' </summary>
    <Fact>
    Public Sub WithoutSignInEveryRequestIsRefused()
        Row("LAB", "L1", "Main Lab")
        Assert.Equal("Session Expired.", Ask("Billing_GetLabList", "searchval", "lab"))
    End Sub

    <Fact>
    Public Sub GetCustomerListsMatchingCustomersAndMarksTheBlacklisted()
        Row("CUSTOMER", "CU1", "ACME CORP", "GST1", "N", "N")
        Row("CUSTOMER", "CU2", "ACME O'BRIEN", "GST2", "Y", "Y")
        Row("CUSTOMER", "CU3", "OTHER", "GST3", "N", "N")
        SignIn()
        Dim html As String = Ask("Billing-GetCustomer", "Word", "acme")
        ' Inside the JavaScript call the name is URL-encoded (space to +, quote to %27), while the
        ' link text keeps the stored name with the matched word highlighted. CU2's flag values add
        ' the Blacklisted span.
        Assert.Contains("InsertCustomer('ACME+CORP','CU1','GST1','N');""><span class='highlight'>ACME</span> CORP</a>", html)
        Assert.Contains("InsertCustomer('ACME+O%27BRIEN','CU2','GST2','Y');""><span class='highlight'>ACME</span> O'BRIEN<span class='Blacklisted'>Blacklisted</span>", html)
        ' OTHER does not contain acme, so two items are listed.
        Assert.Equal(2, Count(html, "<li>"))
        ' A customer code narrows the list to that customer, and the control id is passed on.
        html = Ask("Billing-GetCustomer", "Word", "acme", "CustCode", "CU1", "ctrlId", "txtCust")
        ' When ctrlId is given, the control id becomes the call's second argument, ahead of the
        ' customer code.
        Assert.Contains("InsertCustomer('ACME+CORP','txtCust','CU1','GST1','N')", html)
        Assert.Equal(1, Count(html, "<li>"))
    End Sub

    <Fact>
    Public Sub GetPackageListsPackagesByCodeAndPaymentType()
        Row("PACKAGEMAST", "PK1", "HEALTH CHECK", "CASH")
        Row("PACKAGEMAST", "PK2", "HEALTH PLUS", "CREDIT")
        SignIn()
        Dim html As String = Ask("Billing-GetPackage", "Word", "health")
        ' Unlike customer names, package names reach InsertPackage without URL-encoding.
        Assert.Contains("InsertPackage('HEALTH CHECK','PK1');""><span class='highlight'>HEALTH</span> CHECK", html)
        Assert.Contains("InsertPackage('HEALTH PLUS','PK2')", html)
        html = Ask("Billing-GetPackage", "Word", "health", "PacCode", "PK2", "ctrlId", "c1")
        Assert.Equal(1, Count(html, "<li>"))
        Assert.Contains("InsertPackage('HEALTH PLUS','c1','PK2')", html)
        ' paymentType keeps only packages whose payment column matches, so only PK1 (CASH)
        ' remains.
        html = Ask("Billing-GetPackage", "Word", "health", "paymentType", "CASH")
        Assert.Equal(1, Count(html, "<li>"))
        Assert.Contains("'PK1'", html)
    End Sub

    <Fact>
    Public Sub GetPatientTypeListsTheTypesMatchingTheWord()
        Row("PATIENTTYPE", "GEN", "General")
        Row("PATIENTTYPE", "INS", "Insured")
        SignIn()
        Dim html As String = Ask("Billing_GetPatientType", "Word", "gen")
        ' The match ignores case, but the highlight keeps the stored text, Gen.
        Assert.Contains("InsertPatientType('General','GEN');""><span class='highlight'>Gen</span>eral", html)
        Assert.DoesNotContain("Insured", html)
    End Sub

    <Fact>
    Public Sub GetSalutationListsAliasesWithTheirSex()
        Patients()
        SignIn()
        ' Mrs. also contains mr, so both aliases are listed, each with its sex code as the last
        ' argument.
        Dim html As String = Ask("Billing_GetSalutation", "Word", "mr", "ctrlId", "ddl")
        Assert.Contains("InsertSalutation('Mr.','ddl','S1','M');""><span class='highlight'>Mr</span>.", html)
        Assert.Contains("InsertSalutation('Mrs.','ddl','S2','F')", html)
    End Sub

    ''' <summary>
    ''' In this fixture, P1 to P3 belong to MH1 and P4 to MH2. P2 sits at outlet OU2 and P3 in
    ''' category PC2, so outlet or category filters drop them. Scheme SC1 prices P1 at 100 against
    ''' its own rate of 150.
    ''' </summary>
    Private Sub Procedures()
        Row("PROCEDURECATEGORY", "PC1", "Radiology", "R")
        Row("PROCEDURECATEGORY", "PC2", "Lab", "L")
        Row("PROCEDUREMAST", "P1", "X-RAY CHEST", "XRC", "PC1", "71045", "MH1", "OU1", 150D)
        Row("PROCEDUREMAST", "P2", "X-RAY HAND", "XRH", "PC1", "73120", "MH1", "OU2", 120D)
        Row("PROCEDUREMAST", "P3", "X-RAY SKULL", "XRS", "PC2", "70250", "MH1", "OU1", 90D)
        Row("PROCEDUREMAST", "P4", "X-RAY FOOT", "XRF", "PC1", "73620", "MH2", "OU1", 70D)
        Row("SCHEME", "SC1", "Star Health", "Y")
        Row("SCHEMEPROCEDURE", "SC1", "P1", 100D)
    End Sub

    <Fact>
    Public Sub GetProcedureListListsTheHospitalsProceduresAtTheirOwnRates()
        Procedures()
        ' P5 has a null code and a quote in its name; it serves the last search in this fact.
        Row("PROCEDUREMAST", "P5", "O'NEIL SPLINT", "ONS", "PC1", Nothing, "MH1", "OU1", 40D)
        SignIn()
        Dim html As String = Ask("Billing-GetProcedureList", "MhCode", "MH1", "OuCode", "OU1", "searchval", "x-ray")
        ' The name is URL-encoded and the rate shown with two decimals. Without a scheme, both
        ' flags are N and the scheme slot is empty.
        Assert.Contains("InsertProcList('XRC','X-RAY+CHEST','P1','150.00','Radiology','N','N','1','150.00','", html)
        Assert.Contains("'','71045','R');""><span class='highlight'>X-RAY</span> CHEST", html)
        Assert.Contains("InsertProcList('XRH','X-RAY+HAND','P2','120.00'", html)
        ' P1, P2 and P3 match while P4 belongs to another hospital. P2 is listed although its
        ' outlet is OU2, so OuCode alone does not narrow this list.
        Assert.Equal(3, Count(html, "<li>"))
        ' The page doubles a typed quote; the search still finds the name.
        Assert.Contains("'P5'", Ask("Billing-GetProcedureList", "MhCode", "MH1", "OuCode", "OU1", "searchval", "o'neil"))
    End Sub

    <Fact>
    Public Sub GetProcedureListBySchemeCodePricesAndFiltersByTheScheme()
        Procedures()
        SignIn()
        Dim html As String = Ask("Billing-GetProcedureListBySchemeCode", "MhCode", "MH1", "OuCode", "OU1", "schemeCode", "SC1", "schemeonly", "N", "outletwiseitem", "N", "searchval", "x-ray", "aliasentry", "N", "catselstatus", "N")
        ' P1 takes the scheme rate of 100, both flags turn Y, and SC1 is passed on. P2, outside
        ' the scheme, keeps 120 and N flags.
        Assert.Contains("InsertProcList('XRC','X-RAY+CHEST','P1','100.00','Radiology','Y','Y','1','100.00','", html)
        Assert.Contains("'SC1','71045','R');", html)
        Assert.Contains("InsertProcList('XRH','X-RAY+HAND','P2','120.00','Radiology','N','N'", html)
        Assert.Equal(3, Count(html, "<li>"))
        ' This helper always filters to category PC1, so P3 never appears. Its arguments switch
        ' scheme-only, outlet-wise and alias search.
        Dim only As Func(Of String, String, String, String, String) = Function(schemeonly, outletwise, aliasentry, search) Ask("Billing-GetProcedureListBySchemeCode", "MhCode", "MH1", "OuCode", "OU1", "schemeCode", "SC1", "schemeonly", schemeonly, "outletwiseitem", outletwise, "searchval", search, "aliasentry", aliasentry, "catselstatus", "Y", "pccode", "PC1")
        ' Scheme-only leaves P1, the only PC1 procedure with a scheme rate.
        Assert.Equal(1, Count(only("Y", "N", "N", "x-ray"), "<li>"))
        ' Outlet-wise drops P2, which sits at OU2, leaving P1.
        html = only("N", "Y", "N", "x-ray")
        Assert.Equal(1, Count(html, "<li>"))
        Assert.Contains("'P1'", html)
        ' With alias search on, XRH finds P2 by its alias. By name it finds nothing, and the page
        ' says No Data Found.
        Assert.Contains("'P2'", only("N", "N", "Y", "XRH"))
        Assert.Contains("No Data Found", only("N", "N", "N", "XRH"))
    End Sub

    <Fact>
    Public Sub GetProcedureAliasListListsByAlias()
        Procedures()
        SignIn()
        ' The search runs on the alias: xr matches XRC, XRH and XRS. The link text is the alias
        ' rather than the name.
        Dim html As String = Ask("Billing-GetProcedureAliasList", "MhCode", "MH1", "OuCode", "OU1", "searchval", "xr")
        ' InsertProcCodeList carries one more flag after the rates. It is N here and Y in the
        ' scheme call with aliasbased Y below.
        Assert.Contains("InsertProcCodeList('XRC','X-RAY+CHEST','P1','150.00','Radiology','N','N','1','150.00','N','", html)
        Assert.Contains("','R');""><span class='highlight'>XR</span>C</a>", html)
        Assert.Equal(3, Count(html, "<li>"))
    End Sub

    <Fact>
    Public Sub GetProcedureAliasListBySchemeCodePricesAndFiltersByTheScheme()
        Procedures()
        SignIn()
        Dim html As String = Ask("Billing-GetProcedureAleasListBySchemeCode", "MhCode", "MH1", "OuCode", "OU1", "schemeCode", "SC1", "ipop", "O", "outletwiseitem", "N", "aliasbased", "Y", "categseletion", "N", "searchval", "xr")
        Assert.Contains("InsertProcCodeList('XRC','X-RAY+CHEST','P1','100.00','Radiology','Y','Y','1','100.00','Y','", html)
        Assert.Equal(3, Count(html, "<li>"))
        ' Outlet-wise plus category PC1 and a name search leave only P1: P2 is at OU2 and P3 is in
        ' PC2.
        html = Ask("Billing-GetProcedureAleasListBySchemeCode", "MhCode", "MH1", "OuCode", "OU1", "schemeCode", "SC1", "ipop", "O", "outletwiseitem", "Y", "aliasbased", "N", "categseletion", "Y", "pccode", "PC1", "searchval", "x-ray")
        Assert.Equal(1, Count(html, "<li>"))
        Assert.Contains("'P1'", html)
    End Sub

    <Fact>
    Public Sub GetLabListListsLabsOrSaysNoDataFound()
        Row("LAB", "L1", "Main Lab")
        Row("LAB", "L2", "Micro Lab")
        Row("LAB", "L3", "Children's Lab")
        SignIn()
        Dim html As String = Ask("Billing_GetLabList", "searchval", "lab")
        Assert.Contains("InsertLabList('Children\u0027s Lab','L3')", html)
        Assert.Contains("InsertLabList('Main Lab','L1');"">Main <span class='highlight'>Lab</span>", html)
        Assert.Contains("InsertLabList('Micro Lab','L2')", html)
        ' A word that matches no lab gives No Data Found rather than an empty answer.
        Assert.Contains("No Data Found", Ask("Billing_GetLabList", "searchval", "xyz"))
    End Sub

    <Fact>
    Public Sub DiscountAuthorityListsGiveTheirTwoClientCalls()
        Row("DISCAUTHORITY", "DA1", "Medical Director")
        Row("DISCAUTHORITY", "DA2", "Finance Director")
        Row("DISCAUTHORITY", "DA3", "Director's Office")
        SignIn()
        ' Both actions read the same authorities and differ only in the JavaScript function each
        ' list item calls.
        Dim html As String = Ask("Billing_GetDiscAuthorityList", "searchval", "dir")
        Assert.Contains("InsertDiscountAuthorityList('Director\u0027s Office','DA3')", html)
        Assert.Contains("InsertDiscountAuthorityList('Finance Director','DA2');"">Finance <span class='highlight'>Dir</span>ector", html)
        Assert.Contains("InsertDiscountAuthorityList('Medical Director','DA1')", html)
        html = Ask("Billing_GetAuthority", "searchval", "dir")
        Assert.Contains("InsertAuthority('Finance Director','DA2')", html)
        Assert.Contains("InsertAuthority('Medical Director','DA1')", html)
    End Sub

    <Fact>
    Public Sub DiscountCategoryListsGiveTheirTwoClientCalls()
        Row("DISCCATEGORY", "DC1", "Staff Discount")
        Row("DISCCATEGORY", "DC2", "Senior Discount")
        SignIn()
        Dim html As String = Ask("Billing_GetDiscCategoryList", "searchval", "disc")
        Assert.Contains("InsertDiscountCategoryList('Senior Discount','DC2');"">Senior <span class='highlight'>Disc</span>ount", html)
        Assert.Contains("InsertDiscountCategoryList('Staff Discount','DC1')", html)
        ' The category pair works the same way, switching between InsertDiscountCategoryList and
        ' InsertCategory.
        html = Ask("Billing_GetCategory", "searchval", "disc")
        Assert.Contains("InsertCategory('Senior Discount','DC2')", html)
        Assert.Contains("InsertCategory('Staff Discount','DC1')", html)
    End Sub

    <Fact>
    Public Sub GetReferenceDoctorListsDoctors()
        Row("DOCTOR", "D1", "Dr Anand")
        Row("DOCTOR", "D2", "Dr Anita")
        Row("DOCTOR", "D3", "Dr Bose")
        SignIn()
        ' Anand does not contain ani, so only Anita is listed and highlighted. Dr then matches all
        ' three doctors.
        Dim html As String = Ask("Billing_GetReferenceDoctor", "Word", "ani")
        Assert.Contains("InsertRefDoctor('Dr Anita','D2');"">Dr <span class='highlight'>Ani</span>ta", html)
        html = Ask("Billing_GetReferenceDoctor", "Word", "dr")
        Assert.Equal(3, Count(html, "<li>"))
    End Sub

    ''' <summary>
    ''' In this fixture, OU1 and OU2 belong to MH1 and OU3 to MH2. Only OU1 has an OPD and a Y flag,
    ''' and USEROUTLET grants user U1 OU2 alone.
    ''' </summary>
    Private Sub Outlets()
        Row("OPDMASTER", "OPD1", "General OPD", "GEN")
        Row("OUTLET", "OU1", "MH1", "Main Billing", "OPD1", "Y")
        Row("OUTLET", "OU2", "MH1", "Pharmacy Billing", "N", "N")
        Row("OUTLET", "OU3", "MH2", "Other Billing", "N", "N")
        Row("USEROUTLET", "U1", "OU2")
    End Sub

    <Fact>
    Public Sub SetBLOutLetListsTheHospitalsOrTheUsersOutlets()
        Outlets()
        SignIn()
        Dim html As String = Ask("BL_SetBLOutLet", "MHCODE", "MH1", "UserOutlet", "N")
        ' The option list opens with a placeholder of value 0, and OU3 is missing because it
        ' belongs to MH2.
        Assert.Contains("<Option value=0>--Select an outlet--</Option>", html)
        Assert.Contains("<Option value=OU1>Main Billing</Option>", html)
        Assert.Contains("<Option value=OU2>Pharmacy Billing</Option>", html)
        Assert.DoesNotContain("OU3", html)
        ' UserOutlet Y lists the user's own outlets instead of the hospital's, which here is OU2
        ' only.
        html = Ask("BL_SetBLOutLet", "MHCODE", "MH1", "UserOutlet", "Y")
        Assert.DoesNotContain("OU1", html)
        Assert.Contains("OU2", html)
    End Sub

    <Fact>
    Public Sub SetBLCounterListsTheHospitalsCounters()
        Row("BILLCOUNTER", "CN1", "MH1", "Counter 1", "OPC1")
        Row("BILLCOUNTER", "CN2", "MH1", "Counter 2", "OPC2")
        SignIn()
        Dim html As String = Ask("BL_SetBLCounter", "MHCODE", "MH1")
        ' The counter's fourth column reaches the option as data-opcncode.
        Assert.Contains("<Option value=CN1 data-opcncode='OPC1'>Counter 1</Option>", html)
        Assert.Contains("<Option value=CN2 data-opcncode='OPC2'>Counter 2</Option>", html)
    End Sub

    <Fact>
    Public Sub SetBLOPDShowsTheOutletsOPD()
        Outlets()
        SignIn()
        ' OU1 has OPD1, so its name appears in the label, and the hidden input carries the
        ' outlet's Y flag.
        Dim html As String = Ask("BL_SetBLOPD", "oucode", "OU1")
        Assert.Contains("<span id='DoctorContentPlaceHolder_lblopd' >General OPD</span>", html)
        Assert.Contains("<input id='OPDcode' type='hidden'", html)
        Assert.Contains("value='Y' />", html)
        ' OU2 has no OPD, so there is no label, and the hidden value is N.
        html = Ask("BL_SetBLOPD", "oucode", "OU2")
        Assert.DoesNotContain("OPD", html)
        Assert.Contains("value='N' />", html)
    End Sub

    <Fact>
    Public Sub LoadPatientInfoExpandsTheTypedNumber()
        Patients()
        SignIn()
        ' The typed 12 expands to PT000012. The photo path joins the image folder with a
        ' backslash, and the age lists years, months and days.
        Dim html As String = Ask("BL-LoadPatientInfo", "pt_no", "12")
        Assert.Contains("<div id='lblPatId' style='color: rgb(255, 0, 41);'>PT000012</div>", html)
        Assert.Contains(">John Smith </div>", html)
        Assert.Contains("src='/CAS/Images\PatientPhoto\john.jpg'", html)
        Assert.Contains("<div id='lblPatAge'>Male/ 45 Years, 2 Months, 3 Days</div>", html)
        ' After Oneil(), the quote and ampersand in the name and photo file come out HTML-encoded.
        Oneil()
        html = Ask("BL-LoadPatientInfo", "pt_no", "12")
        Assert.Contains(">John O&#39;neil &amp; Son </div>", html)
        Assert.Contains("src='/CAS/Images\PatientPhoto\o&#39;neil.jpg'", html)
    End Sub

    <Fact>
    Public Sub LoadPatientInfoNamesEachGenderAndShowsOnlyNonZeroAgeParts()
        Patients()
        ' The three numbers after the photo give years, months and days. Zero parts are left out
        ' of the age text, and sex codes F, T and U read Female, Transgender and Other.
        Row("PATIENT", "PT000014", "S1", "ALEX", "T", Nothing, "", Nothing, 0, 0, 9, "GEN", "")
        Row("PATIENT", "PT000015", "S1", "SAM", "U", Nothing, "", Nothing, 3, 0, 0, "GEN", "")
        SignIn()
        Assert.Contains("<div id='lblPatAge'>Female/ 5 Months</div>", Ask("BL-LoadPatientInfo", "pt_no", "PT000013"))
        Assert.Contains("<div id='lblPatAge'>Transgender/ 9 Days</div>", Ask("BL-LoadPatientInfo", "pt_no", "14"))
        Assert.Contains("<div id='lblPatAge'>Other/ 3 Years</div>", Ask("BL-LoadPatientInfo", "pt_no", "15"))
        ' A number that matches no patient gives an empty answer.
        Assert.Equal("", Ask("BL-LoadPatientInfo", "pt_no", "99"))
    End Sub

    <Fact>
    Public Sub CommonProcedureListsBillingProcedures()
        Row("COMMONPROCEDUREMAST", "CO1", "DRESSING", "B")
        Row("COMMONPROCEDUREMAST", "CO2", "DRESSING LARGE", "B")
        Row("COMMONPROCEDUREMAST", "CO3", "DRESSING EMR", "E")
        SignIn()
        ' Type BL keeps only rows marked B, so CO3, marked E, is dropped. Without Type, all three
        ' dressing rows come back.
        Dim html As String = Ask("BL_CommonProcedure", "Word", "dress", "Type", "BL")
        Assert.Contains("InsertCommonprocedure('DRESSING','CO1');""><span class='highlight'>DRESS</span>ING</a>", html)
        Assert.Contains("InsertCommonprocedure('DRESSING LARGE','CO2')", html)
        Assert.DoesNotContain("CO3", html)
        Assert.Equal(3, Count(Ask("BL_CommonProcedure", "Word", "dress"), "<li>"))
        ' Here a word that matches nothing answers an empty string, unlike the lab and procedure
        ' lists.
        Assert.Equal("", Ask("BL_CommonProcedure", "Word", "xyz"))
    End Sub

    <Fact>
    Public Sub ParamGetOutletListsTheHospitalsOutletsAndHighlightsEncodedWords()
        Outlets()
        Row("OUTLET", "OU4", "MH1", "X-Ray & Scan", "N", "N")
        SignIn()
        Dim html As String = Ask("Param_GetOutlet", "MhCode", "MH1", "searchval", "billing")
        Assert.Contains("<li><a href=""javascript:InsertOutlet('Main Billing','OU1');"">Main <span class='highlight'>Billing</span></a></li>", html)
        Assert.Contains("InsertOutlet('Pharmacy Billing','OU2')", html)
        Assert.DoesNotContain("OU3", html)
        ' The word is matched against the HTML-encoded name, so "& s" highlights "&amp; S" in
        ' X-Ray & Scan.
        Assert.Contains("X-Ray <span class='highlight'>&amp; S</span>can", Ask("Param_GetOutlet", "MhCode", "MH1", "searchval", "& s"))
    End Sub

    <Fact>
    Public Sub ParamGetCategoryListsItemCategories()
        Row("ITEMCATEGORY", "MC1", "Drugs")
        Row("ITEMCATEGORY", "MC2", "Drapes")
        SignIn()
        Dim html As String = Ask("Param_GetCategory", "searchval", "dr")
        Assert.Contains("<li><a href=""javascript:InsertCategory('Drapes','MC2');""><span class='highlight'>Dr</span>apes</a></li>", html)
        Assert.Contains("InsertCategory('Drugs','MC1')", html)
    End Sub

    <Fact>
    Public Sub SetMHCodeChoosesTheOutletThatSearchAndDashBoardShow()
        Patients()
        Bill("B1", "1001", "C", "O", 100D)
        Bill("B2", "1002", "C", "O", 50D, "OU2")
        ' The counter is opened on OU2, so only that outlet's bill 1002 and its 50.00 total show.
        OpenCounter(OuCode:="OU2")
        Dim html As String = Search()
        Assert.Contains(">1002 <", html)
        Assert.DoesNotContain(">1001 <", html)
        Assert.Contains("<td align ='right' style='padding-right:3%;'>50.00</td>", Ask("BL-DashBoard", "Type", "", "Date", ""))
    End Sub

    <Fact>
    Public Sub DashBoardTotalsAndCountsEachBillType()
        Patients()
        Bill("B1", "1", "O", "O", 10D)
        Bill("B2", "2", "C", "O", 20D)
        Bill("B3", "3", "C", "O", 25D)
        Bill("B4", "4", "R", "I", 40D)
        Bill("B5", "5", "M", "O", 50D)
        Bill("B6", "6", "I", "I", 60D)
        Bill("B7", "7", "C", "O", 99D, Day:=DateTime.Today.AddDays(-1))
        Row("PATPROCDREQMST", "R1", "PT000012", "MH1", "OU1", Nothing, DateTime.Today)
        Row("PATPROCDREQMST", "R2", "PT000012", "MH1", "OU9", Nothing, DateTime.Today)
        Row("PATPROCDREQMST", "R3", "PT000012", "MH1", "OU1", "PK1", DateTime.Today)
        OpenCounter()
        ' Six of today's bills count; B7 is yesterday's and is left out. Cash bills, type C, count
        ' 2 and total 20 + 25 = 45.00.
        Dim html As String = Ask("BL-DashBoard", "Type", "", "Date", "")
        Dim counts As String = "<td align ='right' style='width:20%;padding-right:3%;'>"
        Dim totals As String = "<td align ='right' style='padding-right:3%;'>"
        ' Each row pairs a count cell and a total cell, split by spacer cells. OP Credit holds B1
        ' alone: 1 and 10.00.
        Assert.Contains("OP Credit</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & counts & "1</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & totals & "10.00</td>", html)
        Assert.Contains("Cash Bill</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & counts & "2</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & totals & "45.00</td>", html)
        Assert.Contains(counts & "1</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & totals & "40.00</td>", html)
        Assert.Contains(counts & "1</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & totals & "50.00</td>", html)
        Assert.Contains(counts & "1</td>" & vbLf & "<td style='width:5px'></td>" & vbLf & totals & "60.00</td>", html)
        ' Bills, OP bills, IP bills, credit, cash, complimentary, pending requests, emergency.
        Assert.Equal("6 4 2 1 2 1 3 0", Summary(html))
        ' Outlet-wise billing counts only the outlet's own requests that belong to no package.
        OpenCounter("Y")
        ' R2 is at OU9 and R3 carries package PK1, so only R1 remains and the seventh figure drops
        ' from 3 to 1.
        Assert.Equal("6 4 2 1 2 1 1 0", Summary(Ask("BL-DashBoard", "Type", "", "Date", "")))
        ' Another day's dashboard holds that day's bills.
        Assert.Contains(totals & "99.00</td>", Ask("BL-DashBoard", "Type", "", "Date", Day(-1)))
    End Sub

    <Fact>
    Public Sub SearchListsTheUsersBillsNarrowedByEachFilter()
        Patients()
        Bill("B1", "1001", "C", "O", 100.5D)
        Bill("B2", "1002", "R", "I", 200D, PtNo:="PT000013")
        Bill("B3", "1003", "C", "O", 30D, Day:=DateTime.Today.AddDays(-3))
        Row("DOCTOR", "D1", "Dr Anand")
        OpenCounter()
        ' Only today's bills appear: B1 and B2 show, while B3, dated three days back, does not.
        Dim html As String = Search()
        Assert.Contains("<td style=''>1001 <input id='slno' type='hidden'  data-slno='B1' class ='noclass' />", html)
        Assert.Contains("<td style=''>Cash Bill</td>", html)
        ' The search builds the photo path with forward slashes, unlike the patient panel. It
        ' prints the patient as the salutation plus the upper-cased name.
        Assert.Contains("<img src='/CAS/Images/PatientPhoto/john.jpg' style='width:20px;height:auto;' id='imgPatient' class='PLink' data-ptno='PT000012'   data-docode='D1'/>", html)
        Assert.Contains("<span class='spnPatientName'>Mr. JOHN SMITH</span>", html)
        Assert.Contains("<td style='text-align:right;'>100.50</td>", html)
        Assert.Contains("<span class='spnPatientName'>Dr Anand</span>", html)
        Assert.Contains("<td style=''>IP</td>", html)
        Assert.Contains("<div class='Consulted RowLegend'>Billed</div>", html)
        Assert.DoesNotContain(">1003 <", html)
        ' Bills, cash, credit, OP credit, IP credit, complimentary, pending requests, emergency.
        Assert.Equal("2 1 1 0 0 0 0 0", Summary(html))
        html = Search(BillNo:="1002")
        Assert.Contains(">1002 <", html)
        Assert.DoesNotContain(">1001 <", html)
        ' 13 expands to PT000013, which is echoed in hdnConvertPtNo and leaves only that patient's
        ' bill.
        html = Search(PtNo:="13")
        Assert.Contains("<input type='hidden' id='hdnConvertPtNo' value='PT000013'/>", html)
        Assert.DoesNotContain(">1001 <", html)
        Assert.DoesNotContain(">1001 <", Search(PtName:="mary"))
        ' BillValue C keeps the cash bill 1001 and drops 1002, whose type is R.
        html = Search(BillValue:="C")
        Assert.Contains(">1001 <", html)
        Assert.DoesNotContain(">1002 <", html)
        ' An unknown bill number gives the No Bills ! message instead of rows.
        Assert.Contains("No Bills !", Search(BillNo:="9999"))
        ' A range takes the bills of every day in it.
        Assert.Contains(">1003 <", Search(Day(-3), "", Day()))
        Oneil()
        html = Search()
        Assert.Contains("<span class='spnPatientName'>Mr. JOHN O&#39;NEIL &amp; SON</span>", html)
        Assert.Contains("<img src='/CAS/Images/PatientPhoto/o&#39;neil.jpg'", html)
    End Sub

    <Fact>
    Public Sub SearchReadsAnUnparseableDateAsToday()
        Patients()
        Bill("B1", "1001", "C", "O", 100D)
        Bill("B2", "1002", "C", "O", 100D, Day:=DateTime.Today.AddDays(-1))
        OpenCounter()
        ' A day that does not exist is read as today, so 1001 shows and yesterday's 1002 does not.
        Dim html As String = Search("31/02/2026")
        Assert.Contains(">1001 <", html)
        Assert.DoesNotContain(">1002 <", html)
    End Sub

    <Fact>
    Public Sub CancelBillShowsTheBillCancelledInTheSearch()
        Patients()
        Bill("B1", "1001", "C", "O", 100D)
        Bill("B2", "1002", "C", "O", 100D)
        OpenCounter()
        ' Cancelling answers an empty string. The search then marks B1 with data-cancel='C' and
        ' the Cancelled legend, while B2 stays Billed.
        Assert.Equal("", Ask("BL_CancelBill", "bmcslno", "B1", "remarks", "wrong patient", "ptno", "PT000012", "billno", "1001"))
        Dim html As String = Search()
        Assert.Contains("data-cancel='C'", html)
        Assert.Equal(1, Count(html, "<div class='Cancelled RowLegend'>Cancelled</div>"))
        Assert.Equal(1, Count(html, "<div class='Consulted RowLegend'>Billed</div>"))
    End Sub

    <Fact>
    Public Sub CancelBillWithoutAHospitalWritesNothingAndLogsTheError()
        Patients()
        Bill("B1", "1001", "C", "O", 100D)
        ' Only SignIn runs here and no counter is opened, so the cancel has no hospital. It still
        ' answers empty and logs the failure.
        SignIn()
        ' The log length is taken before the call, so Substring examines only what this request
        ' appended.
        Dim logged As Integer = ErrorLog().Length
        Assert.Equal("", Ask("BL_CancelBill", "bmcslno", "B1", "remarks", "x", "ptno", "PT000012", "billno", "1001"))
        Assert.Contains("Method : BL_CancelBill , Exception:", ErrorLog().Substring(logged))
        OpenCounter()
        ' Once a counter is opened, nothing shows as cancelled: the failed call wrote nothing.
        Assert.DoesNotContain("Cancelled", Search())
    End Sub
End Class
