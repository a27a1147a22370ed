Namespace eTollETCapiService.etcPost
Public Class TollViolationResponse
    ''' <summary>
    ''' Processes the POST message: RespTollViolation
    ''' </summary>
    ''' <param name="xmlDoc">The XML Document containing the POST data.</param>
    ''' <returns>Returns True on success, False on failure to process the message.</returns>
    Public Shared Function GetData(ByVal xmlDoc As Xml.XmlDocument) As Boolean
        Try
            Dim element = xmlDoc.GetElementsByTagName("etc:RespTollViolation").Item(0)
            Dim node1 = element.SelectSingleNode("Head") 'Head Node
            Dim node2 = element.SelectSingleNode("Txn") 'Txn Node
            Dim node3 = element.SelectSingleNode("Resp") 'Resp Node
            Dim msgId As Object = node1.Attributes!msgId.Value
            Dim ts As Object = Convert.ToDateTime(node1.Attributes!ts.Value)
            Dim refMsgId As Object = node2.Attributes!id.Value
            Dim result As Object = node3.Attributes!result.Value
            Dim errCode As Object = node3.Attributes!respCode.Value
            'Validate digital signature
            Return XmlDataProcess.VerifyXmlData(xmlDoc, "RespTollViolation", msgId, ts, result, refMsgId, errCode)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & "RespTollViolation")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function
End Class
End Namespace
