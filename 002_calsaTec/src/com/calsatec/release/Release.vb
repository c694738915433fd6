' Client proxy for one remote SOAP operation that takes no arguments and returns a string. The
' blocking call and the Begin/End pair all use the same operation name through the base class's
' invoke methods, and each End call needs the IAsyncResult from its matching Begin call.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.calsatec.release
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ReleaseSoap", [Namespace]:="http:/webservice.calsaTec.com")>  _
    Public Class Release
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' The endpoint is set at construction; callers can reassign Url afterwards to reach
            ' another server.
            Me.Url = "http://webservice.example/release.asmx"
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http:/webservice.calsaTec.com/calsaTecRelease", RequestNamespace:="http:/webservice.calsaTec.com", ResponseNamespace:="http:/webservice.calsaTec.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function calsaTecRelease() As String
            ' The empty argument array matches the operation's zero parameters, and the string
            ' reply is the first element of the results.
            Dim results() As Object = Me.Invoke("calsaTecRelease", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BegincalsaTecRelease(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("calsaTecRelease", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndcalsaTecRelease(ByVal asyncResult As System.IAsyncResult) As String
            ' The reply is unpacked the same way as in the blocking call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
