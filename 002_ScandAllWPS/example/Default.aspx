<%@ Page %>
<%@ Register TagPrefix="wp" Namespace="ScandAllWPS" Assembly="ScandAllWPS" %>
<html>
<head><title>Scan</title></head>
<body>
<form runat="server">
<wp:WebPart1 ID="ScanPart" runat="server" ProductKind="ScandAll_PRO_and_PRO_Lite" DebugMsg="false" SiteBrowse="false" />
</form>
</body>
</html>
