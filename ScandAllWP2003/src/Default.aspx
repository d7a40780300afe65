<%@ Page %>
<%@ Register TagPrefix="wp" Namespace="ScandAll_WP2003" Assembly="ScandAllWP2003" %>
<html>
<head><title>ScandAll</title></head>
<body>
<form id="Form1" runat="server">
<wp:WebPart1 ID="WebPart1" runat="server" />
</form>
</body>
</html>
