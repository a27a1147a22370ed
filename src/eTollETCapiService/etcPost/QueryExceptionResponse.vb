' Turns an exception-list response into one database call. Header, response and result attributes
' are read by child position and verified. For a SUCCESS result, every nested tag entry is
' flattened into a table-valued parameter and passed, together with the header fields, to
' etc_api_Resp_QueryExceptionTable. ConvertXmlNodeListToDataTable is a standalone helper that
' builds a string table from any node list.
Namespace eTollETCapiService.etcPost
Public Class QueryExceptionResponse

    ''' <summary>
    ''' Processes the POST message: RespQueryExceptionList
    ''' </summary>
    ''' <param name="xmlDoc">The XML Document containing the POST data.</param>
    ''' <returns>Returns True on success, False on failure to process the message.</returns>
    Public Shared Function GetData(ByVal xmlDoc As Xml.XmlDocument) As Boolean
        Try
            'XML Node Data define
            Dim element = xmlDoc.GetElementsByTagName("etc:RespQueryExceptionList").Item(0)
            Dim node1 = element.ChildNodes(0) 'Root Node
            Dim node2 = element.ChildNodes(1) 'Response Node
            Dim node3 = node2.ChildNodes(0) 'TIS Node

            Dim msgId As Object = node1.Attributes!msgId.Value
            Dim ts As Object = Convert.ToDateTime(node1.Attributes!ts.Value)
            Dim refMsgId As Object = node2.Attributes!id.Value
            Dim result As Object = node3.Attributes!result.Value
            ' The error-code argument for verification comes from respCode here.
            Dim errCode As Object = node3.Attributes!respCode.Value
            Dim totalTagsInMsg As Object = node3.Attributes!totalTagsInMsg.Value
            'Validate digital signature
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "RespQueryExceptionList", msgId, ts, result, refMsgId, errCode) Then
                Return False
            End If
            ' Results other than SUCCESS return True with nothing stored.
            If Not result = "SUCCESS" Then
                Return True
            End If
            ' Ident runs 1, 2, 3… across all groups without restarting, so groups of 2 and 3 tags
            ' give Ident 1 to 5.
            Dim rowIdent As Integer = 0
            Using dt As New Data.DataTable
                ' Rows are added as object arrays in this column order, so reordering columns
                ' means reordering the array below.
                dt.Columns.Add(New DataColumn("Ident", GetType(Int32)))
                dt.Columns.Add(New DataColumn("tagId", GetType(String)))
                dt.Columns.Add(New DataColumn("opTag", GetType(String)))
                dt.Columns.Add(New DataColumn("updatedTime", GetType(String)))
                dt.Columns.Add(New DataColumn("descTag", GetType(String)))
                ' Each child of the result node is a group whose desc attribute is copied onto
                ' every tag row beneath it. Each grandchild supplies tagId, op (stored as opTag)
                ' and updatedTime.
                For Each child1 As Xml.XmlNode In node3.ChildNodes
                    For Each child2 As Xml.XmlNode In child1.ChildNodes
                        rowIdent += 1
                        dt.Rows.Add(New Object() {rowIdent, child2.Attributes!tagId.Value, child2.Attributes!op.Value, child2.Attributes!updatedTime.Value, child1.Attributes!desc.Value})
                    Next
                Next
                ' totalTagsInMsg is passed as received and is not compared with the number of rows
                ' built.
                Constants.DAL.ExecuteSQL("etc_api_Resp_QueryExceptionTable", 0, _
                               Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId), _
                               Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, refMsgId), _
                               Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result), _
                               Constants.DAL.GetSqlParam("@ts", SqlDbType.DateTime, ts), _
                               Constants.DAL.GetSqlParam("@totalTagsInMsg", SqlDbType.VarChar, 50, totalTagsInMsg), _
                               Constants.DAL.GetSqlParam("@tblExceptionTags", SqlDbType.Structured, dt))
            End Using
            Return True

        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & "RespQueryExceptionList")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Column names come from the first node's child element names, and a repeated name gets its
    ''' position appended: children A, B, A give columns A, B, A3. Each row then reads its children
    ''' by position, so extra children are ignored and a node with fewer children than columns
    ''' throws. An empty list makes Item(0) Nothing and throws; nothing here catches it.
    ''' </summary>
    Public Shared Function ConvertXmlNodeListToDataTable(ByVal xnl As Xml.XmlNodeList) As Data.DataTable
        'determine the number of columns needed from the first node
        Dim dt As New Data.DataTable
        Dim numColumns As Integer = 0
        For Each child As Xml.XmlNode In xnl.Item(0).ChildNodes
            numColumns += 1
            Dim col As New Data.DataColumn(child.Name, Type.GetType("System.String"))
            If dt.Columns.Contains(child.Name) Then
                col.ColumnName = col.ColumnName & numColumns.ToString
                dt.Columns.Add(col)
            Else
                dt.Columns.Add(col)
            End If
        Next
        Dim columnCount As Integer = dt.Columns.Count
        For i As Integer = 0 To xnl.Count - 1
            Dim nr As Data.DataRow = dt.NewRow
            For ii As Integer = 0 To columnCount - 1
                nr(ii) = xnl.Item(i).ChildNodes(ii).InnerText
            Next
            dt.Rows.Add(nr)
        Next
        Return dt
    End Function
End Class
End Namespace
