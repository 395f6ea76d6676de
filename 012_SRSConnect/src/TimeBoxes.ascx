<%@ Control Language="C#" AutoEventWireup="false" Inherits="SRSConnect.TimeBoxes" %>
    <asp:TextBox ID="txtHH" runat="server" />
    <asp:TextBox ID="txtMM" runat="server" />
    <asp:DropDownList ID="dropAP" runat="server"><asp:ListItem>AM</asp:ListItem><asp:ListItem>PM</asp:ListItem></asp:DropDownList>
    <asp:RangeValidator ID="rvalHours" runat="server" ControlToValidate="txtHH" Type="Integer" MinimumValue="1" MaximumValue="12" ErrorMessage="1-12" />
    <asp:RequiredFieldValidator ID="rfvHH" runat="server" ControlToValidate="txtHH" ErrorMessage="*" />
    <asp:RangeValidator ID="rvalMinutes" runat="server" ControlToValidate="txtMM" Type="Integer" MinimumValue="0" MaximumValue="59" ErrorMessage="0-59" />
    <asp:RequiredFieldValidator ID="rfvMM" runat="server" ControlToValidate="txtMM" ErrorMessage="*" />
    <asp:TextBox ID="TextBox1" runat="server" />
    <asp:ImageButton ID="ImageButton1" runat="server" />
