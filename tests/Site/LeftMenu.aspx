<%@ Page Language="C#" %>
<html>
<body>
  <form id="form1" runat="server">
    <evle:LeftMenu ID="Menu1" runat="server" Width="300" Height="100" MenuBackgroundImageUrl="menu-back.png" />
  </form>
</body>
</html>
