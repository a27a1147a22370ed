Imports eTollETCapiService.XmlDataProcess
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Namespace eTollETCapiService
''' <summary>
''' Each endpoint receives XML posted by the bank and hands it to the matching etcPost handler. It
''' answers with a status code only, plus an XML body for Notification and ReqTagDetailLane.
''' Exception details are logged but never returned.
''' </summary>
<Route("etc")>
Public Class etcController
    Inherits ApiController

#Region "Bank as Client"

#Region "Received Request from Bank"

    ''' <summary>
    ''' Returns 202 only when the handler returns True. Any parse or handler exception leaves
    ''' isValidMsg False and gives 401.
    ''' </summary>
    <HttpPost, Route("etc/ResponsePay/10")>
    Public Function Post_ResponsePay(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False

        Dim XMLdoc As New Xml.XmlDocument
        ' External entities and DTDs in the posted body are not resolved.
        XMLdoc.XmlResolver = Nothing

        Try
            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.ResponsePay.GetData(XMLdoc)

        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG1")
        End Try

        If isValidMsg = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function


    ''' <summary>
    ''' The handler may fill respContent. That XML is attached whatever the status, so a 401 can
    ''' carry a body too. Success here is 200, not 202.
    ''' </summary>
    <HttpPost, Route("etc/Notification/10")>
    Public Function Post_Notification(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False
        Dim respContent As String = ""

        Dim XMLdoc As New Xml.XmlDocument
        XMLdoc.XmlResolver = Nothing

        Try
            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.Notification.GetData(XMLdoc, respContent)

        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG2")
        End Try

        Dim response As HttpResponseMessage
        If isValidMsg = True Then
            response = request.CreateResponse(HttpStatusCode.OK)
        Else
            response = request.CreateResponse(HttpStatusCode.Unauthorized)
        End If

        ' An empty respContent leaves the response with no body.
        If respContent.Length > 0 Then
            response.Content = New StringContent(respContent, System.Text.Encoding.UTF8, "application/xml")
        End If

        Return response

    End Function


    ''' <summary>
    ''' Logs the caller's address before parsing, so the address is recorded even when the body
    ''' fails to load. Success is 200.
    ''' </summary>
    <HttpPost, Route("etc/HeartbeatResponse/10")>
    Public Function Post_HeartbeatResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False

        Dim XMLdoc As New Xml.XmlDocument
        XMLdoc.XmlResolver = Nothing

        Try
            ' Log server ip address
            LogServerAddress(request.Properties)

            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.HeartbeatResponse.GetData(XMLdoc)

        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG3")
        End Try

        If isValidMsg = True Then
            Return request.CreateResponse(HttpStatusCode.OK)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function

    ''' <summary>
    ''' Same pattern as ResponsePay, with the caller's address logged first.
    ''' </summary>
    <HttpPost, Route("etc/QueryExceptionResponse/10")>
    Public Function Post_QueryExceptionResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False

        Dim XMLdoc As New Xml.XmlDocument
        XMLdoc.XmlResolver = Nothing

        Try
            ' Log server ip address
            LogServerAddress(request.Properties)

            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.QueryExceptionResponse.GetData(XMLdoc)

        Catch ex As Exception
            isValidMsg = False
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG4")
        End Try

        If isValidMsg = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function

    ''' <summary>
    ''' Same pattern as ResponsePay. The caller's address is not logged here.
    ''' </summary>
    <HttpPost, Route("etc/TollViolationResponse/10")>
    Public Function Post_TollViolationResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False

        Dim XMLdoc As New Xml.XmlDocument
        XMLdoc.XmlResolver = Nothing

        Try
            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.TollViolationResponse.GetData(XMLdoc)

        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG5")
        End Try

        If isValidMsg = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function


    ''' <summary>
    ''' The handler saves the message and checks its signature through VerifyXmlData, then stores
    ''' one row per reported tag.
    ''' </summary>
    <HttpPost, Route("etc/GetExceptionResponse/10")>
    Public Function Post_GetExceptionResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False

        Dim XMLdoc As New Xml.XmlDocument
        XMLdoc.XmlResolver = Nothing

        Try
            ' Log server ip address
            LogServerAddress(request.Properties)

            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.GetExceptionResponse.GetData(XMLdoc)

        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG6")
        End Try

        If isValidMsg = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function


    ''' <summary>
    ''' Same response pattern as Notification, on the route ending in 11.
    ''' </summary>
    <HttpPost, Route("etc/ReqTagDetailLane/11")>
    Public Function Post_ReqTagDetailLane(request As HttpRequestMessage) As HttpResponseMessage
        Dim isValidMsg As Boolean = False
        Dim respContent As String = ""

        Dim XMLdoc As New Xml.XmlDocument
        XMLdoc.XmlResolver = Nothing

        Try
            ' Load xml document from request body
            XMLdoc.Load(request.Content.ReadAsStreamAsync().Result)

            ' Verify and save xml file to local
            isValidMsg = etcPost.ReqTagDetailLane.GetData(XMLdoc, respContent)

        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- GW8WEG1S1DG2")
        End Try

        Dim response As HttpResponseMessage
        If isValidMsg = True Then
            response = request.CreateResponse(HttpStatusCode.OK)
        Else
            response = request.CreateResponse(HttpStatusCode.Unauthorized)
        End If

        If respContent.Length > 0 Then
            response.Content = New StringContent(respContent, System.Text.Encoding.UTF8, "application/xml")
        End If

        Return response

    End Function

#End Region

    ''' <summary>
    ''' Returns the scalar from prc_getPlazaName. Because the JSON formatter was removed, Ok
    ''' serializes it as XML. On error the exception is logged and wrapped in a 500.
    ''' </summary>
    <HttpGet, Route("etc/PlazaName/10")>
    Public Function Get_PlazaNameResponse(request As HttpRequestMessage) As IHttpActionResult
        Try
            ' Log server ip address
            LogServerAddress(request.Properties)

            WriteLogFile(" ------------------ Plaza Name Requested.")

            Dim xData As String = DAL.QueryScalarSQL("prc_getPlazaName", 0, Nothing)

            Return Ok(xData)
        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- X041S1214")
            Return InternalServerError(New Exception("-- Synolio Service", ex))
        End Try
    End Function

    ''' <summary>
    ''' Logs UserHostAddress, the remote caller's address, when the request runs under ASP.NET
    ''' hosting. If the stored context is not an HttpContextWrapper, TryCast gives Nothing and the
    ''' resulting exception is only logged, so the request continues.
    ''' </summary>
    Private Sub LogServerAddress(properties As IDictionary(Of String, Object))
        Try
            If properties.ContainsKey("MS_HttpContext") Then
                WriteLogFile(" -- Server Ip:" & TryCast(properties("MS_HttpContext"), System.Web.HttpContextWrapper).Request.UserHostAddress)
            Else
                WriteLogFile(" -- Server Ip:Not found")
            End If
        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- X041S1ADRR14")
        End Try
    End Sub

#End Region

End Class
End Namespace
