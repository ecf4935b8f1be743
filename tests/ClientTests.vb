Imports System.Net.Http
Imports Xunit

' What the page's script reaches on the server: the choosers' page method and the print page.
Public Class ClientTests

    <Fact>
    Public Sub PageMethodReturnsTheMatchingDoctorsOfADepartment()
        ' A fresh HttpClient with no cookies and no Browser means no sign-in and no database
        ' reset; only the seeded doctors are read.
        Dim body As New StringContent("{""deptCode"":""GMED"",""text"":""ar""}", Text.Encoding.UTF8, "application/json")
        Dim json As String = New HttpClient().PostAsync("http://127.0.0.1:8080/EMR/ReferenceRequest.aspx/GetDoctorList", body).Result.Content.ReadAsStringAsync().Result
        ' ASP.NET AJAX wraps the result in "d"; both doctors are in GMED and contain "ar" ignoring
        ' case, and they are expected in this exact order.
        Assert.Equal("{""d"":[{""DocCode"":""D001"",""DocName"":""Arun Kumar"",""DeptCode"":""GMED"",""DeptDesc"":""General Medicine""},{""DocCode"":""D007"",""DocName"":""George Varghese"",""DeptCode"":""GMED"",""DeptDesc"":""General Medicine""}]}", json)
    End Sub

    <Fact>
    Public Sub PrintPageShowsTheOneRequest()
        ' Request 2 is the seeded diet request to Farah Ali; the other doctor's name must not
        ' appear, showing the page prints only the one request.
        Dim html As String = New Browser().Open("/EMR/ReferenceRequestPrint.aspx?PT_NO=P0001&DoCode=D001&Popup=Y&VisitNo=1001&VrqSlno=2&IpNo=")
        Assert.Contains("Diet Counseling request No. 2", html)
        Assert.Contains("Ravi Menon (P0001)", html)
        Assert.Contains("Dr.Farah Ali", html)
        Assert.Contains("Dietetics", html)
        Assert.Contains("Central Hospital", html)
        Assert.Contains("01/12/2026", html)
        Assert.Contains("Urgent", html)
        Assert.Contains("Diabetic diet plan", html)
        Assert.DoesNotContain("Beena Thomas", html)
        Assert.Contains("window.print()", html)
    End Sub

End Class
