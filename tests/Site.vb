Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports MySqlConnector
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the site as host/start.sh runs it: a browser session signed in through the sign-in
''' stand-in, and the database the site reads. Each test starts from empty tables.
''' </summary>
Public MustInherit Class SiteTest
    Protected Const Connection As String = "Server=127.0.0.1;Port=3307;Database=cas;User ID=cas;Password=cas"
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Protected Sub New()
        Sql("SET FOREIGN_KEY_CHECKS = 0")
        For Each table As String In {"DISCAUTHORITY", "DISCCATEGORY", "DOCTOR", "LAB", "ITEMCATEGORY", "COMMONPROCEDUREMAST", "CUSTOMER", "PACKAGEMAST", "PATIENTTYPE", "SALUTATION", "PROCEDURECATEGORY", "PROCEDUREMAST", "SCHEME", "SCHEMEPROCEDURE", "OPDMASTER", "OUTLET", "USEROUTLET", "BILLCOUNTER", "PATIENT", "BILLMAST", "PATPROCDREQMST", "EMPMASTER", "USEREMPLINK", "PFROOMRIGHTS", "PFOPDTYPERIGHTS", "PFOPTIONS", "BED", "IPADMISS", "DISREQUESTDETL", "VISITDETL", "PATFEEDBACK"}
            Sql("DELETE FROM " & table)
        Next
        Sql("UPDATE HOSPITALSETTINGS SET APPOINTMENTMODE = 0")
    End Sub

    ''' <summary>Signs the session in as UserCode.</summary>
    Protected Function SignIn(Optional ByVal UserCode As String = "U1") As String
        Return Client.GetStringAsync("stubs/SignIn.ashx?UserCode=" & UserCode).Result
    End Function

    ''' <summary>Calls the page with the request type and name/value pairs, as the client does.</summary>
    Protected Function Ask(ByVal ReqType As String, ParamArray NamesAndValues() As String) As String
        Dim query As String = "Billing/BillingAjaxRequest.aspx?ReqType=" & Uri.EscapeDataString(ReqType)
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            query &= "&" & NamesAndValues(i) & "=" & Uri.EscapeDataString(NamesAndValues(i + 1))
        Next
        Return Client.GetStringAsync(query).Result.Replace(vbCr, "")
    End Function

    Protected Shared Sub Sql(ByVal Statement As String, ParamArray Values() As Object)
        Using con As New MySqlConnection(Connection), cmd As New MySqlCommand(Statement, con)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Inserts one row, its values in the table's column order.</summary>
    Protected Shared Sub Row(ByVal Table As String, ParamArray Values() As Object)
        Sql("INSERT INTO " & Table & " VALUES (" & String.Join(", ", Enumerable.Range(0, Values.Length).Select(Function(i) "@p" & i)) & ")", Values)
    End Sub

    ''' <summary>Two patients: PT000012, a man with a photo, and PT000013, a woman without.</summary>
    Protected Shared Sub Patients()
        Row("SALUTATION", "S1", "Mr.", "M")
        Row("SALUTATION", "S2", "Mrs.", "F")
        Row("PATIENT", "PT000012", "S1", "JOHN SMITH", "M", New Date(1980, 5, 1), "99999", "john.jpg", 45, 2, 3, "GEN", "Indian")
        Row("PATIENT", "PT000013", "S2", "MARY JONES", "F", Nothing, "88888", Nothing, 0, 5, 0, "GEN", "British")
    End Sub

    ''' <summary>Renames PT000012 JOHN O'NEIL &amp; SON, with photo o'neil.jpg.</summary>
    Protected Shared Sub Oneil()
        Sql("UPDATE PATIENT SET PTC_PTNAME = 'JOHN O''NEIL & SON', PATIENTPHOTO = 'o''neil.jpg' WHERE PT_NO = 'PT000012'")
    End Sub

    ''' <summary>The figures of the summary boxes, in order.</summary>
    Protected Shared Function Summary(ByVal Html As String) As String
        Return String.Join(" ", Text.RegularExpressions.Regex.Matches(Html, "SummaryCount'>(\d+)<").Select(Function(m) m.Groups(1).Value))
    End Function

    Protected Shared Function Count(ByVal Text As String, ByVal Part As String) As Integer
        Return (Text.Length - Text.Replace(Part, "").Length) \ Part.Length
    End Function

    ''' <summary>The day Offset days from today, written in Format as the page writes dates.</summary>
    Protected Shared Function Day(Optional ByVal Offset As Integer = 0, Optional ByVal Format As String = "dd/MM/yyyy") As String
        Return DateTime.Today.AddDays(Offset).ToString(Format, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The site's error log, App_Data/ErrorLog.txt at the checkout's root.</summary>
    Protected Shared Function ErrorLog() As String
        Dim file As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "App_Data", "ErrorLog.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Class
