<%@ Page Inherits="SSMessagePage" %>
<%@ Register TagPrefix="ssm" Namespace="ScandAllWPS.ServerSideMessaging" Assembly="ScandAllWPS" %>
<html>
<head><title>Message box</title></head>
<body>
<form runat="server">
<ssm:SSMessage ID="Box" runat="server" Title="Scan" Message="Keep the scanned pages?" MessageType="ATTENTION" ButtonType="YESNO" />
</form>
</body>
</html>
