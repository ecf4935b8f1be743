<%@ Page Language="VB" %>
<script runat="server">
    ' Print page of one reference request, opened by the print button of ReferenceRequest.aspx.
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        Dim objGenFun As New GenFunction
        objGenFun.CheckSession()
        If Request("VrqSlno") <> "" Then
            Dim objRefbll As New Cylaza.Mediware.CAS.Domain.ReferenceBLL
            rptRequest.DataSource = objRefbll.GetReferenceItems(Request("PT_NO"), Request("DoCode"), Nothing, "", "", Request("VrqSlno"))
            rptRequest.DataBind()
        End If
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><title>Reference Request</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Repeater ID="rptRequest" runat="server">
            <ItemTemplate>
                <h3><%# Eval("VISITTYPE") %> request No. <%# Eval("VREQSLNO") %></h3>
                <table>
                    <tr><th align="left">Patient</th><td><%# Eval("PTN_NAME") %> (<%# Request("PT_NO") %>)</td></tr>
                    <tr><th align="left">Requested doctor</th><td>Dr.<%# Eval("DOCTORTONAME") %></td></tr>
                    <tr><th align="left">Department</th><td><%# Eval("DocDeptDesc") %></td></tr>
                    <tr><th align="left">Hospital</th><td><%# Eval("MHC_DESC") %></td></tr>
                    <tr><th align="left">Date</th><td><%# Eval("VREQTODATE") %></td></tr>
                    <tr><th align="left">Urgency</th><td><%# Eval("ReqType") %></td></tr>
                    <tr><th align="left">Remarks</th><td><%# HttpUtility.HtmlEncode(Eval("VISITREMARKS")) %></td></tr>
                </table>
            </ItemTemplate>
        </asp:Repeater>
    </form>
    <script type="text/javascript">window.print();</script>
</body>
</html>
