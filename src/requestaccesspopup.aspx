<%@ Page AutoEventWireup="false" Inherits="passwords_shared_requestaccesspopup" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
 <title>Request Access</title>
 <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
  <asp:Literal ID="litHead" runat="server" />
 </telerik:RadCodeBlock>
</head>
<body>
 <form id="form1" runat="server">
  <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
  <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
  <telerik:RadAjaxPanel ID="MainPanel" runat="server">
   <h3><asp:Image ID="Image2" runat="server" AlternateText="" /> Request Access</h3>
   <telerik:RadCodeBlock ID="RadCodeBlock3" runat="server">
    <table>
     <tr><td>Password List:</td><td><asp:Label ID="PasswordList" runat="server" /> <asp:Label ID="Description1" runat="server" /></td></tr>
     <tr><td>Password Title:</td><td><asp:Label ID="Title" runat="server" /> <asp:Label ID="Description2" runat="server" /></td></tr>
     <tr><td>Access Requested:</td><td><asp:Label ID="Permissions" runat="server" Text="Unknown Access" /></td></tr>
     <tr><td>Requested By:</td><td><asp:Label ID="UserName" runat="server" /></td></tr>
     <tr><td>Send Request To:</td><td><telerik:RadComboBox ID="SendRequestToComboBox" runat="server" /></td></tr>
     <tr><td>Reason:</td><td><asp:TextBox ID="Reason" runat="server" TextMode="MultiLine" Rows="4" Columns="50" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="Reason" ErrorMessage="Please enter a reason for the request." Text="*" /></td></tr>
    </table>
   </telerik:RadCodeBlock>
   <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
   <asp:LinkButton ID="SubmitButton" runat="server" Text="Send Request" />
   <asp:LinkButton ID="CancelButton" runat="server" Text="Cancel" CausesValidation="false" OnClientClick="window.close(); return false;" />
   <asp:LinkButton ID="SaveChangesButton" runat="server" Text="Save Changes" Visible="false" />
  </telerik:RadAjaxPanel>
 </form>
</body>
</html>
