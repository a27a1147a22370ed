Namespace eTollETCapiService.etcPost
Public Class ResponsePay
    ''' <summary>
    ''' Processes the POST message: RespPay
    ''' </summary>
    ''' <param name="xmlDoc">The XML Document containing the POST data.</param>
    ''' <returns>Returns True on success, False on failure to process the message.</returns>
    Public Shared Function GetData(ByVal xmlDoc As Xml.XmlDocument) As Boolean
        Try
            'XML Node Data define
            Dim element = xmlDoc.GetElementsByTagName("etc:RespPay").Item(0)
            Dim node1 = element.SelectSingleNode("Head") 'Head Node
            Dim node2 = element.SelectSingleNode("Txn") 'Txn Node
            Dim node2Sub1 = node2.SelectSingleNode("EntryTxn") 'EntryTxn Node
            Dim node3 = element.SelectSingleNode("Resp") 'Resp Node
            Dim msgId As Object = node1.Attributes!msgId.Value
            Dim ts As Object = Convert.ToDateTime(node1.Attributes!ts.Value)
            Dim refMsgId As Object = node2.Attributes!id.Value
            Dim result As Object = node3.Attributes!result.Value
            Dim errCode As Object = node3.Attributes!respCode.Value
            ' FareType is optional here, so a failure result without it is still verified.
            Dim FareType As Object = node3.Attributes!FareType?.Value
            Dim tagId As Object
            Dim TID As Object
            Dim TollFare As Object
            Dim VEHICLECLASS As Object
            Dim REGNUMBER As Object
            Dim COMVEHICLE As Object

            'Validate input from POST messages
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "RespPay", msgId, ts, result, refMsgId, errCode) Then Return False

            ' Other results store nothing but still return True, so the message counts as
            ' processed.
            If Not (result = "SUCCESS" OrElse result = "ACCEPTED") Then Return True
            'Get Sub Node
            Dim node3Sub1 = node3.SelectSingleNode("Ref") 'Ref Node
            Dim node3Sub2 = node3.SelectSingleNode("Vehicle") 'Vehicle Node
            ' Ref, Vehicle and VehicleDetails are required only for stored results. A missing one
            ' throws, is logged and returns False.
            Dim node3Sub2Grand1 = node3Sub2.SelectSingleNode("VehicleDetails") 'VehicleDetails Node
            tagId = node3Sub2.Attributes!tagId.Value
            TID = node3Sub2.Attributes!TID.Value
            ' The fare comes from the Ref attribute here, while Notification reads TOLLFARE from
            ' VehicleDetails.
            TollFare = node3Sub1.Attributes!TollFare.Value
            VEHICLECLASS = XmlDataProcess.GetValueFromSameNodes(node3Sub2Grand1, "name", "VEHICLECLASS")
            REGNUMBER = XmlDataProcess.GetValueFromSameNodes(node3Sub2Grand1, "name", "REGNUMBER")
            COMVEHICLE = XmlDataProcess.GetValueFromSameNodes(node3Sub2Grand1, "name", "COMVEHICLE")

            'Save data from the node into database
            Constants.DAL.ExecuteSQL("etc_api_Resp_ResponsePay", 0 _
                           , Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId) _
                           , Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, refMsgId) _
                           , Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result) _
                           , Constants.DAL.GetSqlParam("@tagId", SqlDbType.VarChar, 50, tagId) _
                           , Constants.DAL.GetSqlParam("@TID", SqlDbType.VarChar, 50, TID) _
                           , Constants.DAL.GetSqlParam("@TollFare", SqlDbType.VarChar, 50, TollFare) _
                           , Constants.DAL.GetSqlParam("@FareType", SqlDbType.VarChar, 50, FareType) _
                           , Constants.DAL.GetSqlParam("@VEHICLECLASS", SqlDbType.VarChar, 50, VEHICLECLASS) _
                           , Constants.DAL.GetSqlParam("@REGNUMBER", SqlDbType.VarChar, 50, REGNUMBER) _
                           , Constants.DAL.GetSqlParam("@COMVEHICLE", SqlDbType.VarChar, 50, COMVEHICLE) _
                           )
            Return True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & "RespPay")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function
End Class
End Namespace
