<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ApprovalHandlerPreCosting.aspx.vb" Inherits="Callavel.Quasanix.Dotnet.WebService.ApprovalHandlerPreCosting" %>
<!DOCTYPE html>
<html>
<head><title>Approval</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label2" runat="server"></asp:Label>
    </form>
</body>
</html>
