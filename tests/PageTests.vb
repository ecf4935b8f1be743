Imports Xunit

' The page opens for an OP visit and an IP admission, and only after sign-in.
Public Class PageTests

    <Fact>
    Public Sub OpVisitOpensWithListsFromTheDatabase()
        Dim html As String = New Browser().Open(Browser.Page & "OP&DoCode=D001")
        ' Newlines are removed so the pattern can check the option order across lines.
        Assert.Matches("value=""V"">Consultation<.*value=""A"">Admission<.*value=""B"">Advance Booking<.*value=""D"">Diet Counseling<", html.Replace(vbLf, ""))
        ' H01 comes preselected from the txtHoCode given at sign-in; North Clinic is absent
        ' because only hospitals linked to USER1 are listed.
        Assert.Contains("<option selected=""selected"" value=""H01"">Central Hospital</option>", html)
        Assert.Contains("value=""H02"">City Branch<", html)
        Assert.DoesNotContain("North Clinic", html)
        Assert.Contains("value=""R02"">Observation<", html)
        ' Routine is the urgency checked by default; the seeded earlier request to Beena Thomas
        ' and its remark are listed.
        Assert.Matches("id=""chkRoutine""[^>]*checked", html)
        Assert.Contains("Dr.Beena Thomas", html)
        Assert.Contains("Diabetic diet plan", html)
    End Sub

    <Fact>
    Public Sub IpAdmissionOffersItsTypesAndSendRequest()
        Dim html As String = New Browser().Open(Browser.Page & "IP&DoCode=D001&IpNo=IP5001")
        ' An IP admission offers Reference to IP preselected but no Consultation, and it labels
        ' the button Send Request.
        Assert.Contains("<option value=""D"">Diet Counseling</option>", html)
        Assert.Contains("<option selected=""selected"" value=""I"">Reference to IP</option>", html)
        Assert.DoesNotContain("Consultation</option>", html)
        Assert.Contains("value=""Send Request[Alt+S]""", html)
        Assert.DoesNotContain("btnPrev", html)
        Assert.DoesNotContain("btnSkip", html)
    End Sub

    <Fact>
    Public Sub WithoutSessionTheUserIsSentToSignIn()
        Dim browser As New Browser(signIn:=False)
        browser.Open(Browser.Page & "OP&DoCode=D001")
        ' After the redirect, Url is the sign-in page, and the query carries the encoded address
        ' of the page that was asked for.
        Assert.Equal("/stubs/Login.aspx", browser.Url.AbsolutePath)
        Assert.Contains("ReturnUrl=%2fEMR%2fReferenceRequest.aspx", browser.Url.Query)
    End Sub

    <Fact>
    Public Sub ClosedVisitIsDisabled()
        ' Visit 1000 is closed in the seed, so the page disables every input. The second Browser
        ' resets the database and shows that open visit 1001 gets no such script.
        Dim html As String = New Browser().Open("/EMR/ReferenceRequest.aspx?PT_NO=P0001&VisitNo=1000&VisitDate=02/11/2026&OPIP=OP&DoCode=D001")
        Assert.Contains("$('input, select,  textarea').attr('disabled','disabled')", html)
        Assert.DoesNotContain("attr('disabled','disabled')", New Browser().Open(Browser.Page & "OP&DoCode=D001"))
    End Sub

End Class
