<%@ Page Language="C#" AutoEventWireup="false" Inherits="SRSConnect.ApprovalReadingPane" %>
<!DOCTYPE html>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="hdnChangeRequestID" runat="server" />
    <input type="hidden" id="hdnChangeRequestApprovalStatusID" runat="server" />
    <input type="hidden" id="hdnApprovalLogID" runat="server" />
    <input type="hidden" id="hdnApprovalLogStatusID" runat="server" />
    <asp:Image ID="imgCorporateLogo1" runat="server" />
    <asp:Label ID="lblCustLabel2" runat="server" />
    <asp:Label ID="lblCustLabel4" runat="server" />
    <asp:Label ID="lblCustLabel3" runat="server" />
    <asp:Label ID="lblCustLabel5" runat="server" />
    <asp:Literal ID="ltChangeRequestAttachments" runat="server" />
    <h3><%# Server.HtmlEncode(oChangeRequestDetails.ChangeRequest) %></h3>
    <div><%# oChangeRequestDetails.Description %></div>
    <div><%# DateEntered %> / <%# DueDate %> / <%# EstSolDate %></div>
    <div><%# Instructions %></div>
    <a href='ApprovalUpdate.aspx?changerequestid=<%# hdnChangeRequestID.Value %>&amp;approvallogid=<%# hdnApprovalLogID.Value %>'>Approve or reject</a>
    <asp:Label ID="lblCustLabel8" runat="server" />
    <asp:Label ID="lblCustLabel9" runat="server" />
    <asp:Label ID="lblCustLabel10" runat="server" />
    <asp:Label ID="lblCustLabel11" runat="server" />
    <asp:Label ID="lblCustLabel12" runat="server" />
    <asp:Label ID="lblCustLabel13" runat="server" />
    <asp:Label ID="lblCustLabel14" runat="server" />
    <asp:Label ID="lblCustLabel15" runat="server" />
    <asp:Label ID="lblCustLabel16" runat="server" />
    <asp:Label ID="lblCustLabel17" runat="server" />
    <asp:Label ID="lblCustLabel18" runat="server" />
    <asp:Label ID="lblCustLabel19" runat="server" />
    <asp:Label ID="lblCustLabel20" runat="server" />
    <asp:Label ID="lblCustLabel21" runat="server" />
    <asp:Label ID="lblCustLabel22" runat="server" />
    <asp:Label ID="lblCustLabel23" runat="server" />
    <asp:Label ID="lblCustLabel24" runat="server" />
    <table id="tblTable2" runat="server"></table>
    <asp:Label ID="lblLabel2" runat="server" />
</form>
</body>
</html>
