<%@ Page Language="C#" Inherits="EvleNex.Tests.CanvasPage" %>
<html>
<body>
  <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <evle:DynamicXaml ID="Canvas1" runat="server" UpdatePanelID="UpdatePanel1" Width="320" Height="240" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
      <ContentTemplate><asp:Label ID="Result" runat="server" /></ContentTemplate>
    </asp:UpdatePanel>
  </form>
</body>
</html>
