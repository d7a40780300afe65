<%@ Page Inherits="ScandAll_WP2003.ServerSideMessaging.MessageBoxPage" %>
<%@ Register TagPrefix="ss" Namespace="ScandAll_WP2003.ServerSideMessaging" Assembly="ScandAllWP2003" %>
<html>
<head><title>SSMessage</title></head>
<body>
<form id="Form1" runat="server">
<ss:SSMessage ID="OkBox" runat="server" Title="ScandAll21" Message="テンプレート情報が不正です。" MessageType="ERR" ButtonType="OK" />
<ss:SSMessage ID="YesNoBox" runat="server" Title="ScandAll21" Message="同名のテンプレートが既に存在します。上書きしますか？" MessageType="ATTENTION" ButtonType="YESNO" />
</form>
</body>
</html>
