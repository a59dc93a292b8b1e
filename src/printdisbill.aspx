<%@ Page AutoEventWireup="false" Inherits="IP_PrintDisbill" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Discharge Bill</title>
</head>
<body>
    <form id="form1" runat="server">
        <span id="spTitle" runat="server"></span>
        <div id="PrintAreaDiv" runat="server"></div>
    </form>
</body>
</html>
