Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace ReportingService

    '''<summary>Client of the SiloFunctions web service (SOAP 1.1, document/literal).</summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="SiloFunctionsSoap", [Namespace]:="http://tempuri.org/")>
    Partial Public Class SiloFunctions
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' This client binds the same SiloFunctionsSoap contract as the ActiveService client but
        ''' takes its URL from a separate setting, so the two clients can target different servers.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = Global.ReportScheduling.My.MySettings.Default.ReportScheduling_ReportingService_SiloFunctions
        End Sub
    End Class
End Namespace
