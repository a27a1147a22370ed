' Handles an incoming notification by reading the Head, Txn and Notify attributes by element name
' and verifying them. For a SUCCESS or ACCEPTED result it then reads the vehicle's tag, TID and
' detail values and stores them through etc_api_Resp_Notification. From the first row that call
' returns, it builds a participant-list request and hands it back through returnString. True with
' returnString set means a request was built. True with returnString untouched means the result
' was neither SUCCESS nor ACCEPTED.
Namespace eTollETCapiService.etcPost
Public Class Notification
    Public Shared Function GetData(ByVal xmlDoc As Xml.XmlDocument, ByRef returnString As String) As Boolean
        Try
            'XML Node Data define
            Dim element = xmlDoc.GetElementsByTagName("etc:Notification").Item(0)
            Dim node1 = element.SelectSingleNode("Head") 'Head Node
            Dim node2 = element.SelectSingleNode("Txn") 'Txn Node
            Dim node3 = element.SelectSingleNode("Notify") 'Notify Node
            Dim msgId As Object = node1.Attributes!msgId.Value
            ' Convert.ToDateTime throws on an unparsable ts, so the Catch logs the document and
            ' returns False before verification runs.
            Dim ts As Object = Convert.ToDateTime(node1.Attributes!ts.Value)
            Dim TxnId As Object = node2.Attributes!id.Value
            Dim result As Object = node3.Attributes!result.Value
            ' NPCIErrCode must be present: a missing attribute makes the name lookup return
            ' Nothing, and reading Value then throws into the Catch.
            Dim npciErrCode As Object = node3.Attributes!NPCIErrCode.Value
            Dim tagId As Object
            Dim TID As Object
            Dim VEHICLECLASS As Object
            Dim REGNUMBER As Object
            Dim COMVEHICLE As Object
            Dim TOLLFARE As Object
            Dim FARETYPE As Object
            'Validate input from POST messages
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "Notification", msgId, ts, result, TxnId, npciErrCode) Then Return False

            ' Any other result returns True without touching the database or returnString.
            If Not (result = "SUCCESS" OrElse result = "ACCEPTED") Then Return True

            'Get Sub Node
            Dim node3Sub1 = node3.SelectSingleNode("Vehicle") 'Vehicle Node
            Dim node3Sub1Grand1 = node3Sub1.SelectSingleNode("VehicleDetails") 'VehicleDetails Node
            ' Vehicle, VehicleDetails and the tagId and TID attributes are only required once the
            ' result is SUCCESS or ACCEPTED; if one is missing, the exception is caught and False
            ' is returned.
            tagId = node3Sub1.Attributes!tagId.Value
            TID = node3Sub1.Attributes!TID.Value
            ' Each detail value is fetched from VehicleDetails by
            ' XmlDataProcess.GetValueFromSameNodes, keyed on the name attribute and the listed
            ' key.
            VEHICLECLASS = XmlDataProcess.GetValueFromSameNodes(node3Sub1Grand1, "name", "VEHICLECLASS")
            REGNUMBER = XmlDataProcess.GetValueFromSameNodes(node3Sub1Grand1, "name", "REGNUMBER")
            COMVEHICLE = XmlDataProcess.GetValueFromSameNodes(node3Sub1Grand1, "name", "COMVEHICLE")
            TOLLFARE = XmlDataProcess.GetValueFromSameNodes(node3Sub1Grand1, "name", "TOLLFARE")
            FARETYPE = XmlDataProcess.GetValueFromSameNodes(node3Sub1Grand1, "name", "FARETYPE")

            'Save data from the node into database
            Using ds = Constants.DAL.QuerySQL("etc_api_Resp_Notification", 0 _
                                   , Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId) _
                                   , Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, TxnId) _
                                   , Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result) _
                                   , Constants.DAL.GetSqlParam("@tagId", SqlDbType.VarChar, 50, tagId) _
                                   , Constants.DAL.GetSqlParam("@TID", SqlDbType.VarChar, 50, TID) _
                                   , Constants.DAL.GetSqlParam("@VEHICLECLASS", SqlDbType.VarChar, 50, VEHICLECLASS) _
                                   , Constants.DAL.GetSqlParam("@REGNUMBER", SqlDbType.VarChar, 50, REGNUMBER) _
                                   , Constants.DAL.GetSqlParam("@COMVEHICLE", SqlDbType.VarChar, 50, COMVEHICLE) _
                                   , Constants.DAL.GetSqlParam("@TOLLFARE", SqlDbType.VarChar, 50, TOLLFARE) _
                                   , Constants.DAL.GetSqlParam("@FARETYPE", SqlDbType.VarChar, 50, FARETYPE) _
                                   )
                ' Only the first row of the first table is read. An empty result throws on
                ' Rows(0), which is caught and gives False.
                With ds.Tables(0).Rows(0)
                    Dim xdoc As XDocument
                    ' api_MsgId serves as both the Head msgId and the Txn id, and both ts values
                    ' come from api_Time. orgId is taken from CCHPlazaCode, and BankCode="ALL"
                    ' asks for every participant.
                    xdoc = <?xml version="1.0" encoding="UTF-8"?>
                           <etc:ReqListParticipant xmlns:etc="http://npci.org/etc/schema/">
                               <Head ver="1.0" ts=<%= Constants.ToDatetime(.Item("api_Time")) %> orgId=<%= .Item("CCHPlazaCode").ToString %> msgId=<%= .Item("api_MsgId").ToString %>/>
                               <Txn id=<%= .Item("api_MsgId").ToString %> note="" refId="" refUrl="" ts=<%= Constants.ToDatetime(.Item("api_Time")) %> type="ListParticipant" orgTxnId="">
                                   <ParticipantList>
                                       <Participant BankCode="ALL"/>
                                   </ParticipantList>
                               </Txn>
                           </etc:ReqListParticipant>
                    ' XDocument.ToString leaves out the XML declaration, so returnString starts at
                    ' the root element.
                    returnString = xdoc.ToString
                    Return True
                End With
            End Using
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & "Notification")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        ' Reached only after an exception has been logged.
        Return False
    End Function

End Class
End Namespace
