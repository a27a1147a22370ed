' Reads the heartbeat response's header, response and result attributes by child position, passes
' them to XmlDataProcess.VerifyXmlData, and returns False only when that check fails or a step
' throws, in which case the exception and the whole document are logged.
Namespace eTollETCapiService.etcPost
Public Class HeartbeatResponse
    Public Shared Function GetData(ByVal xmlDoc As Xml.XmlDocument) As Boolean
        Try
            Dim element = xmlDoc.GetElementsByTagName("etc:TollplazaHbeatResp").Item(0)
            Dim node1 = element.ChildNodes(0) 'Root Node
            Dim node2 = element.ChildNodes(1) 'Response Node
            Dim node3 = node2.ChildNodes(0) 'TIS Node
            Dim msgId As Object = node1.Attributes!msgId.Value
            Dim ts As Object = Convert.ToDateTime(node1.Attributes!ts.Value)
            Dim refMsgId As Object = node2.Attributes!id.Value
            Dim result As Object = node3.Attributes!result.Value
            Dim errCode As Object = node3.Attributes!errCode.Value
            'Validate digital signature
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "TollplazaHbeatResp", msgId, ts, result, refMsgId, errCode) Then
                Return False
            End If
            ' Any result that passes verification returns True, whether or not it equals SUCCESS,
            ' and nothing is stored for a heartbeat.
            If Not result = "SUCCESS" Then
                Return True
            End If

            Return True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & "TollplazaHbeatResp")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function

End Class
End Namespace
