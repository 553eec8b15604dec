' Console host of the GroundPay service under Mono. Debian's xsp4 4.2 does not start under Mono
' 6.8 (TypeLoadException for Mono.Security.Protocol.Tls.PrivateKeySelectionCallback), so this
' hosts the same class with WebServiceHost, on the address of ELROLIAGroundPayHost, with
' src/Web.config as its configuration.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Module Program
    Sub Main()
        log4net.Config.XmlConfigurator.Configure()
        Dim address As New Uri(System.Configuration.ConfigurationManager.AppSettings("ELROLIAGroundPayHost"))
        Using host As New WebServiceHost(GetType(GroundPay), address)
            ' Callers post {"TokenizedParams": "..."}; Mono's configuration has no defaultBodyStyle.
            For Each endpoint In host.Description.Endpoints
                Dim web = endpoint.Behaviors.Find(Of Description.WebHttpBehavior)()
                If web IsNot Nothing Then web.DefaultBodyStyle = WebMessageBodyStyle.WrappedRequest
            Next
            host.Open()
            Console.WriteLine("GroundPay service at " & address.ToString())
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
