<%@ Page AutoEventWireup="false" ValidateRequest="false" Inherits="DotNetNuke.Framework.DefaultPage" %>
<%-- Stand-in host page of the portal framework: one page holding one placement of the module. --%>
<!DOCTYPE html>
<html>
<head><title>Portal</title></head>
<body>
<form id="Form" runat="server">
  <div>
    <asp:Label id="lblUser" runat="server" />
    <asp:TextBox id="txtUserName" runat="server" />
    <asp:LinkButton id="cmdSignIn" runat="server" Text="Sign in" CausesValidation="false" />
    <asp:LinkButton id="cmdSignOut" runat="server" Text="Sign out" CausesValidation="false" />
  </div>
  <div><asp:PlaceHolder id="phActions" runat="server" /></div>
  <div><asp:PlaceHolder id="phModule" runat="server" /></div>
  <div><asp:LinkButton id="cmdUpdate" runat="server" Text="Update" /></div>
</form>
</body>
</html>
