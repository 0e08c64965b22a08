' Acts as a SOAP client for a licensing web service. Register sends two hardware codes, a user
' name, password, product line and assembly version, and returns the service's single string
' reply. Calls run synchronously through Invoke, or asynchronously by pairing BeginRegister with
' EndRegister. The endpoint defaults to a local address.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace MelretroLicensing
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EvoLicWSSoap", [Namespace]:="http://melretro.com/licensing")>  _
    Public Class EvoLicWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Set Url after construction and before any call to reach a different server.
            Me.Url = "http://localhost/Melretro.com/EvoLicWS.asmx"
        End Sub
        
        ''' <summary>
        ''' The action and namespaces here must match the service's contract, or the request will
        ''' not match the service's Register operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://melretro.com/licensing/Register", RequestNamespace:="http://melretro.com/licensing", ResponseNamespace:="http://melretro.com/licensing", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Register(ByVal OldHWCode As String, ByVal NewHWCode As String, ByVal UserName As String, ByVal Password As String, ByVal ProductLine As String, ByVal AssemblyVersion As String) As String
            ' The array's order must match the parameter order above, since values are sent by
            ' position.
            Dim results() As Object = Me.Invoke("Register", New Object() {OldHWCode, NewHWCode, UserName, Password, ProductLine, AssemblyVersion})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginRegister(ByVal OldHWCode As String, ByVal NewHWCode As String, ByVal UserName As String, ByVal Password As String, ByVal ProductLine As String, ByVal AssemblyVersion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Register", New Object() {OldHWCode, NewHWCode, UserName, Password, ProductLine, AssemblyVersion}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Pass the IAsyncResult that BeginRegister returned.
        ''' </summary>
        Public Function EndRegister(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
