<%@ Page Language="vb" AutoEventWireup="false" Inherits="ReferenceRequest" CodeBehind="ReferenceRequest.aspx.vb" %>

<!DOCTYPE html>
<html>

<head>
    <link rel="stylesheet" href="../node_modules/jquery-ui/dist/themes/base/jquery-ui.min.css" />
    <script type="text/javascript" src="../node_modules/jquery/dist/jquery.min.js"></script>
    <script type="text/javascript" src="../node_modules/jquery-ui/dist/jquery-ui.min.js"></script>
    <style type="text/css">
        #divMessage { display: none; padding: 4px 8px; margin: 4px 0; }
        .msgInfo { background-color: #DFF0D8; } .msgWarning { background-color: #FCF8E3; } .msgError { background-color: #F2DEDE; }
    </style>
    <script type="text/javascript">
        // Shows a message (kind: Warning, Info or Error) on the page.
        function ShowError(kind, text) {
            $(function () {
                $('#divMessage').stop(true, true).attr('class', 'msg' + kind).text(text).show().delay(6000).fadeOut('slow');
            });
        }

        // Asks before cancelling request reqSlNo; the server already holds the number and the action.
        function CancelRequest(reqSlNo) {
            $(function () {
                $('#TxtCancellationRemarks').attr('data-vrqslno', reqSlNo);
                $('.divCancelVisitMsgBox').show();
            });
        }

        // Keeps each textarea's text within its maxlength.
        function setMaxlength() {
            $('textarea[maxlength]').off('input.maxlength').on('input.maxlength', function () {
                var max = parseInt($(this).attr('maxlength'), 10);
                if (this.value.length > max) {
                    this.value = this.value.substr(0, max);
                }
            });
        }

        // The picker chooses another day in the same format; Advance Booking keeps a time.
        function DrawDatePicker() {
            $('#txtRequestDate').datepicker({
                dateFormat: 'dd/mm/yy',
                defaultDate: '<%= DateTime.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)%>',
                onSelect: function (day) {
                    if ($('#cmbRequestType').val() == 'B') {
                        $(this).val(day + '<%= DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", Globalization.CultureInfo.InvariantCulture)%>'.substr(10));
                    }
                }
            });
        }

        // With reset, the date box gets today, with the time while Advance Booking is chosen;
        // the picker serves Advance Booking, and every type with CheckConsultday=Y.
        function SetRequestDate(reset) {
            var booking = $('#cmbRequestType').val() == 'B';
            if (reset) {
                $('#txtRequestDate').val(booking ? '<%= DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", Globalization.CultureInfo.InvariantCulture)%>' : '<%= DateTime.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)%>');
            }
            $('#txtRequestDate').datepicker('destroy');
            if ('<%= HttpUtility.JavaScriptStringEncode(Request("CheckConsultday"))%>' == 'Y' || booking) {
                DrawDatePicker();
            }
        }

        // Doctors with their departments from the page method, narrowed to a department and to the typed text.
        function GetDoctors(deptCode, text, done) {
            $.ajax({
                type: 'POST', url: 'ReferenceRequest.aspx/GetDoctorList', contentType: 'application/json; charset=utf-8', dataType: 'json',
                data: JSON.stringify({ deptCode: deptCode, text: text }),
                success: function (result) { done(result.d); }
            });
        }

        function DrawChoosers() {
            $('#txtDept').autocomplete({
                minLength: 0,
                source: function (request, response) {
                    GetDoctors('', '', function (doctors) {
                        var seen = {}, departments = [];
                        $.each(doctors, function (i, doctor) {
                            if (doctor.DeptCode && !seen[doctor.DeptCode]) {
                                seen[doctor.DeptCode] = true;
                                departments.push({ label: doctor.DeptDesc, value: doctor.DeptDesc, code: doctor.DeptCode });
                            }
                        });
                        response($.ui.autocomplete.filter(departments, request.term));
                    });
                },
                select: function (event, ui) {
                    $('#hdnDeptCode').val(ui.item.code);
                    $('#hdntxtDept').val(ui.item.value);
                    $('#txtDoctorName, #hidDoctorCode').val('');
                }
            }).on('focus', function () { $(this).autocomplete('search', $(this).val()); })
              .on('change', function () { if ($(this).val() == '') $('#hdnDeptCode, #hdntxtDept').val(''); });
            $('#txtDoctorName').autocomplete({
                minLength: 0,
                source: function (request, response) {
                    GetDoctors($('#hdnDeptCode').val(), request.term, function (doctors) {
                        response($.map(doctors, function (doctor) {
                            return { label: doctor.DocName + ' (' + doctor.DeptDesc + ')', value: doctor.DocName, code: doctor.DocCode };
                        }));
                    });
                },
                select: function (event, ui) { $('#hidDoctorCode').val(ui.item.code); }
            }).on('focus', function () { $(this).autocomplete('search', $(this).val()); });
        }

        // Runs after the page loads and after every partial postback.
        function pageLoad(sender, args) {
            DrawChoosers();
            setMaxlength();
            if (!args.get_isPartialLoad()) {
                if ($('#hdnPatDoCode').val() == '') $('#hdnPatDoCode').val('<%= HttpUtility.JavaScriptStringEncode(Request("DoCode"))%>');
                if ('<%= HttpUtility.JavaScriptStringEncode(Request("AdmissionOnly"))%>' == 'Y') $('#tdDdlHospital').hide();
                SetRequestDate($('#txtRequestDate').val() == '');
                if ('<%= HttpUtility.JavaScriptStringEncode(Request("AdmissionOnly"))%>' == 'Y' && $('#cmbRequestType').val() != 'A') {
                    $('#cmbRequestType').val('A').change();
                }
            }
        }

        $(document).on('change', '#cmbRequestType', function () {
            $('#hdnRequestType').val($(this).val());
            SetRequestDate(true);
        });
        $(document).on('change', '#DdlHospital', function () { $('#hdnHoCode').val($(this).val()); });
        $(document).on('change', '#ddlAdmitReason', function () { $('#hdnReasoncode').val($(this).val()); });
        $(document).on('click', '#btnYes', function () {
            $('.divCancelVisitMsgBox').hide();
            $('#btnForVisitCancel').click();
        });
        $(document).on('click', '.btnPrint', function () {
            var VrqSlno = $(this).attr('data-vrqslno');
            window.open('ReferenceRequestPrint.aspx?PT_NO=' + '<%= HttpUtility.JavaScriptStringEncode(Request("PT_NO"))%>' + "&DoCode=" + '<%= HttpUtility.JavaScriptStringEncode(Request("DoCode"))%>' + "&Popup=Y&VisitNo=" + '<%= HttpUtility.JavaScriptStringEncode(Request("VisitNo"))%>' + "&VrqSlno=" + VrqSlno + "&IpNo=" + '<%= HttpUtility.JavaScriptStringEncode(Request("IpNo"))%>', '_blank');
        });
        $(document).on('keydown', function (e) {
            if (e.altKey && (e.key == 's' || e.key == 'S')) {
                e.preventDefault();
                $('#btSave').click();
            }
        });
    </script>
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server"></asp:ScriptManager>
        <div id="divMessage"></div>
        <div id="BedTable" style="width: 100%; text-align: center; color: black; height: 27px">
            <table style="width: 100%;" class="EMRFormTbl">
                <tr style="width:100%">
                    <td style="width: 15%;" class="NewGridTD">
                        <div id="dvRefType">
                            <label for="cmbRequestType">
                                Request Type</label>
                        <asp:DropDownList ID="cmbRequestType" runat="server" size="1"
                                Style="width: 99%; margin-right: 10px;" AutoPostBack="true">
                            </asp:DropDownList>
                        <input type="hidden" id="hdnRequestType" runat="server" />
                        </div>
                    </td>
                    <td style="width: 15%;" class="NewGridTD">
                        <div id="dvRefDate">
                            <label for="txtRequestDate">
                                Date</label>
                            <input type="text" style="width: 86%;" readonly="readonly" name="txtRequestDate"
                                id="txtRequestDate" runat="server" />
                    </td>
                    <td id="tdDdlHospital" style="white-space: nowrap; padding-left: 7px; width: 30%">
                        <label for="DdlHospital">
                            Hospital</label>
                        <asp:DropDownList ID="DdlHospital" runat="server" size="1"
                            Style="width: 140px; margin-right: 10px;" AutoPostBack="true">
                        </asp:DropDownList>
                        <input type="hidden" id="hdnHoCode" runat="server" />
                        <input type="hidden" id="hdnHoCodeSession" runat="server" />
                        <input type="hidden" id="hdnCentralHosp" runat="server" />
                        <input type="hidden" id="hdnVisitConversion" runat="server" />
                    </td>
                    <td style="width: 20%;" class="NewGridTD">
                        <div id="dvRefType">
                            <label for="ddlAdmitReason">
                                Admit Reason</label>
                        <asp:DropDownList ID="ddlAdmitReason" runat="server" size="1"
                                Style="width: 140px; margin-right: 10px;" AutoPostBack="true">
                            </asp:DropDownList>
                        <input type="hidden" id="hdnReasoncode" runat="server" />
                        <input type="hidden" id="hdnVisitType" runat="server" />
                        </div>
                    </td>
                    <td style="width: 32%" class="NewGridTD">
                        <div id="reqtype" style="float: left;">
                            <div style="float: left;">
                                <label>
                                    Request Type
                                </label>
                            </div>
                            <div style="float: left; margin-left: 10px">
                                <div style="float: left; margin-left: 15px">
                                    <input type="radio" id="chkRoutine" runat="server" name="reqtype" style="margin-left: 10px;
                                        vertical-align: middle;" title="" />
                                </div>
                                <div style="float: left; margin-left: 4px;">
                                    <div style="float: left; margin-left: 2px">
                                        <label class="">
                                            Routine
                                        </label>
                                    </div>
                                </div>
                            </div>
                            <div style="float: left; margin-left: 10px">
                                <div style="float: left; margin-left: 15px">
                                    <input type="radio" id="chkUrgent" runat="server" name="reqtype" style="margin-left: 15px;
                                        vertical-align: middle;" />
                                </div>
                                <div style="float: left; margin-left: 4px;">
                                    <div style="float: left; margin-left: 2px">
                                        <label class="">
                                            Urgent
                                        </label>
                                    </div>
                                </div>
                            </div>
                            <div style="float: left; margin-left: 10px">
                                <div style="float: left; margin-left: 15px">
                                    <input type="radio" id="chkEmergency" runat="server" name="reqtype" style="margin-left: 15px;
                                        vertical-align: middle;" />
                                </div>
                                <div style="float: left; margin-left: 4px;">
                                    <div style="float: left; margin-left: 2px">
                                        <label class="">
                                            Emergency
                                        </label>
                                    </div>
                                </div>
                            </div>
                        </div>
                    </td>
                </tr>
            </table>
            <asp:UpdatePanel ID="updPanel3" runat="server" UpdateMode="Conditional">
                <ContentTemplate>
                    <div id="divAddNewRefReq" style="border: 1px solid gainsboro; width: 100%; margin-top: 5px;
                        float: left; height: 100%; text-align: left; color: #000000; background-color: #F5FAFF;">
                        <div style="float: left; width: 100%; margin-top: 5px;">
                            <table style="width: 90%;">
                                <tr>
                                    <td style="width: 40%;">
                                    <input type="text" id="txtDept" runat="server" style="width: 90%; margin-top: 5px"
                                            placeholder="Choose Department" />
                                    <input type="hidden" id="hdntxtDept" runat="server" />
                                    <input type="hidden" id="hdnDeptCode" runat="server" />
                                    <input type="hidden" id="hdnCurDepcode" runat="server" />
                                    
                                </td>
                                <td style="width: 60%">
                                    <input id="txtDoctorName" runat="server" placeholder="Choose Doctor" class="Mandatory"
                                            type="text" autocomplete="off" style="width: 40%; margin-top: 5px" />
                                    <input id="hidDoctorCode" runat="server" type="hidden" />
                                    <input id="hdnPatDoCode" runat="server" type="hidden" />
                                     <input id="btnAddDoctor" runat="server" type="button" value="Add Doctor to List"
                                            class="NewButton" style="margin-top: 2px;width:20%;" />
                                        <input id="btnEditRef" runat="server" type="button" value="Edit" class="NewButton"
                                            style="margin-top: 2px;display:none;" />
                                    </td>
                                </tr>
                            </table>
                        </div>
                    </div>
                    <div style="float: left; width: 100%; height: 100%;">
                        <div style="overflow: auto; height: 99%; margin-left: 4px; width: 99%">
                            <asp:Repeater ID="rptRequestDoctor" runat="server">
                                <HeaderTemplate>
                                    <table style="width: 100%" id="tblRptRefTempl" class="EMRFormTbl">
                                        <tr style="height: 26px;">
                                            <th style="width: 0%;">
                                                Sl #
                                            </th>
                                            <th style="padding-left: 20px;width: 20%;">
                                                Requested DR Name
                                            </th>
                                            <th style="width: 57%">
                                                Remarks
                                            </th>
                                            <th id="th0" runat="server" visible="false" style="width: 12%;text-align:center;">
                                                                Approval Required
                                                            </th>
                                            <th class="thClose" style="width: 4%"></th>
                                        </tr>
                                </HeaderTemplate>
                                <ItemTemplate>
                                                <tr style="width: 100%">
                                                    <td style="width: 2%;">
                                                        <%# Convert.ToString(DirectCast(Container, RepeaterItem).ItemIndex + 1, Globalization.CultureInfo.CurrentCulture)%>
                                                    </td>
                                                    <td style="padding-left: 20px;width: 20%;" class="clsDrName">
                                                        <asp:Label ID="lblDOCNAME" runat="server" Text='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("DOC_NAME"), Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                                        <input id="rptDoctorCode" runat="server" type="hidden" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("DO_CODE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                        </td>
                                        <td style="width: 57%">
                                            <textarea style="width: 98%; height: 40px; resize: none;" maxlength="98" id="txtRemark" runat="server"
                                                class="Dictionary EnableTemplate EMRTemplate" data-templtype="ADMNINSTRUCT"><%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VISITREMARKS"), Globalization.CultureInfo.CurrentCulture)%></textarea>
                                                        
                                                    </td>
                                                    <td style="width: 12%;" id="td0" runat="server" visible="false" align="center">
                                                        <input id="chkApprov" class="chk" type="checkbox" runat="server"
                                                            checked='<%# IIf(DirectCast(Container, RepeaterItem).DataItem("VAPPROVALREQ")="N","False","True")%>' />
                                                    </td>
                                                    <td  class="thClose"  style="width: 19%;">
                                                        <asp:ImageButton ID="imgDelete" runat="server" Style="padding: 0px; margin-top: 0px"
                                                            CssClass="NewButton" ImageUrl="../Img/boxclose.png" ToolTip="Delete Row"
                                                            CommandName="DeleteRow" CommandArgument='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("DO_CODE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                    </td>
                                                </tr>
                                            </ItemTemplate>
                                <FooterTemplate>
                                                </table>
                                            </FooterTemplate>
                            </asp:Repeater>
                                    </div>
                    </div>
                      
                    </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="cmbRequestType" EventName="SelectedIndexChanged" />
                    <asp:AsyncPostBackTrigger ControlID="DdlHospital" EventName="SelectedIndexChanged" />
                    <asp:AsyncPostBackTrigger ControlID="ddlAdmitReason" EventName="SelectedIndexChanged" />
                    <asp:AsyncPostBackTrigger ControlID="btSave" EventName="Click" />
                </Triggers>
            </asp:UpdatePanel>
                <asp:UpdatePanel ID="UpdatePanel1" runat="server" UpdateMode="Conditional">
                <ContentTemplate>
                        <div id="DivRightSelected" runat="server" class=" " style="height: 100%; margin-left: 4px;
                            width: 100%; box-sizing: border-box">
                            <div style="width: 100%; height: 19px; margin-bottom: 0px; margin-top: 0px; float: left">
                                <asp:Label ID="lblDate" runat="server"></asp:Label>
                                            <asp:Label ID="lblDescription" runat="server"></asp:Label>
                            </div>
                            <div style="width: 100%; border: 1px solid gainsboro; float: left">
                                <asp:Repeater ID="rptPreviousPresc" runat="server">
                                    <HeaderTemplate>
                                        <table style="width: 100%" id="tblPreviousPresc" class="EMRFormTbl">
                                            <tr style="height: 22px;">
                                                <th id="tdApnDatehead" runat="server" class="ADVBK">
                                                                        Appointment Date
                                                                    </th>
                                                                    <th id="tdTknNumberhead" runat="server" class="ADVBK">
                                                                        Token
                                                                    </th>
                                            </tr>
                                    </HeaderTemplate>
                                    <ItemTemplate>
                                                        <tr id="trRow" runat="server" style="width: 100%" class="">
                                                            <td nowrap="true" align="center" style="border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).ItemIndex + 1, Globalization.CultureInfo.CurrentCulture)%>
                                                                <input type="hidden" id="hdnVisitRefDocName" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("DOCTORTONAME"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hdnRefferedDate" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQTODATE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hidReqToDate" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQTODATE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hdnreqtype" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VISITTYPECODE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                            </td>
                                                            <td style="word-break: break-word; border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQTODATE"), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td style="word-break: break-word; border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VISITREMARKS").ToString().Replace(vbCr, "").Replace(vbLf, vbCrLf).Replace(Environment.NewLine, "<br />"), Globalization.CultureInfo.CurrentCulture)%>
                                                                
                                                            </td>
                                                            <td nowrap="true" style="border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("ReqType"), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td style="word-break: break-word; border-width: 2px; border-color: #DCDCDC;">
                                                                Dr.<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("DOCTORTONAME"), Globalization.CultureInfo.CurrentCulture)%><input type="hidden" id="hidToDoCode" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQTODOCODE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                            </td>
                                                            <td style="word-break: break-word; border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("DocDeptDesc"), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td style="word-break: break-word; border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("MHC_DESC"), Globalization.CultureInfo.CurrentCulture)%>
                                                                <input type="hidden" id="ReqMhCode" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VRC_REQTOMHCODE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                            </td>
                                                            <td id="tdhidApndate" runat="server" class="ADVBK" style="word-break: break-word;
                                                                border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(If(IsDBNull(DirectCast(Container, RepeaterItem).DataItem("TknApoinmentDate")), "", DirectCast(Container, RepeaterItem).DataItem("TknApoinmentDate")), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td id="tdhidTknnumber" runat="server" class="ADVBK" style="word-break: break-word;
                                                                border-width: 2px; border-color: #DCDCDC;">
                                                                <%# Convert.ToString(If(IsDBNull(DirectCast(Container, RepeaterItem).DataItem("TokenNumber")), "", DirectCast(Container, RepeaterItem).DataItem("TokenNumber")), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td nowrap="true" style="border-width: 2px; border-color: #DCDCDC; word-wrap: break-word;
                                                                white-space: normal; max-width: 50px;">
                                                                <%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("ReplyRemark"), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td nowrap="true" style="border-width: 2px; width: 8%; border-color: #DCDCDC;">
                                                                <asp:Label ID="lblVisitType" runat="server" Text='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VISITTYPE"), Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                                                <input type="hidden" id="hidVisitSlno" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VISITSLNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hdnVrqSlno" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQSLNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hidCancel" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQCANCEL"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hidClose" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQCLOSE"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <input type="hidden" id="hidIpNo" runat="server" value='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQIPNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                            </td>
                                                            <td class="tdreason" style="border-width: 2px; border-color: #DCDCDC; white-space: initial;">
                                                                <%# Convert.ToString(If(IsDBNull(DirectCast(Container, RepeaterItem).DataItem("AdmnReason")), "", DirectCast(Container, RepeaterItem).DataItem("AdmnReason")), Globalization.CultureInfo.CurrentCulture)%>
                                                            </td>
                                                            <td style="border-width: 2px; border-color: #DCDCDC;">
                                                                <img src="../Img/RequestConv.png" alt="" title="Request converted" class="" style="padding: 0px;
                                                                    cursor: default; height: 16px;" id="imgReqstCon" runat="server" visible="false" />
                                                            </td>
                                                            <td style="border-width: 2px; border-color: #DCDCDC;">
                                                            <asp:ImageButton ID="btnEdit" runat="server" title="Edit" Style="padding: 0px; cursor: pointer;
                                                                    top: 4px;" CssClass="NewButton" ImageUrl="../Img/Edit.png" ToolTip="Edit Row"
                                                                CommandName="EditRow" CommandArgument='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQSLNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                            </td>
                                                            <td style="border-width: 2px; border-color: #DCDCDC;width:5%;">
                                                                <img class="btnPrint NewButton" id="btnPrint" title="Print" src="../Img/print.png" style="padding: 0px; cursor: pointer;"  data-vrqslno='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQSLNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <asp:ImageButton ID="btnDel" runat="server" title="Clear" Style="padding: 0px; cursor: pointer;
                                                                    top: 4px;" CssClass="NewButton" ImageUrl="../Img/clear.png" ToolTip="Delete Row"
                                                                    CommandName="DelRow" CommandArgument='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQSLNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                                <asp:ImageButton ID="btnCancelConvert" runat="server" title="Clear" Style="padding: 0px;
                                                                    cursor: pointer; top: 4px;" CssClass="NewButton" ImageUrl="../Img/clear.png"
                                                                    ToolTip="Cancel  Request" CommandName="CancelConvert" CommandArgument='<%# Convert.ToString(DirectCast(Container, RepeaterItem).DataItem("VREQSLNO"), Globalization.CultureInfo.CurrentCulture)%>' />
                                                            </td>
                                                        </tr>
                                                    </ItemTemplate>
                                    <FooterTemplate>
                                                        </table>
                                                    </FooterTemplate>
                                </asp:Repeater>
                                            </div>
                        </div>
                        <input type="hidden" id="hdnVisitNoForCancel" runat="server" />
                        <input type="button" id="btnForVisitCancel" runat="server" style="display: none" />
                        <input type="hidden" id="hdnEditReqNo" runat="server" />
                        <div style='display: none;' class="divCancelVisitMsgBox" id="divCancelVisitMsgBox">
                            <input type="hidden" id="hdnCancelActionFor" runat="server" />
                            <p style='margin-top: 11px; margin-bottom: 5px;'>
                                Are you sure you want to <span class='typeCancel'></span>Cancel the selected request
                                <label id="VisitPtDetl">
                                </label>
                                &nbsp;?</p>
                            <textarea id="TxtCancellationRemarks" tabindex="1" placeholder="Please Enter Cancel Reason"
                                data-vrqslno='' title="Please Enter Cancel Reason (500 characters allowed)" maxlength="500"
                                rows="5" cols="100%" style="margin-bottom: 5px;"></textarea>
                            <input class='btnAction1' id='btnYes' tabindex="2" style="background-color: #3979ce;
                                color: #fff" type='button' value='Yes' />
                            <input class='btnAction1' tabindex="3" style="background-color: #3979ce; color: #fff"
                                type='button' value='No' onclick='$(".divCancelVisitMsgBox").hide();' />
                        </div>
                </ContentTemplate>
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="btSave" EventName="Click" />
                    <asp:AsyncPostBackTrigger ControlID="rptPreviousPresc" EventName="ItemCommand" />
                </Triggers>
            </asp:UpdatePanel>
            <div style="display: table-row; float: left; margin-top: 3px;">
                <asp:Label ID="lblRequestConverted" runat="server" Style="float: left"
                    Text="Request converted"></asp:Label>
            <img height="16px" style="float: left;margin-left:5px;" src="../Img/RequestConv.png" class="Clsvisitclose"/>
            <label  Style="float: left" >Visit request closed</label>
        </div>
        <button id="btnPrev" runat="server" class="NewButton" style="font-weight: normal;">
            Go to Previous [Alt+Z]</button>
        <button id="btnSkip" runat="server" class="NewButton" style="font-weight: normal;">
            Skip to Next [Alt+X]</button>
        <asp:Button ID="btSave" runat="server" CssClass="NewButton"
                Text="Save & Continue [Alt+S]" Style="margin-right: 20px" UseSubmitBehavior="False" />
    </div>
    <div id="divOperTemplates" runat="server" class="LGShadow LGBorder" style="position: absolute;
            bottom: 175px; height: 250px;width: 60%; display: none;z-index:10px;overflow-y:auto;">
            <h4 style='margin-top: 8px;'>
            Template Selection</h4>
        </div>
    </form>
</body>
</html>
