Imports Xunit

''' <summary>
''' The patient-feedback screen's jobs, each through the page as the client calls it.
''' </summary>
Public Class FeedbackTests
    Inherits SiteTest

    ''' <summary>Statuses in the order pending, action, cancelled, closed, each Y or N.</summary>
    Private Shared Sub Feedback(ByVal Slno As Integer, ByVal PtNo As String, ByVal Type As String, ByVal IpNo As String, ByVal Statuses As String, Optional ByVal UserCode As String = "U1", Optional ByVal Day As Integer = 0)
        ' Writes one PATFEEDBACK row in the table's column order, taking the four status flags
        ' from the four characters of Statuses, so it needs at least four characters. Only type
        ' "O" rows get a consulting date, set to yesterday. The feedback date is today shifted by
        ' Day, so Day:=-1 puts a row outside a today-only listing.
        Row("PATFEEDBACK", Slno, PtNo, Type, IpNo, If(Type = "O", DateTime.Today.AddDays(-1), Nothing), DateTime.Today.AddDays(Day), UserCode, Statuses(0), Statuses(1), Statuses(2), Statuses(3))
    End Sub

    ''' <summary>
    ''' Two current admissions on the user's beds (IP2 with discharge requested today), one on a bed
    ''' outside them, and one discharged; visits of today, one of them outside the user's OPD types.
    ''' </summary>
    Private Sub Ward()
        ' Adds PT000014 next to the two shared patients. Its OPD type is INS, which is not among
        ' the types linked to E1.
        Patients()
        Row("PATIENT", "PT000014", "S1", "ALEX KANE", "T", Nothing, "", Nothing, 30, 0, 0, "INS", "Irish")
        ' Links user U1 to employee E1. E1 has rights to beds BD1 and BD2 and to OPD type OPD1
        ' (code GEN) only, which decides what the user-filtered lists show.
        Row("USEREMPLINK", "U1", "E1")
        Row("PFROOMRIGHTS", "E1", "BD1")
        Row("PFROOMRIGHTS", "E1", "BD2")
        Row("PFOPDTYPERIGHTS", "E1", "OPD1")
        Row("OPDMASTER", "OPD1", "General OPD", "GEN")
        Row("OPDMASTER", "OPD2", "Insured OPD", "INS")
        Row("BED", "BD1", "B-101", "Deluxe")
        Row("BED", "BD2", "B-102", "General")
        Row("BED", "BD3", "B-103", "Ward")
        ' IP1 to IP3 have no discharge date, so they are current admissions. IP3 is on BD3,
        ' outside E1's beds. IP4 has a discharge date and status "D". Only IP2 has the final flag
        ' "Y" and a DISREQUESTDETL row for today.
        Row("IPADMISS", "IP1", "PT000012", "BD1", DateTime.Today.AddDays(-2), Nothing, Nothing, "N")
        Row("IPADMISS", "IP2", "PT000013", "BD2", DateTime.Today.AddDays(-1), Nothing, Nothing, "Y")
        Row("IPADMISS", "IP3", "PT000014", "BD3", DateTime.Today.AddDays(-1), Nothing, Nothing, "N")
        Row("IPADMISS", "IP4", "PT000014", "BD1", DateTime.Today.AddDays(-9), DateTime.Today.AddDays(-8), "D", "N")
        Row("DISREQUESTDETL", "IP2", DateTime.Today)
        ' Four visits today with tokens 5 to 8 in the last column. V3 belongs to PT000014, whose
        ' OPD type is outside the user's rights. V1 is the 09:30 "New", "Arrived" visit that later
        ' assertions check cell by cell.
        Row("VISITDETL", "V1", "PT000012", DateTime.Today, DateTime.Today.AddHours(9.5), "F", "V", 5)
        Row("VISITDETL", "V2", "PT000013", DateTime.Today, DateTime.Today.AddHours(10), "R", "C", 6)
        Row("VISITDETL", "V3", "PT000014", DateTime.Today, DateTime.Today.AddHours(11), "F", "A", 7)
        Row("VISITDETL", "V4", "PT000012", DateTime.Today, DateTime.Today.AddHours(12), "R", "X", 8)
        ' Signs in only after the rows exist, so every request the test makes runs as U1 on a
        ' complete ward.
        SignIn()
    End Sub

    <Fact>
    Public Sub EmployeeListHighlightsTheTypedWordOrWritesNothing()
        Row("EMPMASTER", "E1", "NURSE ANN")
        Row("EMPMASTER", "E2", "NURSE ANNIE")
        Row("EMPMASTER", "E3", "DR BOSE")
        SignIn()
        ' "ann" matches E1 and E2 but not E3, even though the search word is lower case. The
        ' highlight wraps the matched letters as they are stored.
        Dim html As String = Ask("EMR_EmployeeList", "Word", "ann")
        Assert.Contains("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctor('NURSE ANN','E1');"">NURSE <span class='highlight'>ANN</span></a></li>", html)
        Assert.Contains("InsertDoctor('NURSE ANNIE','E2')", html)
        Assert.Equal(2, Count(html, "<li>"))
        ' With no match the page returns an empty string, not an empty list.
        Assert.Equal("", Ask("EMR_EmployeeList", "Word", "xyz"))
    End Sub

    <Fact>
    Public Sub OptionListFindsAndHighlightsAWordWithAQuote()
        Row("PFOPTIONS", 1, "GOOD SERVICE")
        Row("PFOPTIONS", 2, "GOOD FOOD")
        Row("PFOPTIONS", 3, "DOCTOR'S CARE")
        SignIn()
        Dim html As String = Ask("FB_GetOptionList", "Word", "good")
        Assert.Contains("SelectOption('GOOD FOOD','2');""><span class='highlight'>GOOD</span> FOOD</a>", html)
        Assert.Contains("SelectOption('GOOD SERVICE','1')", html)
        html = Ask("FB_GetOptionList", "Word", "doctor's")
        Assert.Contains("SelectOption('DOCTOR\u0027S CARE','3');""><span class='highlight'>DOCTOR&#39;S</span> CARE</a>", html)
    End Sub

    <Fact>
    Public Sub PendingFeedBacksForCancelListsOpenFeedbacksOfEachType()
        Ward()
        ' Of these six rows only 1 and 2 are listed. Row 3 has its action flag set, row 4 is
        ' cancelled, row 5 belongs to U2, and row 6 is an OP feedback.
        Feedback(1, "PT000012", "I", "IP1", "YNNN")
        Feedback(2, "PT000013", "I", "IP2", "NNNN")
        Feedback(3, "PT000012", "I", "IP1", "NYNN")
        Feedback(4, "PT000012", "I", "IP1", "YNYN")
        Feedback(5, "PT000012", "I", "IP1", "YNNN", "U2")
        Feedback(6, "PT000013", "O", Nothing, "YNNN")
        Dim html As String = Ask("FB_GetPendingFeedBacksForCancel", "Date", "", "TDate", "", "Type", "I", "ptno", "", "Flag", "", "Mode", "")
        Assert.Contains("<h1>Pending <span class='SelList'>IP Patient</span> Feedbacks </h1>", html)
        Assert.Contains("<th>IP No</th>", html)
        Assert.Contains("<td>1</td>" & vbLf & "<td>PT000012</td>", html)
        Assert.Contains("Mr. JOHN SMITH</td>" & vbLf & "<td><span style='color:orangered;'>45</span>Y <span style='color:orangered;'>2</span>M <span style='color:orangered;'>3</span>D / Male</td>" & vbLf & "<td>I</td>" & vbLf & "<td>IP1</td>", html)
        ' The cells are the feedback date (today), then IP1's admission date (two days ago), then
        ' an empty cell, then the legend.
        Assert.Contains("<td>" & Day() & "</td>" & vbLf & "<td>" & Day(-2) & "</td>" & vbLf & "<td></td>" & vbLf & "<td><div class='Completed RowLegend'>Feedback Pending</div></td>", html)
        Assert.Contains("<td><span style='color:orangered;'>5</span>M  / Female</td>", html)
        ' Only row 2, whose flags are all N, can produce this legend, so a row with no flags set
        ' reads "Action Pending".
        Assert.Contains("<div class='Arrived RowLegend'>Action Pending</div>", html)
        Assert.Contains("<input type ='hidden' id='hdnPfbSlNo' value='2' />", html)
        ' One <tr> belongs to the header, hence the subtraction.
        Assert.Equal(2, Count(html, "<tr>") - 1)
        ' ptno "13" finds PT000013 from part of its number. The OP layout swaps the IP column for
        ' a consulting-date column.
        html = Ask("FB_GetPendingFeedBacksForCancel", "Date", "", "TDate", "", "Type", "O", "ptno", "13", "Flag", "", "Mode", "")
        Assert.Contains("<th>Consulting Date</th>", html)
        Assert.Contains("<td>O</td>" & vbLf & "<td></td>" & vbLf & "<td>" & Day() & "</td>" & vbLf & "<td>" & Day(-1) & "</td>", html)
        ' The empty-result row spans 12 columns for OP and 14 for IP, matching each layout's
        ' width.
        Assert.Contains("<td colspan='12' style='text-align:center'>No Feedbacks !</td>", Ask("FB_GetPendingFeedBacksForCancel", "Date", "", "TDate", "", "Type", "O", "ptno", "12", "Flag", "", "Mode", ""))
        ' A From date long before any row filters out every feedback.
        Assert.Contains("<td colspan='14' style='text-align:center'>No Feedbacks !</td>", Ask("FB_GetPendingFeedBacksForCancel", "Date", "01/01/2020", "TDate", "", "Type", "I", "ptno", "", "Flag", "", "Mode", ""))
    End Sub

    <Fact>
    Public Sub PatientsForFbGenerationListsInpatientsDischargeRequestsAndTodaysVisits()
        Ward()
        Feedback(1, "PT000012", "I", "IP1", "YNNN")
        Dim html As String = Ask("FB_GetPatientsForFbGeneration", "Date", "", "Type", "I")
        Assert.Contains("<h1>IP Patients List</h1>", html)
        Assert.Contains("<td id='pt_No'>PT000012</td>", html)
        Assert.Contains("<td><img src='/CAS/Images/PatientPhoto/john.jpg' style='width:20px;vertical-align: bottom;' id='imgPatient'/>" & vbLf & "JOHN SMITH</td>", html)
        Assert.Contains("<td id='ip_No'>IP1</td>" & vbLf & "<td></td>" & vbLf & "<td>B-101</td>" & vbLf & "<td>Deluxe</td>", html)
        ' A centred cell reads 1, with exactly one feedback seeded for IP1.
        Assert.Contains("<td style='text-align: center;'>1</td>", html)
        Assert.Contains("<td id='ip_No'>IP2</td>", html)
        ' IP3 is listed even though its bed lies outside the user's rights, while discharged IP4
        ' is left out.
        Assert.Contains("<td id='ip_No'>IP3</td>", html)
        Assert.DoesNotContain("IP4", html)
        html = Ask("FB_GetPatientsForFbGeneration", "Date", "", "Type", "D")
        Assert.Contains("<h1>Discharge Requested IP Patients List</h1>", html)
        Assert.Contains("<td>IP2</td>", html)
        ' Only IP2, the admission with a discharge request, is listed under type D.
        Assert.Equal(1, Count(html, "<tr>") - 1)
        html = Ask("FB_GetPatientsForFbGeneration", "Date", "", "Type", "O")
        Assert.Contains("<h1>OP Patients List</h1>", html)
        ' The age comes from the stored years, months and days, not from the birth date. Visit
        ' type "F" shows as New.
        Assert.Contains("Mr. JOHN SMITH</td>" & vbLf & "<td><span style='color:orangered;'>45</span>Y <span style='color:orangered;'>2</span>M <span style='color:orangered;'>3</span>D / Male</td>" & vbLf & "<td>New</td>" & vbLf & "<td>Indian</td>" & vbLf & "<td>09:30</td>" & vbLf & "<td><div class='Arrived RowLegend'>Arrived</div></td>", html)
        Assert.Contains("<div class='Consulted RowLegend'>Consulted</div>", html)
        Assert.Contains("<div class='Pre-Consult RowLegend'>Pre-Consult</div>", html)
        Assert.Contains("<td>Old</td>", html)
        ' Three of the four visits are listed, the one left out of the setup's OPD rights being
        ' V3.
        Assert.Equal(3, Count(html, "<tr>") - 1)
        ' With APPOINTMENTMODE reset to 0 in the base class, no token column is written.
        Assert.DoesNotContain("Token", html)
    End Sub

    <Fact>
    Public Sub TokenColumnAppearsOnlyWhenPatientsAreCalledAtAServicePoint()
        Ward()
        ' Switching APPOINTMENTMODE on adds the token column to both OP lists, showing V1's token
        ' 5 before its time.
        Sql("UPDATE HOSPITALSETTINGS SET APPOINTMENTMODE = 1")
        Dim html As String = Ask("FB_GetPatientsForFbGeneration", "Date", "", "Type", "O")
        Assert.Contains("<th>Token</th>", html)
        Assert.Contains("<td>Indian</td>" & vbLf & "<td>5</td>" & vbLf & "<td>09:30</td>", html)
        html = Ask("FB_GetPatientsList", "Date", Day(), "Type", "O")
        Assert.Contains("<th>Token</th>", html)
        Assert.Contains("<td>Indian</td>" & vbLf & "<td>5</td>", html)
    End Sub

    <Fact>
    Public Sub PatientsListShowsTheUsersPatientsOfTheDayAndTheSummary()
        Ward()
        Feedback(1, "PT000012", "I", "IP1", "YNNN")
        Feedback(2, "PT000012", "I", "IP1", "NYNN")
        Feedback(3, "PT000012", "I", "IP1", "NNNN")
        Feedback(4, "PT000012", "I", "IP1", "NNYN")
        Feedback(5, "PT000012", "I", "IP1", "YNYN")
        Feedback(6, "PT000012", "I", "IP1", "NNNY")
        Feedback(7, "PT000012", "I", "IP1", "YNNY")
        Feedback(8, "PT000012", "I", "IP1", "YNNN", "U2")
        Feedback(9, "PT000012", "O", Nothing, "YNNN")
        ' Dated yesterday, so the today-only list does not count it. Rows 8 and 9 differ from the
        ' first seven by user and by type instead.
        Feedback(10, "PT000012", "I", "IP1", "YNNN", Day:=-1)
        Dim html As String = Ask("FB_GetPatientsList", "Date", Day(), "Type", "I")
        Assert.Contains("<td id='pt_No'>PT000012</td>", html)
        Assert.Contains("JOHN SMITH&nbsp;<span class='UserName' style='border-radius:10px 10px 10px 10px;vertical-align: super;padding-right: 10px;margin-left:10px'>9</span></td>", html)
        ' This list shows sex as a single letter, where the pending list writes it out in full.
        Assert.Contains("D / M</td>" & vbLf & "<td id='ip_No'>IP1</td>", html)
        ' The row carries the admission date of IP1 (two days ago) for the client script.
        Assert.Contains("data-ptno='PT000012' data-ipno='IP1' data-adDate='" & Day(-2) & "'", html)
        Assert.DoesNotContain("IP2", html)
        Assert.DoesNotContain("IP3", html)
        ' The six summary figures are read in page order. Only IP1 appears among the admissions.
        Assert.Equal("1 1 1 2 2 7", Summary(html))
        html = Ask("FB_GetPatientsList", "Date", Day(), "Type", "O")
        Assert.Contains("<td>PT000012</td>", html)
        ' The OP list writes dates with dashes, unlike the slashes used elsewhere.
        Assert.Contains("<td id='Cons'>" & Day(0, "dd-MM-yyyy") & "</td>", html)
        Assert.Contains("data-ipno='' data-ptno='PT000013' data-adDate='" & Day(0, "dd-MM-yyyy") & "'", html)
        Assert.DoesNotContain("PT000014", html)
        Assert.Equal(2, Count(html, "Feedback Entry"))
        ' The OP summary counts only OP feedback, so row 9 is the only one that can contribute.
        Assert.Equal("1 0 0 0 0 1", Summary(html))
        html = Ask("FB_GetPatientsList", "Date", Day(), "Type", "D")
        Assert.Contains("<td>IP2</td>", html)
        ' An old date leaves the OP list empty, and the list then uses its own waiting-for-visit
        ' message.
        Assert.Contains("<td colspan='14' style='text-align:center'>No Patient Waiting for Visit !</td>", Ask("FB_GetPatientsList", "Date", "01/01/2020", "Type", "O"))
    End Sub

    <Fact>
    Public Sub GetDateTimeGivesTheServersDateAndTime()
        SignIn()
        Dim html As String = Ask("EMR_GetDateTime")
        ' The date uses the invariant culture's English names. The time is 12-hour with AM/PM and
        ' a trailing space, so only its shape is matched.
        Assert.StartsWith("<span id='spnServerDate' class='ServerDate'>" & Day(0, "dd dddd, MMM yyyy") & "</span><span style='margin-left:15px;' id='spnServerTime' class='ServerTime'>", html)
        Assert.Matches("ServerTime'>\d\d:\d\d:\d\d [AP]M </span>", html)
    End Sub

    <Fact>
    Public Sub LoadPatientInfoGivesThePatientsCard()
        Patients()
        SignIn()
        Dim html As String = Ask("EMR_LoadPatientInfo", "pt_no", "PT000012")
        ' The card builds the photo path with backslashes, unlike the forward slashes of the
        ' generation list.
        Assert.Contains("src='/CAS/Images\PatientPhoto\john.jpg'", html)
        Assert.Contains("<div id='lblPatId' style='color: rgb(255, 0, 41);'>PT000012</div>", html)
        ' The upper-case stored name is shown in title case after its salutation.
        Assert.Contains(">Mr. John Smith </div>", html)
        Assert.Contains("<div id='lblPatDOB'>Male, 01/05/1980</div>", html)
        Assert.Contains("<div id='lblPatAge'>45 Years, 2 Months, 3 Days</div>", html)
        Oneil()
        html = Ask("EMR_LoadPatientInfo", "pt_no", "PT000012")
        ' After renaming, both the name and the photo path are HTML-encoded, with the apostrophe
        ' written as &#39; and & as &amp;.
        Assert.Contains(">Mr. John O&#39;neil &amp; Son </div>", html)
        Assert.Contains("src='/CAS/Images\PatientPhoto\o&#39;neil.jpg'", html)
        html = Ask("EMR_LoadPatientInfo", "pt_no", "PT000013")
        ' With no birth date only the sex is shown, and with no photo the placeholder image is
        ' used.
        Assert.Contains("<div id='lblPatDOB'>Female</div>", html)
        Assert.Contains("src='../Img/nophoto.png'", html)
    End Sub
End Class
