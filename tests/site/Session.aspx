<%@ Page Inherits="FormShieldExample.DefaultPage" %>
<form runat="server">
  <fs:FormShield ID="Shield" runat="server" PersistenceMethod="SessionState" EncryptQueryString="False" AlternateText="Type the text" Width="300px" Height="60px" ImageAlign="Middle" />
  <asp:TextBox ID="Answer" runat="server" />
  <asp:Button ID="Check" runat="server" Text="Check" OnClick="Check_Click" />
  <asp:CompareValidator runat="server" ControlToValidate="Answer" ControlToCompare="Shield" EnableClientScript="False" ErrorMessage="Wrong: here is a new picture." />
  <asp:Label ID="Result" runat="server" />
</form>
