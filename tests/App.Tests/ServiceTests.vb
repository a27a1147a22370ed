Imports eTollETCapiService

''' <summary>
''' The service's jobs through Web API's in-memory server with the real routing, against the SQL
''' Server and bank stand-ins. Messages are signed with the bank's key, as the bank sends them.
''' </summary>
Public Class ServiceTests
    ''' <summary>
    ''' Built once for the whole class through WebApiConfig.Register, so these tests use the
    ''' service's real routes. Every test shares this one server, and its database state carries
    ''' over between tests.
    ''' </summary>
    Private Shared ReadOnly Server As HttpServer = CreateServer()
    ''' <summary>
    ''' HttpClient over the HttpServer handler sends requests in memory without opening a network
    ''' socket.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient(Server)

    Private Shared Function CreateServer() As HttpServer
        Dim config As New HttpConfiguration()
        WebApiConfig.Register(config)
        Return New HttpServer(config)
    End Function

    Private Shared Function Sign(xml As XElement) As String
        ' The key file path is ConfigFile plus a file name, so ConfigFile must end with a
        ' separator. Exportable lets the private key be used for signing here.
        Dim cert As New X509Certificate2(Constants.ConfigFile & "bank.pfx", "bank", X509KeyStorageFlags.Exportable)
        Dim document As New XmlDocument()
        document.LoadXml(xml.ToString())
        ' Registers a signature description for the RSA-SHA256 URL with CryptoConfig, which
        ' SignedXml uses to resolve the SignatureMethod set below.
        Security.Cryptography.CryptoConfig.AddAlgorithm(GetType(System.Deployment.Internal.CodeSigning.RSAPKCS1SHA256SignatureDescription), SignedXml.XmlDsigRSASHA256Url)
        Dim signer As New SignedXml(document) With {.SigningKey = cert.PrivateKey}
        signer.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigC14NTransformUrl
        signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url
        ' An empty URI references the whole document, so every element and attribute is covered by
        ' the SHA-256 digest.
        Dim reference As New Reference("") With {.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"}
        ' The enveloped transform leaves the Signature element out of the digest; without it,
        ' appending the signature would change what was digested.
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signer.AddReference(reference)
        signer.KeyInfo = New KeyInfo()
        ' Embeds the certificate, so the receiver can read the verifying key from the message
        ' itself.
        signer.KeyInfo.AddClause(New KeyInfoX509Data(cert))
        signer.ComputeSignature()
        ' The signature is appended as the root's last child. Any edit to the text after this
        ' point, as in the final test, makes the digest stop matching.
        document.DocumentElement.AppendChild(signer.GetXml())
        Return document.OuterXml
    End Function

    Private Shared Function Post(route As String, body As String) As HttpResponseMessage
        ' Blocks on .Result. The host name is never resolved because the request goes through the
        ' in-memory server, and every route sits under etc/.
        Return Client.PostAsync("http://localhost/etc/" & route, New StringContent(body, Text.Encoding.UTF8, "application/xml")).Result
    End Function

    Private Shared Function Head(msgId As String) As XElement
        ' Only msgId varies, so each test's message can be told apart by its id.
        Return <Head ver="1.0" ts="2026-12-15T10:00:00" orgId="BANK" msgId=<%= msgId %>/>
    End Function

    ''' <summary>
    ''' The Txn id is "T" plus the msgId, so PAY1 gives TPAY1. The tag id, TID-PAY and MH12PAY are
    ''' the values the lane test later expects back.
    ''' </summary>
    Private Shared Function RespPay(msgId As String, tagId As String) As XElement
        Return <etc:RespPay xmlns:etc="http://npci.org/etc/schema/">
                   <%= Head(msgId) %>
                   <Txn id=<%= "T" & msgId %>><EntryTxn id="E1"/></Txn>
                   <Resp result="SUCCESS" respCode="000" FareType="FULL">
                       <Ref TollFare="85.00"/>
                       <Vehicle tagId=<%= tagId %> TID="TID-PAY">
                           <VehicleDetails>
                               <Detail name="VEHICLECLASS" value="VC4"/>
                               <Detail name="REGNUMBER" value="MH12PAY"/>
                               <Detail name="COMVEHICLE" value="F"/>
                           </VehicleDetails>
                       </Vehicle>
                   </Resp>
               </etc:RespPay>
    End Function

    <Fact>
    Public Sub PlazaName_AnswersWithTheNameTheDatabaseHolds()
        Dim response = Client.GetAsync("http://localhost/etc/PlazaName/10").Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("Demo Toll Plaza", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub ResponsePay_StoresTheVehicleThatTheLaneJobThenSendsToTheBank()
        ' Must run before the lane request, because the lane reply is built from what this signed
        ' response stored.
        Assert.Equal(HttpStatusCode.Accepted, Post("ResponsePay/10", Sign(RespPay("PAY1", "TAG-PAY1"))).StatusCode)

        Dim lane = <etc:ReqTagDetailsLane xmlns:etc="http://npci.org/etc/schema/">
                       <Head ver="1.0" ts="2026-12-15T10:00:00"/>
                       <Tag TagID="TAG-PAY1" TagStatus="1" LaneId="3" TagData=""/>
                   </etc:ReqTagDetailsLane>
        ' The lane request is plain, unsigned XML. The reply must carry the registration number
        ' and the TID stored from the RespPay above.
        Dim response = Post("ReqTagDetailLane/11", lane.ToString())
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Dim reply = response.Content.ReadAsStringAsync().Result
        Assert.Contains("etc:RespTagDetails", reply)
        Assert.Contains("value=""MH12PAY""", reply)
        Assert.Contains("value=""TID-PAY""", reply)
    End Sub

    <Fact>
    Public Sub Notification_AnswersWithAListParticipantRequestFromThePlaza()
        Dim message = <etc:Notification xmlns:etc="http://npci.org/etc/schema/">
                          <%= Head("NOTE1") %>
                          <Txn id="TNOTE1"/>
                          <Notify result="SUCCESS" NPCIErrCode="000">
                              <Vehicle tagId="TAG-NOTE1" TID="TID-NOTE">
                                  <VehicleDetails>
                                      <Detail name="VEHICLECLASS" value="VC4"/>
                                      <Detail name="REGNUMBER" value="MH12NOTE"/>
                                      <Detail name="COMVEHICLE" value="F"/>
                                      <Detail name="TOLLFARE" value="85.00"/>
                                      <Detail name="FARETYPE" value="FULL"/>
                                  </VehicleDetails>
                              </Vehicle>
                          </Notify>
                      </etc:Notification>
        ' Unlike the response messages, which get 202 Accepted, a notification returns 200 with a
        ' new message in its body.
        Dim response = Post("Notification/10", Sign(message))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Dim reply = XElement.Parse(response.Content.ReadAsStringAsync().Result)
        Assert.Equal("ReqListParticipant", reply.Name.LocalName)
        ' The reply's Head carries the orgId asserted here, not the BANK orgId of the incoming
        ' message.
        Assert.Equal("CCH001", reply.Element("Head").@orgId)
    End Sub

    <Fact>
    Public Sub HeartbeatResponse_IsAccepted()
        ' This message puts Resp inside Txn and uses errCode instead of respCode.
        Dim message = <etc:TollplazaHbeatResp xmlns:etc="http://npci.org/etc/schema/">
                          <%= Head("HB1") %>
                          <Txn id="THB1"><Resp result="SUCCESS" errCode="000"/></Txn>
                      </etc:TollplazaHbeatResp>
        Assert.Equal(HttpStatusCode.OK, Post("HeartbeatResponse/10", Sign(message)).StatusCode)
    End Sub

    <Fact>
    Public Sub QueryExceptionResponse_WithTwoGroupsIsAccepted()
        ' totalTagsInMsg counts tags across both Exception groups: two in the first plus one in
        ' the second gives three.
        Dim message = <etc:RespQueryExceptionList xmlns:etc="http://npci.org/etc/schema/">
                          <%= Head("QE1") %>
                          <Txn id="TQE1">
                              <Resp result="SUCCESS" respCode="000" totalTagsInMsg="3">
                                  <Exception excCode="01" desc="HOTLIST">
                                      <Tag tagId="TAG-QE1" op="ADD" updatedTime="2026-12-15T09:00:00"/>
                                      <Tag tagId="TAG-QE2" op="ADD" updatedTime="2026-12-15T09:01:00"/>
                                  </Exception>
                                  <Exception excCode="02" desc="LOW BALANCE">
                                      <Tag tagId="TAG-QE3" op="REMOVE" updatedTime="2026-12-15T09:02:00"/>
                                  </Exception>
                              </Resp>
                          </Txn>
                      </etc:RespQueryExceptionList>
        Assert.Equal(HttpStatusCode.Accepted, Post("QueryExceptionResponse/10", Sign(message)).StatusCode)
    End Sub

    <Fact>
    Public Sub TollViolationResponse_IsAccepted()
        ' Carries exactly the attributes TollViolationResponse.GetData reads: msgId and ts on
        ' Head, id on Txn, result and respCode on Resp. If any is missing, GetData logs the error
        ' and returns False.
        Dim message = <etc:RespTollViolation xmlns:etc="http://npci.org/etc/schema/">
                          <%= Head("TV1") %>
                          <Txn id="TTV1"/>
                          <Resp result="SUCCESS" respCode="000"/>
                      </etc:RespTollViolation>
        Assert.Equal(HttpStatusCode.Accepted, Post("TollViolationResponse/10", Sign(message)).StatusCode)
    End Sub

    <Fact>
    Public Sub GetExceptionResponse_IsAccepted()
        Dim message = <etc:RespGetExceptionList xmlns:etc="http://npci.org/etc/schema/">
                          <%= Head("GE1") %>
                          <Txn id="TGE1">
                              <Resp result="SUCCESS" errCode="000">
                                  <Exception><Tag tagId="TAG-GE1"/><Tag tagId="TAG-GE2"/></Exception>
                              </Resp>
                          </Txn>
                      </etc:RespGetExceptionList>
        Assert.Equal(HttpStatusCode.Accepted, Post("GetExceptionResponse/10", Sign(message)).StatusCode)
    End Sub

    <Fact>
    Public Sub Messages_ChangedAfterSigningOrMissingAnElement_AreRefused()
        ' Editing text after signing breaks the digest, so the request is refused with 401.
        Dim changed = Sign(RespPay("PAY2", "TAG-PAY2")).Replace("MH12PAY", "MH12XXX")
        Assert.Equal(HttpStatusCode.Unauthorized, Post("ResponsePay/10", changed).StatusCode)
        ' The SQL Server stand-in logs each call to LocalBasePath, where ./run starts it.
        Assert.DoesNotContain("@msgId=PAY2,", IO.File.ReadAllText(Constants.LocalBasePath & "sqlserver.log"))

        Dim withoutResp = RespPay("PAY3", "TAG-PAY3")
        ' Removing Resp before signing leaves a valid signature over an incomplete message. That
        ' is also refused with 401, so the status does not tell a bad signature from a missing
        ' element.
        withoutResp.Element("Resp").Remove()
        Assert.Equal(HttpStatusCode.Unauthorized, Post("ResponsePay/10", Sign(withoutResp)).StatusCode)
    End Sub
End Class
