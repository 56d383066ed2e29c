<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ApprovalHandlerFactoryCosting.aspx.vb" Inherits="Callavel.Quasanix.Dotnet.WebService.ApprovalHandlerFactoryCosting" %>
<!DOCTYPE html>
<html>
<head><title>Approval</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label3" runat="server"></asp:Label>
    </form>
</body>
</html>
