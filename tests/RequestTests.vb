Imports Xunit

' The server-side jobs of the page, each run from the page as a browser posts it back.
Public Class RequestTests
    ''' <summary>
    ''' The name prefix of the first pending doctor's row in rptRequestDoctor, as the delete and
    ''' remark tests show; ctl02 is the second row.
    ''' </summary>
    Private Const Doctor3 As String = "rptRequestDoctor$ctl01$"

    ''' <summary>
    ''' Every call resets the database and signs in again, then appends the query after DoCode=D001.
    ''' </summary>
    Private Shared Function OpenOp(ByVal query As String) As Browser
        Dim browser As New Browser()
        browser.Open(Browser.Page & "OP&DoCode=D001" & query)
        Return browser
    End Function

    ''' <summary>
    ''' Sets the chooser's hidden code, the name and today's date, then presses Add. The extra
    ''' changes are applied after these, so a given txtRequestDate replaces Today.
    ''' </summary>
    Private Shared Function AddDoctor(ByVal browser As Browser, ByVal code As String, ByVal name As String, ParamArray changes() As (Name As String, Value As String)) As String
        Return browser.Post("btnAddDoctor", {("hidDoctorCode", code), ("txtDoctorName", name), ("txtRequestDate", Browser.Today)}.Concat(changes).ToArray())
    End Function

    Private Shared Function Saved(ByVal columns As String, ByVal doctor As String) As String
        ' Returns the latest request to that doctor (the highest VREQSLNO), with its columns
        ' joined by "|"; it returns "" when there is none.
        Return Browser.Sql("SELECT " & columns & " FROM VISITREQUEST WHERE VREQTODOCODE = '" & doctor & "' ORDER BY VREQSLNO DESC LIMIT 1")
    End Function

    <Fact>
    Public Sub AddDoctorToList()
        Dim browser As Browser = OpenOp("")
        Assert.Matches("lblDOCNAME[^>]*>Chitra Nair<", AddDoctor(browser, "D003", "Chitra Nair"))
        ' The same doctor cannot be added twice while pending, and pressing Add with no name is
        ' refused.
        Assert.Contains("ShowError('Warning','Reference Request Already Added for this Doctor')", AddDoctor(browser, "D003", "Chitra Nair"))
        Assert.Contains("ShowError('Warning','Enter Valid Doctor Name')", browser.Post("btnAddDoctor"))
        Dim html As String = AddDoctor(browser, "D006", "Farah Ali", ("cmbRequestType", "D"), ("txtRequestDate", "01/12/2026"))
        ' The seed already holds a diet request to D006 on 01/12/2026, so this date is refused.
        ' The next call, with hospital H02 and no type change, is accepted.
        Assert.Contains("ShowError('Warning','Reference Request Already Generated for this Doctor on the Same Date')", html)
        Assert.Matches("lblDOCNAME[^>]*>Farah Ali<", AddDoctor(browser, "D006", "Farah Ali", ("txtRequestDate", "01/12/2026"), ("hdnHoCode", "H02")))
    End Sub

    <Fact>
    Public Sub RemovePendingRow()
        Dim browser As Browser = OpenOp("")
        AddDoctor(browser, "D003", "Chitra Nair")
        AddDoctor(browser, "D004", "David Mathew")
        ' Deleting the first row removes only Chitra Nair and leaves David Mathew pending.
        Dim html As String = browser.Click(Doctor3 & "imgDelete")
        Assert.DoesNotContain("Chitra Nair", html)
        Assert.Matches("lblDOCNAME[^>]*>David Mathew<", html)
    End Sub

    <Fact>
    Public Sub ChangeRequestType()
        Dim browser As Browser = OpenOp("")
        AddDoctor(browser, "D003", "Chitra Nair", ("cmbRequestType", "D"))
        Assert.DoesNotContain("Approval Required", browser.Html)
        ' Approval Required is shown for Consultation but not for Diet Counseling.
        Assert.Contains("Approval Required", browser.Post("cmbRequestType", ("cmbRequestType", "V")))
        Dim html As String = browser.Post("cmbRequestType", ("cmbRequestType", "A"))
        ' Switching to Admission puts the page's own doctor, D001 Arun Kumar, into the chooser.
        ' With AdmissionOnly=Y, the same switch adds that doctor's row directly.
        Assert.Equal("Arun Kumar", browser.Form()("txtDoctorName"))
        Assert.Equal("D001", browser.Form()("hidDoctorCode"))
        html = OpenOp("&AdmissionOnly=Y").Post("cmbRequestType", ("cmbRequestType", "A"), ("txtRequestDate", Browser.Today))
        Assert.Matches("lblDOCNAME[^>]*>Arun Kumar<", html)
    End Sub

    <Fact>
    Public Sub SaveSendsEveryPendingRow()
        Dim browser As Browser = OpenOp("")
        AddDoctor(browser, "D003", "Chitra Nair")
        AddDoctor(browser, "D005", "Elsa Joseph")
        ' Changed after the page has opened, so the save reads the emergency and donor flags that
        ' the page load did not see.
        Browser.Sql("UPDATE VISIT SET EMERGENCY = 'Y', ISDONOR = 'Y' WHERE VISITSLNO = '1001'")
        Dim html As String = browser.Post("btSave", ("reqtype", "chkUrgent"), ("hdnHoCode", "H02"), (Doctor3 & "txtRemark", "Chest pain review"), ("rptRequestDoctor$ctl02$chkApprov", Nothing))
        Assert.Contains("ShowError('Info','Data Saved')", html)
        Assert.Contains("Dr.Chitra Nair", html)
        Assert.Contains("Chest pain review", html)
        ' The urgent radio is stored as 'U', the first row's approval box as 'Y' and the cleared
        ' second box as 'N'. The visit number comes from the page's VisitNo.
        Assert.Equal("V|U|Y|H02|N|1001|Chest pain review", Saved("VISITTYPECODE, REQTYPE, VAPPROVALREQ, VRC_REQTOMHCODE, VREQCANCEL, VREQVISITSLNO, VISITREMARKS", "D003"))
        Assert.Equal("N", Saved("VAPPROVALREQ", "D005"))
        ' The request copies the visit's EMERGENCY and ISDONOR flags and its VSC_SLNO_UNIQ value
        ' of 2.
        Assert.Equal("Y|Y|2", Saved("EMERGENCY, ISDONOR, VSC_SLNO_UNIQ", "D003"))
        Assert.Equal("C|N|N", Browser.Sql("SELECT VSC_STATUS, RECONSULT, RSLTREADY FROM VISIT WHERE VISITSLNO = '1001'"))
    End Sub

    <Fact>
    Public Sub SaveRefusesMissingReasonAndRepeatedRequest()
        Dim browser As Browser = OpenOp("&RsnMand=Y")
        AddDoctor(browser, "D003", "Chitra Nair")
        ' RsnMand=Y makes the remark required.
        Assert.Contains("ShowError('Warning','Request reason cannot be blank')", browser.Post("btSave"))
        Assert.Contains("Data Saved", browser.Post("btSave", (Doctor3 & "txtRemark", "Review")))
        AddDoctor(browser, "D003", "Chitra Nair", ("hdnHoCode", "H02"))
        ' The same doctor and date pass Add when a different hospital is chosen, but are still
        ' refused at save, so only one row is written.
        Assert.Contains("ShowError('Warning','Reference Request Already Generated for this Doctor on the Same Date')", browser.Post("btSave", (Doctor3 & "txtRemark", "Again")))
        Assert.Equal("1", Browser.Sql("SELECT COUNT(*) FROM VISITREQUEST WHERE VREQTODOCODE = 'D003'"))
    End Sub

    <Fact>
    Public Sub FailedSaveKeepsNothing()
        Dim browser As Browser = OpenOp("")
        AddDoctor(browser, "D003", "Chitra Nair")
        AddDoctor(browser, "D005", "Elsa Joseph")
        ' The trigger aborts only the second insert, yet the count stays at the two seeded rows,
        ' because ReferenceBLL.Save rolls back the whole transaction.
        Browser.Sql("CREATE TRIGGER REFUSE BEFORE INSERT ON VISITREQUEST WHEN NEW.VREQTODOCODE = 'D005' BEGIN SELECT RAISE(ABORT, 'refused'); END")
        Assert.Contains("ShowError('Error','Failed Save.')", browser.Post("btSave"))
        Assert.Equal("2", Browser.Sql("SELECT COUNT(*) FROM VISITREQUEST"))
    End Sub

    <Fact>
    Public Sub AdmissionStoresReasonAndOwnHospital()
        Dim browser As Browser = OpenOp("")
        browser.Post("cmbRequestType", ("cmbRequestType", "A"))
        ' Add with no doctor fields takes the page's own doctor, D001, for an admission.
        Dim html As String = browser.Post("btnAddDoctor", ("txtRequestDate", Browser.Today))
        html = browser.Post("btSave", ("ddlAdmitReason", "R01"), ("reqtype", "chkEmergency"), ("hdnHoCode", "H02"))
        Assert.Contains("Data Saved", html)
        Assert.Contains("Surgery", html)
        ' The emergency radio is stored as 'E' and the reason as R01; the target hospital stays
        ' H01 despite hdnHoCode H02.
        Assert.Equal("A|E|R01|H01|N", Saved("VISITTYPECODE, REQTYPE, RS_CODE, VRC_REQTOMHCODE, VAPPROVALREQ", "D001"))
    End Sub

    <Fact>
    Public Sub AdvanceBookingKeepsItsTime()
        Dim browser As Browser = OpenOp("")
        AddDoctor(browser, "D004", "David Mathew", ("cmbRequestType", "B"), ("txtRequestDate", "20/12/2026 03:30 PM"))
        Assert.Contains("maxlength=""250""", browser.Html)
        Assert.Contains("Data Saved", browser.Post("btSave"))
        Assert.Contains("20/12/2026 03:30 PM", browser.Html)
        ' The booking time survives the round trip: it is entered as "20/12/2026 03:30 PM", stored
        ' in the Db.SqlDate layout and shown back with its time.
        Assert.Equal("B|2026-12-20 15:30:00", Saved("VISITTYPECODE, VREQTODATE", "D004"))
    End Sub

    <Fact>
    Public Sub SameDayConsultationWaitsForMrd()
        Dim browser As Browser = OpenOp("")
        Browser.Sql("UPDATE SETTINGS SET VALUE = 'Y' WHERE NAME = 'CONSULTREQTOMRD'")
        AddDoctor(browser, "D003", "Chitra Nair")
        browser.Post("btSave")
        ' With CONSULTREQTOMRD set to Y, a same-day consultation is stored with VREQCANCEL 'P'
        ' instead of 'N'.
        Assert.Equal("P", Saved("VREQCANCEL", "D003"))
    End Sub

    <Fact>
    Public Sub DoctorSettingOpensTheVisit()
        Dim browser As New Browser()
        browser.Open(Browser.Page & "OP&DoCode=D007")
        AddDoctor(browser, "D002", "Beena Thomas")
        AddDoctor(browser, "D003", "Chitra Nair")
        Dim html As String = browser.Post("btSave")
        ' With D007 on the page, the request to D002 is converted into visit 1003 and closed,
        ' while the request to D003 stays unconverted with empty columns.
        Assert.Equal("1003|Y", Saved("VISITSLNO, VREQCLOSE", "D002"))
        Assert.Equal("|", Saved("VISITSLNO, VREQCLOSE", "D003"))
        ' Visit 1003 takes the patient, the target doctor and hospital H01; the numbers 1003 and
        ' then 1004 follow the MAX+1 rule in ReferenceBLL.Save.
        Assert.Equal("P0001|D002|H01", Browser.Sql("SELECT PT_NO, DO_CODE, MH_CODE FROM VISIT WHERE VISITSLNO = '1003'"))
        Assert.Single(Text.RegularExpressions.Regex.Matches(html, "title=""Request converted"""))
        browser.Open(Browser.Page & "OP&DoCode=D007&AllowAllDep=Y")
        AddDoctor(browser, "D005", "Elsa Joseph")
        browser.Post("btSave")
        Assert.Equal("1004", Saved("VISITSLNO", "D005"))
    End Sub

    <Fact>
    Public Sub WellnessModuleRecordsTheConsultation()
        Dim browser As Browser = OpenOp("&Cmodule=WE")
        AddDoctor(browser, "D003", "Chitra Nair")
        Assert.Contains("Data Saved", browser.Post("btSave"))
        Dim age As Date = New Date(1980, 5, 14)
        ' The expected YEARAGE is the year difference, less one before this year's birthday; for a
        ' birth on 1980-05-14 and today 2026-03-10 it is 46 − 1 = 45, agreeing with GetPatAge.
        Assert.Equal("1001|D001|P0001|USER1|H01|" & (Date.Today.Year - 1980 + If(Date.Today < age.AddYears(Date.Today.Year - 1980), -1, 0)), Browser.Sql("SELECT VISITSLNO, DO_CODE, PT_NO, USERCODE, MH_CODE, YEARAGE FROM OPCONSULT"))
    End Sub

    <Fact>
    Public Sub IpRequestStoresTheIpNumber()
        Dim browser As New Browser()
        browser.Open(Browser.Page & "IP&DoCode=D001&IpNo=IP5001")
        AddDoctor(browser, "D005", "Elsa Joseph")
        Assert.Contains("Data Saved", browser.Post("btSave"))
        ' An IP request stores the IP number and leaves VREQVISITSLNO NULL.
        Assert.Equal("I|IP5001|", Saved("VISITTYPECODE, VREQIPNO, IFNULL(VREQVISITSLNO, '')", "D005"))
        browser.Open(Browser.Page & "IP&DoCode=D001&IpNo=IP5002")
        AddDoctor(browser, "D003", "Chitra Nair")
        ' The save for IP5002 returns False, and the page reports "Failed Save.".
        Assert.Contains("ShowError('Error','Failed Save.')", browser.Post("btSave"))
    End Sub

    <Fact>
    Public Sub EditUpdatesTheEarlierRequest()
        Dim browser As Browser = OpenOp("")
        ' Edit on the first earlier row, request 2, makes the page script click the hidden
        ' btnEditRef, and posting that loads the request into the pending list.
        Assert.Contains("$('#btnEditRef').click();", browser.Click("rptPreviousPresc$ctl01$btnEdit"))
        Dim html As String = browser.Post("btnEditRef", ("cmbRequestType", "D"))
        Assert.Matches("lblDOCNAME[^>]*>Farah Ali<", html)
        Assert.Contains("Diabetic diet plan", html)
        Assert.Contains("Data Saved", browser.Post("btSave", ("txtRequestDate", Browser.Today), (Doctor3 & "txtRemark", "Low salt diet")))
        ' Saving the loaded request updates it in place, so D006 still has one row, now with the
        ' new type and remark.
        Assert.Equal("1|D|Low salt diet", Browser.Sql("SELECT COUNT(*), MAX(VISITTYPECODE), MAX(VISITREMARKS) FROM VISITREQUEST WHERE VREQTODOCODE = 'D006'"))
    End Sub

    <Fact>
    Public Sub CancelEarlierRequest()
        Dim browser As Browser = OpenOp("")
        ' Delete on an earlier row only queues CancelRequest('2') in the page script; the cancel
        ' takes effect when btnForVisitCancel is posted.
        Assert.Contains("CancelRequest('2');", browser.Click("rptPreviousPresc$ctl01$btnDel"))
        Assert.Contains("ShowError('Info','Request Cancelled')", browser.Post("btnForVisitCancel"))
        Assert.Equal("Y", Saved("VREQCANCEL", "D006"))
    End Sub

    <Fact>
    Public Sub CancelConvertedRequest()
        Dim browser As New Browser()
        browser.Open(Browser.Page & "IP&DoCode=D001&IpNo=IP5001")
        browser.Click("rptPreviousPresc$ctl02$btnCancelConvert")
        ' The seeded converted request's visit is consulted, so ReferedPatientConsultedCancel
        ' refuses and neither flag changes.
        Assert.Contains("ShowError('Error','Cannot cancel Visit, Patient Consulted ')", browser.Post("btnForVisitCancel"))
        Assert.Equal("N|N", Browser.Sql("SELECT R.VREQCANCEL, V.CANCEL FROM VISITREQUEST R JOIN VISIT V ON V.VISITSLNO = R.VISITSLNO"))
        browser.Open(Browser.Page & "OP&DoCode=D007")
        AddDoctor(browser, "D002", "Beena Thomas")
        browser.Post("btSave")
        browser.Open(Browser.Page & "IP&DoCode=D007&IpNo=IP5001")
        ' A fresh conversion made by D007 gives an unconsulted visit, so cancelling sets both the
        ' request and its visit to 'Y'.
        browser.Click("rptPreviousPresc$ctl01$btnCancelConvert")
        Assert.Contains("ShowError('Info','Visit Cancelled')", browser.Post("btnForVisitCancel"))
        Assert.Equal("Y|Y", Browser.Sql("SELECT R.VREQCANCEL, V.CANCEL FROM VISITREQUEST R JOIN VISIT V ON V.VISITSLNO = R.VISITSLNO WHERE R.VREQBYDOCODE = 'D007'"))
        Browser.Sql("UPDATE SETTINGS SET VALUE = 'N' WHERE NAME = 'AUTOREQCONVERSION'")
        ' With AUTOREQCONVERSION off, the page no longer offers the cancel-converted button.
        Assert.DoesNotContain("btnCancelConvert", browser.Open(Browser.Page & "IP&DoCode=D001&IpNo=IP5001"))
    End Sub

    <Fact>
    Public Sub FilteredLists()
        Dim browser As Browser = OpenOp("")
        browser.Post("cmbRequestType", ("cmbRequestType", "A"))
        browser.Post("btnAddDoctor", ("txtRequestDate", Browser.Today))
        browser.Post("btSave", ("ddlAdmitReason", "R02"))
        ' AdmissionOnly=Y lists only admission requests, such as the one just saved with reason
        ' R02; ReferOnly=Y lists the others.
        Dim html As String = browser.Open(Browser.Page & "OP&DoCode=D001&AdmissionOnly=Y")
        Assert.Contains("Observation", html)
        Assert.Contains(">Admission</span>", html)
        Assert.DoesNotContain("Diabetic diet plan", html)
        html = browser.Open(Browser.Page & "OP&DoCode=D001&ReferOnly=Y")
        Assert.Contains("Diabetic diet plan", html)
        Assert.DoesNotContain(">Admission</span>", html)
        ' With Cmodule=NS, earlier requests are chosen by module rather than by doctor, so the
        ' seeded D001 requests are hidden.
        html = browser.Open(Browser.Page & "IP&DoCode=D001&IpNo=IP5001&Cmodule=NS")
        Assert.Contains("<option value=""B"">Advance Booking</option>", html)
        Assert.DoesNotContain("Diabetic diet plan", html)
        AddDoctor(browser, "D006", "Farah Ali", ("cmbRequestType", "D"))
        Assert.Contains("Dr.Farah Ali", browser.Post("btSave"))
        ' The request saved under the NS module stores the module code and the IP number, and its
        ' VREQBYDOCODE is empty.
        Assert.Equal("NS||IP5001", Saved("MODULECODE, VREQBYDOCODE, VREQIPNO", "D006"))
    End Sub

End Class
