<%@ WebService Language="vb" Class="Callavel.Quasanix.Dotnet.WebService.PayRollServ" %>
