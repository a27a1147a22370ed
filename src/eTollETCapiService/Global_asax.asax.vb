Imports eTollETCapiService.XmlDataProcess
Imports System.Data.SqlClient
Imports System.Web.Http
Namespace eTollETCapiService
Public Class Global_asax
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' The start line is logged only after WebApiConfig.Register has completed, so it is missing
    ''' from the log if configuring Web API throws.
    ''' </summary>
    Sub Application_Start(sender As Object, e As EventArgs)
        ' Fires when the application is started
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)

        WriteLogFile(" ----------- API Service Started")
    End Sub

End Class
End Namespace
