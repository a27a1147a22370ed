Imports eTollETCapiService.XmlDataProcess
Imports System.Data.SqlClient
Imports System.Xml

Namespace eTollETCapiService.etcPost
''' <summary>
''' Reads the RespGetExceptionList message by position: first child is the header (msgId, ts),
''' second child is the body (id), and the body's first child is the list (result, errCode). A
''' missing node or attribute throws, and the full XML is logged.
''' </summary>
Public Class GetExceptionResponse
    Public Shared Function GetData(xmlDoc As XmlDocument) As Boolean
        Try
            Dim msgId, ts, transId, result, errCode As Object

            Dim tGetExcpList = xmlDoc.GetElementsByTagName("etc:RespGetExceptionList").Item(0)
            Dim tGetExcpList_Header As XmlNode = tGetExcpList.ChildNodes(0)
            Dim tGetExcpList_Body As XmlNode = tGetExcpList.ChildNodes(1)

            Dim tGetExcpList_ExcpLst As XmlNode = tGetExcpList_Body.ChildNodes(0)

            msgId = tGetExcpList_Header.Attributes("msgId").Value
            ' Convert.ToDateTime parses ts using the current culture.
            ts = Convert.ToDateTime(tGetExcpList_Header.Attributes("ts").Value)
            transId = tGetExcpList_Body.Attributes("id").Value
            result = tGetExcpList_ExcpLst.Attributes("result").Value
            errCode = tGetExcpList_ExcpLst.Attributes("errCode").Value

            ' VerifyXmlData saves the message, checks its signature and records the result before
            ' any tag rows are written.
            If Not VerifyXmlData(xmlDoc, "RespGetExceptionList", msgId, ts, result, transId, errCode) Then
                Return False
            End If

            ' A non-SUCCESS result is still acknowledged with True, because it was already
            ' recorded.
            If Not result = "SUCCESS" Then
                ' Do nothing
                Return True
            End If

            Dim tGetExcpList_Excp As XmlNode = tGetExcpList_ExcpLst.ChildNodes(0)

            ' One database row per child of the list's first child, each child carrying a tagId.
            For Each xNode As XmlNode In tGetExcpList_Excp.ChildNodes
                Dim tagId As String = xNode.Attributes("tagId").Value

                DAL.ExecuteSQL("etc_api_Resp_Exception", 0, _
                               DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId), _
                               DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, transId), _
                               DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result), _
                               DAL.GetSqlParam("@tagId", SqlDbType.VarChar, 50, tagId))
            Next

            Return True
        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- RespGetExceptionList")
            WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try

        Return False
    End Function
End Class
End Namespace
