<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ApprovalHandler.aspx.vb" Inherits="Callavel.Quasanix.Dotnet.WebService.ApprovalHandler" %>
<!DOCTYPE html>
<html>
<head><title>Approval</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server"></asp:Label>
    </form>
</body>
</html>
