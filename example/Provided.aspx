<%@ Page Inherits="FormShieldExample.DefaultPage" %>
<!DOCTYPE html>
<html>
<head><title>FormShield example</title></head>
<body>
<form runat="server">
  <p><fs:FormShield ID="Shield" runat="server" ImageProviderUrl="~/Provider.aspx" /></p>
  <p>
    Type the text in the picture:
    <asp:TextBox ID="Answer" runat="server" />
    <asp:Button ID="Check" runat="server" Text="Check" OnClick="Check_Click" />
    <asp:RequiredFieldValidator runat="server" ControlToValidate="Answer" EnableClientScript="False" ErrorMessage="Type the text in the picture." />
    <asp:CompareValidator runat="server" ControlToValidate="Answer" ControlToCompare="Shield" EnableClientScript="False" ErrorMessage="Wrong: here is a new picture." />
    <asp:Label ID="Result" runat="server" />
  </p>
  <p><a href="Default.aspx">The same check with the picture served by the page itself</a></p>
</form>
</body>
</html>
