Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Partial Public Class ReferenceRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the hospital settings. Page fields start fresh on each request, so every handler that
    ''' reads this field first refills it from _settings: Page_Load on the first request,
    ''' cmbRequestType_SelectedIndexChanged and ChkConversionOfReferenceRequestConstrain. A value
    ''' loaded in one postback is never seen in the next.
    ''' </summary>
    Private _HospitalSettings As New Cylaza.Mediware.CAS.Core.HospitalSettingsDto
    ''' <summary>
    ''' Read only in Page_Load on the first request. Its AutoRefVisit value is copied into
    ''' hdnVisitConversion, which carries it across postbacks to Page_Load and Save.
    ''' </summary>
    Private _DoctorSettings As New Cylaza.Mediware.CAS.Core.DoctorSettingsDto
    Private _settings As New Cylaza.Mediware.CAS.Domain.SettingsBLL
    ''' <summary>
    ''' Set to 1 by rptPreviousPresc_ItemDataBound when it binds a row labelled "Advance Booking".
    ''' Every row bound later in the same request then registers the script that shows the .ADVBK
    ''' elements. Each request gets a new page instance, so the flag starts at 0 again.
    ''' </summary>
    Private advanceBookingFlag As Integer = 0

    ''' <summary>
    ''' Wraps the single image button that ChkConversionOfReferenceRequestConstrain shows or hides.
    ''' The item-bound handler fills it with each row's btnCancelConvert.
    ''' </summary>
    Private Class ForEventControls
        Public Property ConvertCancelImgBtn As Web.UI.WebControls.ImageButton

    End Class

    ''' <summary>
    ''' Runs the session check on every request before any other work. On the first request it
    ''' builds the page in a fixed order. The request-type list must be bound before index 1 is
    ''' chosen for IP and before SelectedValue is read. The hospital list must be bound before its
    ''' SelectedValue is set to the session hospital.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objGenFun As New GenFunction
        objGenFun.CheckSession()

        If Not IsPostBack Then

            ' Binding an empty table gives the doctor repeater a bound state with its header but
            ' no items. ApprovalVisible looks up th0 inside the repeater's first child control.
            Dim dtDoctorReq As New DataTable
            rptRequestDoctor.DataSource = dtDoctorReq
            rptRequestDoctor.DataBind()

            DisableControls()
            SetcmbRequestTypeForIPOP()
            LoadHospital()
            LoadAdmissionReason()
            LoadData()
            hdnPatDoCode.Value = Request("DoCode")
            ' hdnHoCode starts as the session hospital. In Save it becomes the target hospital of
            ' B and V requests when the hospital is central. cmbRequestType_SelectedIndexChanged
            ' resets it for other request types. hdnHoCodeSession keeps the original session
            ' value.
            hdnHoCode.Value = Session("HoCode")
            hdnHoCodeSession.Value = Session("HoCode")
            ' The session hospital code must be one of the items LoadHospital bound just before
            ' this line.
            DdlHospital.SelectedValue = Session("HoCode")
            ' For IP the request-type list is D then I, so index 1 preselects "Reference to IP".
            ' With Cmodule NS the list is D, I, B, D, so index 1 is still I.
            If Request("OPIP") = "IP" Then
                PageDesignChangeForIP()
                cmbRequestType.SelectedIndex = 1

            End If
            _HospitalSettings = _settings.GetHospitalSettings()
            _DoctorSettings = _settings.GetDoctorSettings(Request("DoCode"))
            ' When AutoRefVisit is "Y", Save may mark consultation requests for automatic visit
            ' conversion. The check below also hides the hospital chooser.
            hdnVisitConversion.Value = _DoctorSettings.AutoRefVisit

            ' On first load with no explicit selection, SelectedValue is the first item's value.
            ' For OP that is "V", so a central hospital shows the chooser. For IP it is "I", so
            ' the chooser stays hidden and hdnCentralHosp becomes "N".
            If _HospitalSettings.CentralHospital = True And (cmbRequestType.SelectedValue = "B" Or cmbRequestType.SelectedValue = "V") Then
                objGenFun.RunScript(Page, " $('#tdDdlHospital').css('display', 'inline-block');", True)
                hdnCentralHosp.Value = "Y"
            Else
                objGenFun.RunScript(Page, " $('#tdDdlHospital').css('display', 'none');", True)
                hdnCentralHosp.Value = "N"
            End If
            chkRoutine.Checked = True

        End If

        ' Runs on every request, after the first-load block. For admission requests, or when the
        ' doctor converts visits automatically, the chooser is hidden. This script is registered
        ' after any show script above, so it takes effect.
        If cmbRequestType.SelectedValue = "A" Or hdnVisitConversion.Value = "Y" Then
            objGenFun.RunScript(Page, " $('#tdDdlHospital').css('display', 'none');", True)
        End If
        ' Reapplies the 250-character remark limit on every request while Advance Booking is
        ' selected. The type can change without the repeater being rebound, which would otherwise
        ' leave the 3990 limit from the last bind.
        changeRemarkMaxLength()
    End Sub

    ''' <summary>
    ''' Loads the patient's previous requests for the doctor in DOCODE, optionally narrowed to
    ''' DeptCode, into rptPreviousPresc. With Cmodule NS the module code is passed through;
    ''' otherwise it is empty. It always returns True.
    ''' </summary>
    Private Function LoadData(Optional ByVal DeptCode As String = "") As Boolean

        Dim dtRefer As New DataTable
        Dim objRefbll As New Cylaza.Mediware.CAS.Domain.ReferenceBLL
        Dim objGenFun As New GenFunction
        If Request("Cmodule") = "NS" Then
            dtRefer = objRefbll.GetReferenceItems(Request("PT_NO"), Request("DOCODE"), Nothing, DeptCode, Request("Cmodule"), "")
        Else
            dtRefer = objRefbll.GetReferenceItems(Request("PT_NO"), Request("DOCODE"), Nothing, DeptCode, "", "")
        End If

        ' Clearing the edit serial means that after any reload the page is no longer editing an
        ' existing request. Save then treats the next submission as new and runs its duplicate
        ' check.
        hdnEditReqNo.Value = ""

        ' The reason column is shown only when at least one previous request is an admission
        ' ('A'). Otherwise an empty AdmnReason column is added, so every row still carries that
        ' field.
        If dtRefer.Select("VISITTYPECODE='A'").Count > 0 Then
            objGenFun.RunScript(Page, "$('.tdreason').show();", True)
        Else
            objGenFun.RunScript(Page, "$('.tdreason').hide();", True)
            dtRefer.Columns.Add("AdmnReason")
        End If


        If dtRefer.Rows.Count > 0 Then
            DivRightSelected.Visible = True
            ' AdmissionOnly=Y lists only admission rows, newest VREQTODATE first. ReferOnly=Y
            ' lists every other type in the same order. Without either flag the whole table is
            ' bound in its original order.
            If Request("AdmissionOnly") = "Y" Then
                rptPreviousPresc.DataSource = dtRefer.Select("VISITTYPECODE='A'", "VREQTODATE DESC")
                rptPreviousPresc.DataBind()
            ElseIf Request("ReferOnly") = "Y" Then
                rptPreviousPresc.DataSource = dtRefer.Select("VISITTYPECODE<>'A'", "VREQTODATE DESC")
                rptPreviousPresc.DataBind()
            Else
                rptPreviousPresc.DataSource = dtRefer
                rptPreviousPresc.DataBind()

            End If

        Else
            ' With no previous requests the list is cleared, not left showing rows from view
            ' state.
            rptPreviousPresc.DataSource = Nothing
            rptPreviousPresc.DataBind()

        End If
        Return True
    End Function

    ''' <summary>
    ''' Only OP visits are checked. When OpConsultBLL.IsEditable says the visit, patient and doctor
    ''' combination cannot be edited, a document-ready script disables every input, select and
    ''' textarea. An exception is logged, and the page then stays editable.
    ''' </summary>
    Private Sub DisableControls()
        Try
            Dim objOPBll As New Cylaza.Mediware.CAS.Domain.OpConsultBLL
            If Request("OPIP") = "OP" Then
                If objOPBll.IsEditable(Request("VisitNo"), Request("pt_no"), Request("DoCode")) = False Then
                    RunScript("$(document).ready(function() {    $('input, select,  textarea').attr('disabled','disabled'); });")
                End If
            End If

        Catch ex As Exception
            Dim objGenfun As New GenFunction
            objGenfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
        End Try

    End Sub


    ''' <summary>
    ''' Adds the doctor picked into hidDoctorCode to the list of doctors to request, and rebinds
    ''' that list. It rejects the doctor if already listed, or if a matching earlier request exists.
    ''' On rejection it returns False before rebinding, so the list is unchanged. The five columns
    ''' match those built in rptRequestDoctor_ItemCommand and btnEditRef_ServerClick.
    ''' </summary>
    Private Function AddDoctor() As Boolean
        Dim dtNew As New DataTable

        dtNew.Columns.Add("DOC_NAME")
        dtNew.Columns.Add("VISITREMARKS")
        dtNew.Columns.Add("DO_CODE")
        dtNew.Columns.Add("SLNO")
        dtNew.Columns.Add("VAPPROVALREQ")

        Dim rptlabDocName As New Label
        Dim rptHidDocCode As New HtmlInputHidden
        Dim chkApprov As New HtmlInputCheckBox
        Dim rptTxtBox As New HtmlTextArea
        Dim IsApprochecked As Boolean
        Dim hidToDocode As New HtmlInputHidden
        Dim hidReqToDate As New HtmlInputHidden
        Dim reqtype As New HtmlInputHidden
        Dim ReqByMhCode As New HtmlInputHidden
        ' Always True, so a newly added doctor starts with approval "Y".
        IsApprochecked = True
        ' Rebinding replaces the repeater items, so each posted row is first copied into dtNew to
        ' keep its typed remarks and approval tick. Rows are renumbered 1..n. A row whose doctor
        ' code equals the new one aborts the add.
        For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
            rptlabDocName = rptRequestDoctor.Items(i).FindControl("lblDOCNAME")
            rptTxtBox = rptRequestDoctor.Items(i).FindControl("txtRemark")
            rptHidDocCode = rptRequestDoctor.Items(i).FindControl("rptDoctorCode")
            chkApprov = rptRequestDoctor.Items(i).FindControl("chkApprov")

            If rptHidDocCode.Value = hidDoctorCode.Value Then
                If cmbRequestType.SelectedValue = "A" Then
                    RunScript("ShowError('Warning','Admission Request Already Added for this Doctor');")
                Else
                    RunScript("ShowError('Warning','Reference Request Already Added for this Doctor');")
                End If

                Return False
            End If
            dtNew.Rows.Add(rptlabDocName.Text, rptTxtBox.Value.Trim, rptHidDocCode.Value, (i + 1), IIf(chkApprov.Checked = True, "Y", "N"))
        Next

        ' A second duplicate check runs against earlier requests. It matches on the same doctor,
        ' the same request-date text, the same request type and the same requesting hospital as
        ' hdnHoCode. Dates are compared as trimmed strings, so only identical text matches.
        For i As Integer = 0 To rptPreviousPresc.Items.Count - 1
            hidReqToDate = rptPreviousPresc.Items(i).FindControl("hidReqToDate")
            hidToDocode = rptPreviousPresc.Items(i).FindControl("hidToDoCode")
            ReqByMhCode = rptPreviousPresc.Items(i).FindControl("ReqMhCode")
            reqtype = rptPreviousPresc.Items(i).FindControl("hdnreqtype")

            If hidToDocode.Value = hidDoctorCode.Value And txtRequestDate.Value.Trim = hidReqToDate.Value.Trim And cmbRequestType.SelectedValue.Trim = reqtype.Value And ReqByMhCode.Value.Trim = hdnHoCode.Value.Trim Then
                If cmbRequestType.SelectedValue.Trim = "A" Then
                    RunScript("ShowError('Warning','Admission Request Already Generated for this Doctor on the Same Date');")
                Else
                    RunScript("ShowError('Warning','Reference Request Already Generated for this Doctor on the Same Date');")
                End If
                Return False
            End If
        Next


        ' The new doctor is appended with blank remarks. Its serial is the current count plus one;
        ' with two rows already listed, it gets SLNO 3.
        dtNew.Rows.Add(txtDoctorName.Value.Trim, "", hidDoctorCode.Value, rptRequestDoctor.Items.Count + 1, IIf(IsApprochecked = True, "Y", "N"))

        rptRequestDoctor.DataSource = dtNew
        rptRequestDoctor.DataBind()

        If rptRequestDoctor.Items.Count > 0 Then
            ' The last item is the doctor just added, so focus lands on its remark box.
            rptRequestDoctor.Items(rptRequestDoctor.Items.Count - 1).FindControl("txtRemark").Focus()
        End If
        ' Rebinding recreated the items, so the mandatory-remark class and the approval column
        ' visibility must be applied again.
        CheckMandatoryAndSetClass()

        ApprovalVisible()
        Return True
    End Function

    Private Sub RunScript(ByVal Script As String)
        ' The key combines the current time to the second with Rnd(1500), a fraction in [0, 1).
        ' Several scripts registered in the same request therefore get different keys.
        ' RegisterClientScriptBlock drops a second block with the same type and key.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Fills DdlHospital with the hospitals available to the session user, showing MHC_DESC and
    ''' storing MH_CODE. The "--Select--" item with value "0" is inserted after DataBind, because
    ''' DataBind rebuilds the item list. An empty result leaves the list empty. An exception is
    ''' logged.
    ''' </summary>
    Private Sub LoadHospital()

        Dim objadbll As New Cylaza.Mediware.CAS.Domain.HospitalBLL
        Dim dt As New DataTable

        Try

            dt = objadbll.GetMultiHospital(Session("UserCode"), "")
            If dt.Rows.Count > 0 Then
                DdlHospital.DataSource = dt
                DdlHospital.DataTextField = "MHC_DESC"
                DdlHospital.DataValueField = "MH_CODE"
                DdlHospital.DataBind()
                DdlHospital.Items.Insert(0, New ListItem("--Select--", "0"))
            End If

        Catch ex As Exception
            Dim objGenerFcn As New GenFunction()
            objGenerFcn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the admission-reason list the same way, with "--Select--" as value "0". Save sends a
    ''' reason code only when something other than "0" is selected.
    ''' </summary>
    Private Sub LoadAdmissionReason()
        Dim objIpAdmissionbll As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dtAdmReason As New DataTable

        Try

            dtAdmReason = objIpAdmissionbll.GetReasonForAdmissionType("")
            If dtAdmReason.Rows.Count > 0 Then
                ddlAdmitReason.DataSource = dtAdmReason
                ddlAdmitReason.DataTextField = "RSC_DESC"
                ddlAdmitReason.DataValueField = "RS_CODE"
                ddlAdmitReason.DataBind()
                ddlAdmitReason.Items.Insert(0, New System.Web.UI.WebControls.ListItem("--Select--", "0"))
            End If

        Catch ex As Exception
            Dim objGenFn As New GenFunction
            objGenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the request-type choices from OPIP. OP gives Consultation V, Admission A, Advance
    ''' Booking B and Diet Counseling D. Any other non-empty OPIP gives D and Reference to IP I.
    ''' Without OPIP nothing is bound here.
    ''' </summary>
    Private Sub SetcmbRequestTypeForIPOP()
        Dim dtReqlist As New DataTable
        Dim drow As DataRow

        dtReqlist.Columns.Add("ReqTypeText")
        dtReqlist.Columns.Add("ReqTypeValue")
        cmbRequestType.DataTextField = "ReqTypeText"
        cmbRequestType.DataValueField = "ReqTypeValue"

        If Not IsNothing(Request("OPIP")) Then
            If Request("OPIP") = "OP" Then
                drow = dtReqlist.NewRow
                drow("ReqTypeText") = "Consultation"
                drow("ReqTypeValue") = "V"
                dtReqlist.Rows.Add(drow)

                drow = dtReqlist.NewRow
                drow("ReqTypeText") = "Admission"
                drow("ReqTypeValue") = "A"
                dtReqlist.Rows.Add(drow)

                drow = dtReqlist.NewRow
                drow("ReqTypeText") = "Advance Booking"
                drow("ReqTypeValue") = "B"
                dtReqlist.Rows.Add(drow)

                drow = dtReqlist.NewRow
                drow("ReqTypeText") = "Diet Counseling"
                drow("ReqTypeValue") = "D"
                dtReqlist.Rows.Add(drow)
            Else
                drow = dtReqlist.NewRow()
                drow("ReqTypeText") = "Diet Counseling"
                drow("ReqTypeValue") = "D"
                dtReqlist.Rows.Add(drow)

                drow = dtReqlist.NewRow()
                drow("ReqTypeText") = "Reference to IP"
                drow("ReqTypeValue") = "I"
                dtReqlist.Rows.Add(drow)

            End If
            cmbRequestType.DataSource = dtReqlist
            cmbRequestType.DataBind()
        End If

        ' Cmodule NS appends B and D to the same table and rebinds. NS with no OPIP offers only B
        ' and D. NS with OPIP=IP gives D, I, B, D in that order.
        If Request("Cmodule") = "NS" Then
            drow = dtReqlist.NewRow
            drow("ReqTypeText") = "Advance Booking"
            drow("ReqTypeValue") = "B"
            dtReqlist.Rows.Add(drow)

            drow = dtReqlist.NewRow
            drow("ReqTypeText") = "Diet Counseling"
            drow("ReqTypeValue") = "D"
            dtReqlist.Rows.Add(drow)
            cmbRequestType.DataSource = dtReqlist
            cmbRequestType.DataBind()

        End If

    End Sub

    ''' <summary>
    ''' In IP mode the previous and skip buttons are hidden and the save button is relabelled.
    ''' </summary>
    Private Sub PageDesignChangeForIP()
        btnPrev.Visible = False
        btnSkip.Visible = False
        btSave.Text = "Send Request[Alt+S]"

    End Sub

    ''' <summary>
    ''' An empty message clears and hides #divMessage. Otherwise the message is written into the div
    ''' as HTML and shown. With bAutoHide it fades out after 6000 ms. The Rnd(500) suffix keeps the
    ''' script key distinct within a request, as in RunScript.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional ByVal bAutoHide As Boolean = True)
        Dim strScript As String

        If sMessage = "" Then
            strScript = "$('#divMessage').html('').hide();"
        Else
            strScript = "$('#divMessage').html('" & sMessage & "');$('#divMessage').show();"
            If bAutoHide Then
                strScript = strScript & "$('#divMessage').delay(6000).fadeOut('slow');"
            End If
        End If

        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(500), strScript, True)
    End Sub

    Protected Sub btnAddDoctor_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddDoctor.ServerClick
        ' hidDoctorCode is filled only when a doctor is chosen, so an empty value means no valid
        ' pick. Whatever AddDoctor returns, the doctor and department inputs are cleared so the
        ' next pick starts blank. setMaxlength runs on every click.
        If hidDoctorCode.Value <> String.Empty Then
            AddDoctor()
            txtDoctorName.Value = String.Empty
            hidDoctorCode.Value = String.Empty
            txtDept.Value = String.Empty
            hdntxtDept.Value = String.Empty
            hdnDeptCode.Value = String.Empty
        Else
            RunScript("ShowError('Warning','Enter Valid Doctor Name');")
        End If
        RunScript("setMaxlength();")

    End Sub

    Protected Sub btSave_Click(sender As Object, e As EventArgs) Handles btSave.Click
        ' Save reports success or failure through client scripts. Its Boolean result is not used
        ' here.
        Save()
    End Sub

    ''' <summary>
    ''' Turns each row of rptRequestDoctor into a ReferenceDto, validates it, and passes the whole
    ''' list to ReferenceBLL.Save in one call. An OpConsultDto is filled only for Cmodule WE. Every
    ''' validation failure returns before that call, so one bad row saves nothing. The outer Finally
    ''' re-enables the save button on every exit, including early returns.
    ''' </summary>
    Private Function Save() As Boolean

        Dim PresentDate As DateTime
        Dim objGenFun As New GenFunction
        Dim hospitalDto As New Cylaza.Mediware.CAS.Core.HospitalSettingsDto
        Dim objIPBll As New Cylaza.Mediware.CAS.Domain.IPConsultBLL
        Dim dtIpRegDet As New DataTable
        Dim objOpbll As New Cylaza.Mediware.CAS.Domain.OpConsultBLL
        Dim dtTblOPInv As New DataTable
        Dim settings As New Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim OpConsultdto As New Cylaza.Mediware.CAS.Core.OpConsultDto
        Dim dtResult As New DataTable()
        Dim ModuleCode As String = ""

        Try
            Dim lstRefer As New List(Of Cylaza.Mediware.CAS.Core.ReferenceDto)()
            Dim Refereritem As Cylaza.Mediware.CAS.Core.ReferenceDto
            Dim objRefbll As New Cylaza.Mediware.CAS.Domain.ReferenceBLL
            Dim chkApprov As HtmlInputCheckBox
            Dim rptHidDocCode As New HtmlInputHidden
            Dim rptTxtBox As New HtmlTextArea
            Dim hidToDocode As HtmlInputHidden
            Dim hidReqToDate As HtmlInputHidden
            Dim reqtype As HtmlInputHidden
            Dim ExistingReqDate As DateTime
            Dim objVisitBll As New Cylaza.Mediware.CAS.Domain.VisitBLL
            Dim VisitDTO As New Cylaza.Mediware.CAS.Core.VisitDto
            Dim objDocbll As Cylaza.Mediware.CAS.Domain.DoctorBLL

            Try
                hospitalDto = settings.GetHospitalSettings
                For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
                    Refereritem = New Cylaza.Mediware.CAS.Core.ReferenceDto
                    rptTxtBox = rptRequestDoctor.Items(i).FindControl("txtRemark")
                    ' With RsnMand=Y, a blank remark on any row stops the whole save.
                    If Request("RsnMand") IsNot Nothing Then
                        If Request("RsnMand") = "Y" Then
                            If rptTxtBox.Value.Trim = "" Then
                                RunScript("ShowError('Warning','Request reason cannot be blank');")
                                Return False
                            End If
                        End If
                    End If

                    rptHidDocCode = rptRequestDoctor.Items(i).FindControl("rptDoctorCode")
                    chkApprov = rptRequestDoctor.Items(i).FindControl("chkApprov")
                    ' For Cmodule NS the request has no requesting doctor and carries the IP
                    ' number from the query. For other modules the requesting doctor is DOCODE.
                    If Request("Cmodule") = "NS" Then
                        Refereritem.ReqByDoctorCode = ""
                        Refereritem.VisitRequestIpNo = Request("IpNo")

                    Else
                        Refereritem.ReqByDoctorCode = Request("DOCODE")
                    End If
                    Refereritem.ModuleCode = Request("Cmodule")
                    If ddlAdmitReason.SelectedValue <> "0" Then
                        Refereritem.RsCode = ddlAdmitReason.SelectedValue
                    End If

                    Refereritem.ReqToDoctorCode = rptHidDocCode.Value
                    Refereritem.RemarksBy = rptTxtBox.Value

                    ' Advance Booking dates include a time and use "dd/MM/yyyy hh:mm tt". Other
                    ' types use "dd/MM/yyyy". A parse failure returns False, and this code shows
                    ' no message.
                    If cmbRequestType.SelectedValue = "B" Then
                        If Not objGenFun.ConvertToDate(txtRequestDate.Value.Trim, PresentDate, "dd/MM/yyyy hh:mm tt") Then
                            Return False
                        End If
                    Else
                        If Not objGenFun.ConvertToDate(txtRequestDate.Value.Trim, PresentDate, "dd/MM/yyyy") Then
                            Return False
                        End If
                    End If
                    Refereritem.VisiReqToDate = PresentDate
                    '-----------------------------------------------check if op or IP.
                    If Request("OPIP") = "OP" Then
                        If Not objGenFun.ConvertToDate(Request("VisitDate"), PresentDate, "dd/MM/yyyy") Then
                            Return False
                        End If
                        Refereritem.VisitRequestIpNo = ""
                        Refereritem.VisitslNo = Request("VisitNo")
                    ElseIf Request("OPIP") = "IP" Then
                        Refereritem.VisitslNo = ""
                        Refereritem.VisitRequestIpNo = Request("IpNo")
                    End If

                    Refereritem.VisiReqByDate = Today.Date & " " & DateTime.Now.ToString("HH:mm:ss")
                    Refereritem.UserCode = Session("Usercode")
                    Refereritem.PtNo = Request("pt_no")


                    '----------------------------------------------- end check if op or IP.
                    If cmbRequestType.SelectedItem.Value = "V" Or cmbRequestType.SelectedItem.Value = "I" Then
                        If chkApprov.Checked = True Then
                            Refereritem.VisitPresReqApprove = "Y"
                        Else
                            Refereritem.VisitPresReqApprove = "N"
                        End If
                    End If

                    Refereritem.VisitType = cmbRequestType.SelectedItem.Value
                    hidToDocode = New HtmlInputHidden
                    hidReqToDate = New HtmlInputHidden
                    reqtype = New HtmlInputHidden

                    ' Each row is checked against every earlier request. A match needs the same
                    ' doctor, the same parsed date, the same type and no request under edit.
                    ' Advance Booking dates include the time, so B requests at 10:30 AM and 11:00
                    ' AM on the same day both pass. An earlier date that fails to parse also stops
                    ' the save.
                    For j As Integer = 0 To rptPreviousPresc.Items.Count - 1
                        hidReqToDate = rptPreviousPresc.Items(j).FindControl("hidReqToDate")
                        hidToDocode = rptPreviousPresc.Items(j).FindControl("hidToDoCode")
                        reqtype = rptPreviousPresc.Items(j).FindControl("hdnreqtype")


                        If reqtype.Value = "B" Then
                            If Not objGenFun.ConvertToDate(hidReqToDate.Value, ExistingReqDate, "dd/MM/yyyy hh:mm tt") Then
                                Return False
                            End If
                        Else
                            If Not objGenFun.ConvertToDate(hidReqToDate.Value, ExistingReqDate, "dd/MM/yyyy") Then
                                Return False
                            End If
                        End If

                        If hidToDocode.Value = Refereritem.ReqToDoctorCode And ExistingReqDate.Equals(Refereritem.VisiReqToDate) And cmbRequestType.SelectedValue.Trim = reqtype.Value And hdnEditReqNo.Value = "" Then
                            RunScript("ShowError('Warning','Reference Request Already Generated for this Doctor on the Same Date');")
                            Return False
                        End If
                    Next
                    ' Checked in priority order Routine, Urgent, Emergency. If none is ticked,
                    ' RequestType stays unset. Page_Load ticks Routine on first load.
                    If chkRoutine.Checked = True Then
                        Refereritem.RequestType = "R"
                    ElseIf chkUrgent.Checked = True Then
                        Refereritem.RequestType = "U"
                    ElseIf chkEmergency.Checked = True Then
                        Refereritem.RequestType = "E"
                    End If
                    ' Non-empty only after an edit was loaded. It tells the save which existing
                    ' request to update.
                    Refereritem.sRefEditSlno = hdnEditReqNo.Value
                    Refereritem.MultiHospitalCode = Session("HoCode")

                    ' For OP, each row repeats the visit lookup for the donor flag and unique
                    ' visit serial, and the emergency check on VisitNo.
                    If Request("OPIP") = "OP" Then
                        VisitDTO = objVisitBll.GetVisit(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "")
                        If VisitDTO.IsDonor = True Then
                            Refereritem.IsDonor = True
                        Else
                            Refereritem.IsDonor = False
                        End If
                        Refereritem.VscSlnoUniq = VisitDTO.VisitSlNoUnique
                        If objRefbll.CheckEmergency(Request("VisitNo")) = True Then
                            Refereritem.EmergencyPatient = True
                        Else
                            Refereritem.EmergencyPatient = False
                        End If

                    ElseIf Request("OPIP") = "IP" Then

                        ' For IP, the donor flag comes from the first admission-detail row: "Y"
                        ' gives True, any other value False. A DBNull leaves the DTO's default. An
                        ' empty table fails on Rows(0) and ends in the generic failure message.
                        dtIpRegDet = objIPBll.Get_IPAdmissDetails(Request("IpNo").Trim)
                        If dtIpRegDet IsNot Nothing Then
                            If IsDBNull(dtIpRegDet.Rows(0)("ISDONOR")) = False Then
                                If dtIpRegDet.Rows(0)("ISDONOR") = "Y" Then
                                    Refereritem.IsDonor = True
                                Else
                                    Refereritem.IsDonor = False
                                End If
                            End If
                        End If
                    End If
                    ' Only a central hospital sends B or V requests to the hospital in hdnHoCode.
                    ' Every other combination targets the session hospital.
                    If hospitalDto.CentralHospital = True Then
                        If cmbRequestType.SelectedItem.Value = "B" Or cmbRequestType.SelectedItem.Value = "V" Then
                            Refereritem.RequestToHospital = hdnHoCode.Value
                        Else
                            Refereritem.RequestToHospital = Session("HoCode")
                        End If
                    Else
                        Refereritem.RequestToHospital = Session("HoCode")
                    End If

                    ' With ConsultReqToMRD "Y", a consultation requested for the same calendar day
                    ' it is made is marked VisitRequestCancel "P". Only the date parts are
                    ' compared, so the time is ignored.
                    If hospitalDto.ConsultReqToMRD = "Y" Then
                        If Refereritem.VisiReqByDate.Date = Refereritem.VisiReqToDate.Date Then
                            If (Not String.IsNullOrEmpty(Refereritem.VisitType) AndAlso Refereritem.VisitType = "V") Then
                                Refereritem.VisitRequestCancel = "P"
                            End If
                        End If
                    End If

                    ' Automatic conversion applies only to consultation requests when the doctor
                    ' setting copied into hdnVisitConversion is "Y". With AllowAllDep=Y every such
                    ' row converts. Otherwise the requesting doctor and this row's doctor must
                    ' share DEPARTMENTCODE. A DBNull department counts as "", so two doctors
                    ' without departments match. A doctor code missing from the table makes the
                    ' row lookup fail, and the save ends in the generic error.
                    If cmbRequestType.SelectedItem.Value = "V" And hdnVisitConversion.Value = "Y" Then
                        If Request("AllowAllDep") = "Y" Then
                            Refereritem.AutoVisitConversion = "Y"
                        Else
                            ''-----------Chk add new doctor Dept code with existing doctor Dept code 
                            objDocbll = New Cylaza.Mediware.CAS.Domain.DoctorBLL()
                            Dim dtDoc As New DataTable()
                            Dim rowPrescDoc, rowAddDoc As DataRow
                            Dim strPresDoc_dept As String = ""
                            Dim strAddDoc_dept As String = ""

                            dtDoc = objDocbll.GetDoctorDepartment()

                            rowPrescDoc = dtDoc.Select("DocCode='" & Request("DoCode") & "'").FirstOrDefault
                            If IsDBNull(rowPrescDoc("DEPARTMENTCODE")) = False Then
                                strPresDoc_dept = CType(rowPrescDoc("DEPARTMENTCODE"), String)
                            End If

                            rowAddDoc = dtDoc.Select("DocCode='" & rptHidDocCode.Value & "'").FirstOrDefault

                            If IsDBNull(rowAddDoc("DEPARTMENTCODE")) = False Then
                                strAddDoc_dept = CType(rowAddDoc("DEPARTMENTCODE"), String)
                            End If

                            If strPresDoc_dept = strAddDoc_dept Then
                                Refereritem.AutoVisitConversion = "Y"
                            End If
                        End If

                    End If
                    lstRefer.Add(Refereritem)
                Next

                ' Only module WE fills the consultation DTO: doctor, visit, patient, parsed visit
                ' date, user, session hospital, and age in days, months and years from the first
                ' GetPatAge row. Other modules pass an empty DTO and an empty module code.
                If Request("Cmodule") = "WE" Then
                    Dim VisitDate As DateTime
                    ModuleCode = Request("Cmodule")
                    If Not objGenFun.ConvertToDate(Request("VisitDate"), VisitDate, "dd/MM/yyyy") Then
                        Return False
                    End If
                    OpConsultdto.DoctorCode = Request("DoCode")
                    OpConsultdto.VisitSlNo = Request("VisitNo")
                    OpConsultdto.PatientNo = Request("pt_no")
                    OpConsultdto.VisitDate = VisitDate
                    OpConsultdto.UserCode = Session("Usercode")
                    OpConsultdto.MultiHospitalCode = Session("HoCode").ToString()
                    dtResult = objRefbll.GetPatAge(Request("pt_no"))
                    If dtResult.Rows.Count > 0 Then
                        OpConsultdto.DayAge = dtResult.Rows(0).Item("PTN_DAYAGE")
                        OpConsultdto.MonthAge = dtResult.Rows(0).Item("PTN_MONTHAGE")
                        OpConsultdto.YearAge = dtResult.Rows(0).Item("PTN_YEARAGE")
                    End If
                End If
                ' If no doctor was added, nothing is saved and no message is shown. The function
                ' then ends without a Return and yields False.
                If lstRefer.Count > 0 Then

                    Dim AdmitNo As String = ""
                    If objRefbll.Save(lstRefer, AdmitNo, "", OpConsultdto, ModuleCode) = True Then
                        ' After a successful save the doctor list is emptied. It is then bound to
                        ' an empty table so the header stays available to ApprovalVisible.
                        rptRequestDoctor.DataSource = Nothing
                        rptRequestDoctor.DataBind()
                        If Request("OPIP") = "OP" Then
                            RunScript("ShowError('Info','Data Saved');")
                            Dim dtbl = New DataTable()
                            rptRequestDoctor.DataSource = dtbl
                            rptRequestDoctor.DataBind()
                            ' For OP, a visit whose status is "C" with RECONSULT "Y" has its
                            ' reconsult status changed. Both columns must be non-null before they
                            ' are compared. If that update fails, an error is shown, but the
                            ' requests are already saved and Save still returns True.
                            dtTblOPInv = objOpbll.GetReconsultstatus(Request("VisitNo"), Request("DoCode"))

                            If dtTblOPInv IsNot Nothing AndAlso dtTblOPInv.Rows.Count > 0 Then
                                If (Not IsDBNull(dtTblOPInv.Rows(0)("VSC_STATUS")) And Not IsDBNull(dtTblOPInv.Rows(0)("RECONSULT"))) AndAlso ((dtTblOPInv.Rows(0)("VSC_STATUS") = "C") And (dtTblOPInv.Rows(0)("RECONSULT") = "Y")) Then
                                    If objOpbll.ChangeReconsultStatus(Request("VisitNo"), Request("Docode")) = True Then

                                    Else
                                        RunScript("ShowError('Error','Unable to update visit status');")
                                    End If
                                End If
                            End If

                        Else
                            RunScript("ShowError('Info','Data Saved');")
                            Dim dtbl = New DataTable()
                            rptRequestDoctor.DataSource = dtbl
                            rptRequestDoctor.DataBind()
                        End If
                        ' LoadData refreshes the earlier-request list so the new requests appear.
                        ' It also clears the edit serial.
                        objOpbll.UpdateRsltReadyStatus(Request("VisitNo"), Request("DoCode"))
                        LoadData()
                        Return True
                    Else
                        RunScript("ShowError('Error','Failed Save.');")
                        Return False
                    End If
                End If


            Catch ex As Exception
                ' Any exception in building or saving is logged, reported as "Failed Save." and
                ' returns False.
                objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
                RunScript("ShowError('Error','Failed Save.');")
                Return False

            End Try
        Finally
            RunScript("$('#btSave').removeAttr('disabled');")
        End Try
    End Function

    ''' <summary>
    ''' Shows the approval column, header th0 and each item's td0, only while Consultation (V) is
    ''' selected. The header cell is found through the repeater's first child control. Any
    ''' exception, such as a missing header, returns False; callers ignore the result.
    ''' </summary>
    Public Function ApprovalVisible() As Boolean

        Try
            If cmbRequestType.SelectedItem.Value = "V" Then
                rptRequestDoctor.Controls(0).Controls(0).FindControl("th0").Visible = True
                For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
                    rptRequestDoctor.Items(i).FindControl("td0").Visible = True
                Next
            Else
                rptRequestDoctor.Controls(0).Controls(0).FindControl("th0").Visible = False
                For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
                    rptRequestDoctor.Items(i).FindControl("td0").Visible = False
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' With RsnMand=Y, gives every remark box the class "Mandatory" and returns True. In every
    ''' other case it ends without a Return and yields False, and exceptions also return False.
    ''' </summary>
    Public Function CheckMandatoryAndSetClass() As Boolean
        Try
            Dim txtRemarks As New HtmlTextArea
            If Request("RsnMand") IsNot Nothing Then
                If Request("RsnMand") = "Y" Then
                    For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
                        txtRemarks = rptRequestDoctor.Items(i).FindControl("txtRemark")
                        If txtRemarks IsNot Nothing Then
                            txtRemarks.Attributes.Add("class", "Mandatory")
                        End If
                    Next
                    Return True
                End If
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DeleteRow rebuilds the list from the posted rows, leaving out the row whose doctor code
    ''' equals the command argument. Each row keeps its old position as SLNO, so deleting the second
    ''' of three leaves SLNO 1 and 3. Clearing the edit serial makes the next save a new request.
    ''' Any other command rebinds nothing but still reapplies the class and column visibility.
    ''' </summary>
    Protected Sub rptRequestDoctor_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptRequestDoctor.ItemCommand

        Select Case e.CommandName
            Case "DeleteRow"
                Dim dtNew As New DataTable()

                dtNew.Columns.Add("DOC_NAME")
                dtNew.Columns.Add("VISITREMARKS")
                dtNew.Columns.Add("DO_CODE")
                dtNew.Columns.Add("SLNO")
                dtNew.Columns.Add("VAPPROVALREQ")
                hdnEditReqNo.Value = ""
                Dim rptlabDocName As New Label
                Dim rptHidDocCode As New HtmlInputHidden
                Dim chkApprov As New HtmlInputCheckBox
                Dim rptTxtBox As New HtmlTextArea

                For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
                    rptlabDocName = rptRequestDoctor.Items(i).FindControl("lblDOCNAME")
                    rptTxtBox = rptRequestDoctor.Items(i).FindControl("txtRemark")
                    rptHidDocCode = rptRequestDoctor.Items(i).FindControl("rptDoctorCode")
                    chkApprov = rptRequestDoctor.Items(i).FindControl("chkApprov")

                    If rptHidDocCode.Value <> e.CommandArgument.ToString() Then
                        dtNew.Rows.Add(rptlabDocName.Text, rptTxtBox.Value.Trim, rptHidDocCode.Value, (i + 1), IIf(chkApprov.Checked = True, "Y", "N"))
                    End If

                Next

                rptRequestDoctor.DataSource = dtNew
                rptRequestDoctor.DataBind()
            Case Else

        End Select


        CheckMandatoryAndSetClass()
        ApprovalVisible()

    End Sub

    ''' <summary>
    ''' Settings are reloaded because page fields do not survive postbacks. A central hospital keeps
    ''' the chosen hospital in hdnHoCode only for B and V. Every other type, and every non-central
    ''' hospital, goes back to the session hospital.
    ''' </summary>
    Protected Sub cmbRequestType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbRequestType.SelectedIndexChanged
        Try

            ApprovalVisible()
            _HospitalSettings = _settings.GetHospitalSettings()

            If _HospitalSettings.CentralHospital = True Then
                If cmbRequestType.SelectedItem.Value = "B" Or cmbRequestType.SelectedItem.Value = "V" Then
                Else
                    hdnHoCode.Value = Session("HoCode")
                End If
            Else

                hdnHoCode.Value = Session("HoCode")
            End If

            '----------------------------------Check admission Page Call From reference popup page-------------------------------
            If cmbRequestType.SelectedItem.Value = "A" Then
                ' For an admission, the page's own doctor from DoCode is prefilled as the
                ' requested doctor. If GetDoctorInfo returns no row, both fields keep their
                ' earlier values.
                If Len(Request("DoCode")) > 0 Then
                    Dim dt As New DataTable
                    Dim objDBll As New Cylaza.Mediware.CAS.Domain.DoctorBLL
                    dt = objDBll.GetDoctorInfo(Request("DoCode"))
                    If dt.Rows.Count > 0 Then
                        txtDoctorName.Value = dt.Rows(0)("Doc_Name") & ""
                        hidDoctorCode.Value = Request("DoCode")
                    End If

                End If
                ' With AdmissionOnly=Y, the prefilled doctor is added at once by running the
                ' add-button handler directly.
                If Request("AdmissionOnly") = "Y" Then
                    btnAddDoctor_ServerClick(sender, e)
                End If

            End If


        Catch ex As Exception
            Dim objGenfun As New GenFunction
            objGenfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' DelRow and CancelConvert both store the request serial and run the client CancelRequest
    ''' function. hdnCancelActionFor keeps the command name so btnForVisitCancel_ServerClick knows
    ''' which cancellation to perform. EditRow stores the serial and clicks btnEditRef on the
    ''' client, which posts back into btnEditRef_ServerClick.
    ''' </summary>
    Protected Sub rptPreviousPresc_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptPreviousPresc.ItemCommand

        Select Case e.CommandName
            Case "DelRow"
                Dim VisitNo As String = e.CommandArgument
                hdnVisitNoForCancel.Value = VisitNo
                Dim objgenfunction As New GenFunction
                objgenfunction.RunScript(Page, "CancelRequest('" & VisitNo & "');", True)

            Case "CancelConvert"
                Dim VisitNo As String = e.CommandArgument
                hdnVisitNoForCancel.Value = VisitNo
                Dim objgenfunction As New GenFunction
                objgenfunction.RunScript(Page, "CancelRequest('" & VisitNo & "');", True)
            Case "EditRow"
                hdnEditReqNo.Value = e.CommandArgument
                Dim objgenfunction As New GenFunction
                objgenfunction.RunScript(Page, "$('#btnEditRef').click();", True)
        End Select

        ' Written for every command, so a later cancel acts on the last command issued.
        hdnCancelActionFor.Value = e.CommandName
    End Sub

    ''' <summary>
    ''' Sets each earlier-request row's icons according to its type label. imgReqstCon marks a
    ''' request that has progressed, and showing it hides the delete button. The convert-cancel
    ''' button is finally decided by ChkConversionOfReferenceRequestConstrain. Rows whose label
    ''' matches no branch keep their template defaults.
    ''' </summary>
    Protected Sub rptPreviousPresc_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptPreviousPresc.ItemDataBound

        Dim Objhidvsislno As New HtmlInputHidden
        Dim ObjhidCancel As New HtmlInputHidden
        Dim ObjhidClose As New HtmlInputHidden
        Dim objEventControls As New ForEventControls
        Dim objGenfun As New GenFunction
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim lblReqtype = CType(e.Item.FindControl("lblVisitType"), Label)
            Objhidvsislno = CType(e.Item.FindControl("hidVisitSlno"), HtmlInputHidden)
            ObjhidCancel = CType(e.Item.FindControl("hidCancel"), HtmlInputHidden)
            ObjhidClose = CType(e.Item.FindControl("hidClose"), HtmlInputHidden)
            If lblReqtype.Text = "Admission" Then
                ' For admissions a row that is not cancelled and has any close value gets the
                ' progressed icon.
                If ObjhidCancel.Value.ToUpper() <> "Y" AndAlso ObjhidClose.Value <> "" Then
                    CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                    CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False
                End If
                objEventControls.ConvertCancelImgBtn = CType(e.Item.FindControl("btnCancelConvert"), ImageButton)
                ChkConversionOfReferenceRequestConstrain(objEventControls)

                If advanceBookingFlag = 1 Then
                    objGenfun.RunScript(Page, "$('.ADVBK').show();", True)
                Else
                    objGenfun.RunScript(Page, "$('.ADVBK').css({display:'none'});", True)
                End If

            ElseIf lblReqtype.Text = "Advance Booking" Then
                If ObjhidCancel.Value.ToUpper <> "Y" AndAlso ObjhidClose.Value <> "" Then
                    CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                    CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False
                End If
                objEventControls.ConvertCancelImgBtn = CType(e.Item.FindControl("btnCancelConvert"), ImageButton)
                ChkConversionOfReferenceRequestConstrain(objEventControls)
                advanceBookingFlag = 1
                objGenfun.RunScript(Page, "$('.ADVBK').show();", True)
            ElseIf lblReqtype.Text = "Consultation" Then
                ' A consultation with a visit serial gets the plain progressed icon. A
                ' consultation with no serial but a close value of "Y" gets the icon styled as
                ' closed, with a tooltip.
                If ObjhidCancel.Value.ToUpper() <> "Y" Then
                    If Objhidvsislno.Value <> "" Then
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                        CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False
                    ElseIf ObjhidClose.Value = "Y" Then
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Attributes.Add("class", "Clsvisitclose")
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Attributes.Add("title", "Visit request closed")
                        CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False

                    End If

                End If
                objEventControls.ConvertCancelImgBtn = CType(e.Item.FindControl("btnCancelConvert"), ImageButton)
                ChkConversionOfReferenceRequestConstrain(objEventControls)
                If advanceBookingFlag = 1 Then
                    objGenfun.RunScript(Page, "$('.ADVBK').show();", True)
                Else
                    objGenfun.RunScript(Page, "$('.ADVBK').css({display:'none'});", True)
                End If

            ElseIf lblReqtype.Text = "Diet Counseling" Then
                If ObjhidCancel.Value.ToUpper() <> "Y" Then
                    If Objhidvsislno.Value <> "" Then
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                        CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False
                    End If

                End If
                objEventControls.ConvertCancelImgBtn = CType(e.Item.FindControl("btnCancelConvert"), ImageButton)
                ChkConversionOfReferenceRequestConstrain(objEventControls)
                If advanceBookingFlag = 1 Then
                    objGenfun.RunScript(Page, "$('.ADVBK').show();", True)
                Else
                    objGenfun.RunScript(Page, "$('.ADVBK').css({display:'none'});", True)
                End If

            ElseIf lblReqtype.Text = "Reference to IP" Then
                If ObjhidCancel.Value.ToUpper() <> "Y" Then
                    If Objhidvsislno.Value <> "" Then
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                        CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False

                    End If
                End If

                ' Reference-to-IP rows offer convert-cancel only when the row is not cancelled,
                ' its close value is "Y" and it has a visit serial. Even then the hospital setting
                ' and IP mode must allow it. In all other cases the button is hidden.
                If ObjhidCancel.Value.ToUpper() <> "Y" And ObjhidClose.Value.ToUpper() = "Y" Then
                    If Objhidvsislno.Value <> "" Then
                        objEventControls.ConvertCancelImgBtn = CType(e.Item.FindControl("btnCancelConvert"), ImageButton)
                        ChkConversionOfReferenceRequestConstrain(objEventControls)
                    Else
                        CType(e.Item.FindControl("btnCancelConvert"), ImageButton).Visible = False
                    End If
                Else
                    CType(e.Item.FindControl("btnCancelConvert"), ImageButton).Visible = False
                End If


                If advanceBookingFlag = 1 Then
                    objGenfun.RunScript(Page, "$('.ADVBK').show();", True)
                Else
                    objGenfun.RunScript(Page, "$('.ADVBK').css({display:'none'});", True)
                End If


            ElseIf lblReqtype.Text = "Reference to OP" Then
                ' For reference-to-OP rows the whole check sits inside the not-cancelled test. A
                ' cancelled row keeps the template's default button visibility.
                If ObjhidCancel.Value.ToUpper() <> "Y" Then
                    If Objhidvsislno.Value <> "" Then
                        CType(e.Item.FindControl("imgReqstCon"), HtmlImage).Visible = True
                        CType(e.Item.FindControl("btnDel"), ImageButton).Visible = False
                    End If
                    If ObjhidCancel.Value.ToUpper() <> "Y" And ObjhidClose.Value.ToUpper() = "Y" Then
                        If Objhidvsislno.Value <> "" Then
                            objEventControls.ConvertCancelImgBtn = CType(e.Item.FindControl("btnCancelConvert"), ImageButton)
                            ChkConversionOfReferenceRequestConstrain(objEventControls)
                        Else
                            CType(e.Item.FindControl("btnCancelConvert"), ImageButton).Visible = False
                        End If
                    Else
                        CType(e.Item.FindControl("btnCancelConvert"), ImageButton).Visible = False
                    End If

                End If
                If advanceBookingFlag = 1 Then
                    objGenfun.RunScript(Page, "$('.ADVBK').show();", True)
                Else
                    objGenfun.RunScript(Page, "$('.ADVBK').css({display:'none'});", True)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Performs the cancellation chosen earlier in rptPreviousPresc_ItemCommand. With no stored
    ''' serial it only reloads the list. DelRow cancels through CancelVisit and clears the stored
    ''' serial on success.
    ''' </summary>
    Protected Sub btnForVisitCancel_ServerClick(sender As Object, e As EventArgs) Handles btnForVisitCancel.ServerClick
        Dim objGenFn As New GenFunction

        Try
            Dim objRefBll As New Cylaza.Mediware.CAS.Domain.ReferenceBLL
            Dim dtRefer As New DataTable
            If hdnVisitNoForCancel.Value <> "" Then

                If hdnCancelActionFor.Value = "DelRow" Then

                    If objRefBll.CancelVisit(hdnVisitNoForCancel.Value.Trim) = True Then
                        objGenFn.RunScript(Page, "ShowError('Info','Request Cancelled')", False)
                        hdnVisitNoForCancel.Value = ""
                    Else
                        objGenFn.RunScript(Page, "ShowError('Error','Error, Cannot Cancelled Visit')", False)
                    End If
                ElseIf hdnCancelActionFor.Value = "CancelConvert" Then
                    ' CancelConvert looks up the stored serial among all of the patient's requests
                    ' to this doctor. If several rows match, the last one wins. Its date is parsed
                    ' date-only.
                    Dim ReqSlNo As String = ""
                    Dim ReqDate As DateTime
                    Dim VisitTypeCode As String = ""
                    dtRefer = objRefBll.GetReferenceItems(Request("PT_NO"), Request("DOCODE"), Nothing, "", "", "")
                    For Each drow As DataRow In dtRefer.Rows
                        If drow("VREQSLNO") = hdnVisitNoForCancel.Value Then
                            ReqSlNo = drow("VREQSLNO")
                            objGenFn.ConvertToDate(drow("VREQTODATE"), ReqDate, "dd/MM/yyyy")
                            VisitTypeCode = drow("VISITTYPECODE")
                        End If

                    Next
                    ' If the serial was not found, an error is shown and the handler exits before
                    ' LoadData, so the list is not refreshed.
                    If String.IsNullOrEmpty(ReqSlNo) = True Or String.IsNullOrEmpty(VisitTypeCode) = True Then
                        objGenFn.RunScript(Page, "ShowError('Error','Error, Cannot Cancel Visit')", False)
                        Exit Sub
                    End If
                    ' The messages treat True as cancelled and False as refused because the
                    ' patient was already consulted.
                    Dim blnres As Boolean = objRefBll.ReferedPatientConsultedCancel(Request("Pt_no"), ReqSlNo, ReqDate, VisitTypeCode)
                    If IsNothing(blnres) = True Then
                        objGenFn.RunScript(Page, "ShowError('Error','Error on Visit Cancel')", True)
                    ElseIf blnres = True Then
                        objGenFn.RunScript(Page, "ShowError('Info','Visit Cancelled')", True)
                    ElseIf blnres = False Then
                        objGenFn.RunScript(Page, "ShowError('Error','Cannot cancel Visit, Patient Consulted ')", True)
                    End If
                End If
            End If
            ' Reloading shows the new request states and clears any edit serial.
            LoadData()
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
            objGenFn.RunScript(Page, "ShowError('Error','Error, Cannot Cancel Visit')", False)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads hospital settings on every call, which happens once per bound row. The button is
    ''' visible only when automatic request conversion is on and the page is in IP mode. An
    ''' exception is logged, and the button keeps the visibility it had.
    ''' </summary>
    Private Sub ChkConversionOfReferenceRequestConstrain(ByVal _controlBtn As ForEventControls)
        Dim objGenFx As New GenFunction
        Try
            _HospitalSettings = _settings.GetHospitalSettings()
            If _HospitalSettings.AutoReqConversion = True And (Request("OPIP") = "IP") Then
                _controlBtn.ConvertCancelImgBtn.Visible = True
            Else
                _controlBtn.ConvertCancelImgBtn.Visible = False
            End If

        Catch ex As Exception
            objGenFx.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the remark limit when each row is bound: 250 characters for Advance Booking, 3990 for
    ''' every other type. Header and footer items are skipped.
    ''' </summary>
    Protected Sub rptRequestDoctor_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptRequestDoctor.ItemDataBound

        If cmbRequestType.SelectedValue = "B" Then
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                CType(e.Item.FindControl("txtRemark"), HtmlTextArea).Attributes.Add("maxlength", "250")

            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                CType(e.Item.FindControl("txtRemark"), HtmlTextArea).Attributes.Add("maxlength", "3990")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only tightens the limit to 250. Switching away from Advance Booking keeps 250 on existing
    ''' rows until the repeater is next bound.
    ''' </summary>
    Private Sub changeRemarkMaxLength()

        If cmbRequestType.SelectedValue = "B" Then
            For i As Integer = 0 To rptRequestDoctor.Items.Count - 1
                CType(rptRequestDoctor.Items(i).FindControl("txtRemark"), HtmlTextArea).Attributes.Add("maxlength", "250")
            Next
        End If

    End Sub
    ' Feeds the department and doctor choosers: the doctors of deptCode (all when empty) whose name holds text.
    <System.Web.Services.WebMethod()>
    Public Shared Function GetDoctorList(ByVal deptCode As String, ByVal text As String) As List(Of Dictionary(Of String, String))
        ' A shared page method, so it reads no page or session state. It matches names
        ' case-insensitively as substrings, and a null text matches every doctor. Department codes
        ' are compared through ToString, so a DBNull department equals "". Each match is returned
        ' as a dictionary with four keys.
        Dim objDocbll As New Cylaza.Mediware.CAS.Domain.DoctorBLL
        Dim doctors As New List(Of Dictionary(Of String, String))
        For Each row As DataRow In objDocbll.GetDoctorDepartment().Rows
            If (String.IsNullOrEmpty(deptCode) OrElse row("DEPARTMENTCODE").ToString() = deptCode) AndAlso row("DocName").ToString().IndexOf(If(text, ""), StringComparison.OrdinalIgnoreCase) >= 0 Then
                doctors.Add(New Dictionary(Of String, String) From {{"DocCode", row("DocCode").ToString()}, {"DocName", row("DocName").ToString()},
                                                                   {"DeptCode", row("DEPARTMENTCODE").ToString()}, {"DeptDesc", row("DeptDesc").ToString()}})
            End If
        Next
        Return doctors
    End Function

    ''' <summary>
    ''' Loads the single request whose serial is in hdnEditReqNo and shows it as the only row of the
    ''' doctor list. Its stored remarks and approval value are filled in, with SLNO 1. hdnEditReqNo
    ''' stays set, so Save sends it as the edit serial and skips the duplicate check against earlier
    ''' requests. If nothing is found, the list is left as it was.
    ''' </summary>
    Protected Sub btnEditRef_ServerClick(sender As Object, e As EventArgs) Handles btnEditRef.ServerClick
        Dim dtNew As New DataTable()
        Dim dtRefer As New DataTable
        Dim objRefbll As New Cylaza.Mediware.CAS.Domain.ReferenceBLL
        Dim objGenFun As GenFunction
        Try

            dtNew.Columns.Add("DOC_NAME")
            dtNew.Columns.Add("VISITREMARKS")
            dtNew.Columns.Add("DO_CODE")
            dtNew.Columns.Add("SLNO")
            dtNew.Columns.Add("VAPPROVALREQ")
            dtRefer = objRefbll.GetReferenceItems(Request("PT_NO"), Request("DOCODE"), Nothing, "", "", hdnEditReqNo.Value)
            If dtRefer.Rows.Count > 0 Then
                dtNew.Rows.Add(dtRefer.Rows(0)("DOCTORTONAME").ToString, dtRefer.Rows(0)("VISITREMARKS").ToString, dtRefer.Rows(0)("VREQTODOCODE").ToString, 1, dtRefer.Rows(0)("VAPPROVALREQ").ToString)

                rptRequestDoctor.DataSource = dtNew
                rptRequestDoctor.DataBind()
                ' The only row is the loaded request, so focus goes to its remark box. The class
                ' and column visibility are applied again because the items were recreated.
                If rptRequestDoctor.Items.Count > 0 Then
                    rptRequestDoctor.Items(rptRequestDoctor.Items.Count - 1).FindControl("txtRemark").Focus()
                End If
                CheckMandatoryAndSetClass()

                ApprovalVisible()

            End If
        Catch ex As Exception
            objGenFun = New GenFunction
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & "", ex, "", "")
        End Try
    End Sub
End Class
