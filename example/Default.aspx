<%@ Page Language="C#" Inherits="Example.DefaultPage" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>DynamicXaml example</title></head>
<body>
  <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <evle:DynamicXaml ID="Canvas1" runat="server" BlankCanvas="true" UpdatePanelID="UpdatePanel1" Width="400" Height="300" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
      <ContentTemplate>
        <asp:Label ID="Label1" runat="server" Text="Click the circle or drag the blue box." />
      </ContentTemplate>
    </asp:UpdatePanel>
  </form>
</body>
</html>
