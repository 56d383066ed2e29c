Imports System.Web.Services

''' <summary>
''' The attributes publish this class as an ASMX SOAP service whose binding must conform to WS-I
''' Basic Profile 1.1.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<System.ComponentModel.ToolboxItem(False)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' WebMethod exposes this function as a service operation; it takes no input and returns the
    ''' same fixed string on every call.
    ''' </summary>
    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function

End Class
