' Relays a lane's tag-detail request. The ts value and Tag attributes are passed to
' etc_api_ReqTagDetailsFromLane, and a FETCH request is built from the returned row. That request
' is sent to the row's destinationHost with XmlDataProcess.Send, and the reply is saved to a file.
' The reply text goes back through returnString only when the status is 200 or 202.
Namespace eTollETCapiService.etcPost
Public Class ReqTagDetailLane
    Public Shared Function GetData(ByVal xmlDoc As Xml.XmlDocument, ByRef returnString As String) As Boolean
        Try
            Dim element = xmlDoc.GetElementsByTagName("etc:ReqTagDetailsLane").Item(0)
            Dim node1 = element.SelectSingleNode("Head") 'Head Node
            Dim node2 = element.SelectSingleNode("Tag") 'Tag Node
            Dim ts As Object = Convert.ToDateTime(node1.Attributes!ts.Value)
            ' Attribute lookups are case-sensitive, so the lane must send TagID, TagStatus and
            ' LaneId spelt exactly so.
            Dim TagId As Object = node2.Attributes!TagID.Value 'TagId
            Dim TagStatus As Object = node2.Attributes!TagStatus.Value 'TagStatus
            Dim LaneId As Object = node2.Attributes!LaneId.Value 'LaneId

            Using ds = Constants.DAL.QuerySQL("etc_api_ReqTagDetailsFromLane", 0 _
                                    , Constants.DAL.GetSqlParam("@ts", SqlDbType.DateTime, ts) _
                                    , Constants.DAL.GetSqlParam("@TagId", SqlDbType.VarChar, 50, TagId) _
                                    , Constants.DAL.GetSqlParam("@TagStatus", SqlDbType.Int, TagStatus) _
                                    , Constants.DAL.GetSqlParam("@LaneId", SqlDbType.Int, LaneId) _
                                    )
                With ds.Tables(0).Rows(0)
                    Dim xdoc As XDocument
                    Dim xFileName As String
                    Dim hostname As String = .Item("destinationHost").ToString()
                    ' The name is ReqTagDetails_ followed by api_Time as yyyyMMdd, an underscore
                    ' and api_MsgId, so it is unique per message id per day.
                    xFileName = "ReqTagDetails_" & Convert.ToDateTime(.Item("api_Time")).ToString("yyyyMMdd") & "_" & .Item("api_MsgId").ToString
                    xdoc = <?xml version="1.0" encoding="UTF-8"?>
                           <etc:ReqTagDetails xmlns:etc="http://npci.org/etc/schema/">
                               <Head ver="1.0" ts=<%= Constants.ToDatetime(.Item("api_Time")) %> orgId=<%= .Item("OrgId").ToString %> msgId=<%= .Item("api_MsgId").ToString %>/>
                               <Txn id=<%= .Item("api_MsgId").ToString %> note="" refId="" refUrl="" ts=<%= Constants.ToDatetime(.Item("api_Time")) %> type="FETCH" orgTxnId="">
                                   <Vehicle TID=<%= .Item("TID").ToString %> vehicleRegNo=<%= .Item("VehicleNo").ToString %> tagId=<%= .Item("tagId").ToString %>/>
                               </Txn>
                           </etc:ReqTagDetails>
                    ' Element 0 of the returned array is treated as the status code and element 1
                    ' as the reply body.
                    Dim xmlResult() As String = XmlDataProcess.Send(xdoc, hostname, 0, xFileName, .Item("api_Id"), True)
                    ' The reply is saved before the status is checked, so rejected replies are
                    ' kept too.
                    XmlDataProcess.SaveXmlFile(Nothing, XmlDataProcess.ToXmlDoc(xmlResult(1)), xFileName)
                    Constants.WriteLogFile("Return Code " & xmlResult(0))
                    ' Any other status falls through to the final False, leaving returnString
                    ' unchanged.
                    If xmlResult(0) = "200" Or xmlResult(0) = "202" Then
                        returnString = xmlResult(1)
                        Return True
                    End If
                End With
            End Using
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & "ReqTagDetailsLane")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
            Return False
        End Try
        ' Reached when the status was neither 200 nor 202.
        Return False
    End Function
End Class
End Namespace
