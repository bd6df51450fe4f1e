Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace ActiveService

    '''<summary>Client of the SiloFunctions web service (SOAP 1.1, document/literal).</summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="SiloFunctionsSoap", [Namespace]:="http://tempuri.org/")>
    Partial Public Class SiloFunctions
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint URL comes from the application setting rather than from the binding
        ''' attribute, so changing the config redirects every call made by this client.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = Global.ReportScheduling.My.MySettings.Default.ReportScheduling_ActiveService_SiloFunctions
        End Sub

        ''' <summary>
        ''' The SOAPAction and both namespaces must match the service's binding, and Wrapped style
        ''' makes the body one FetchRecords element holding a single SQL child element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FetchRecords", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function FetchRecords(ByVal SQL As String) As String
            ' Invoke serializes SQL as the only parameter and returns the response's values;
            ' element 0 is the FetchRecords result text.
            Dim results() As Object = Me.Invoke("FetchRecords", New Object() {SQL})
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ExecuteCommand", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function ExecuteCommand(ByVal SQL As String) As String
            ' Same call shape as FetchRecords, but the answer is a status text for the command
            ' rather than a row set.
            Dim results() As Object = Me.Invoke("ExecuteCommand", New Object() {SQL})
            Return CType(results(0), String)
        End Function
    End Class
End Namespace
