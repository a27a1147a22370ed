Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace eTollETCapiService
''' <summary>
''' Shared helpers for the bank exchange: converting between XML models, signing outgoing requests,
''' checking signatures on incoming messages, saving copies of messages under XmlFiles, and
''' recording results through DAL.
''' </summary>
Public Class XmlDataProcess

    ''' <summary>
    ''' SignedXml works only on XmlDocument, so the LINQ XDocument is streamed into one through its
    ''' reader.
    ''' </summary>
    Public Shared Function ToXmlDoc(xDoc As XDocument) As XmlDocument
        Dim xmlDoc As New XmlDocument()
        Using xmlReader As XmlReader = xDoc.CreateReader()
            xmlDoc.Load(xmlReader)
        End Using
        Return xmlDoc
    End Function

    ''' <summary>
    ''' External resources are not resolved, and whitespace is kept because it is part of what a
    ''' signature digest covers. An empty string gives a document with no DocumentElement, and so
    ''' does Nothing, since VB treats Nothing as equal to "".
    ''' </summary>
    Public Shared Function ToXmlDoc(xText As String) As XmlDocument
        Dim xmlDoc As New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.PreserveWhitespace = True
        If xText <> "" Then xmlDoc.LoadXml(xText)
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Returns the "value" attribute of the first child whose memberName attribute equals nodeName.
    ''' For children &lt;item name="A" value="1"/&gt; and &lt;item name="B" value="2"/&gt;, the
    ''' arguments ("name", "B") return "2". Every child scanned before the match must have
    ''' attributes and carry memberName, or the lookup throws before the not-found check.
    ''' </summary>
    Public Shared Function GetValueFromSameNodes(parentNode As XmlNode, memberName As String, nodeName As String) As String
        Dim nodeList As New List(Of XmlNode)(parentNode.Cast(Of XmlNode)())
        Dim xNode As XmlNode = nodeList.FirstOrDefault(Function(x) x.Attributes(memberName).Value = nodeName)
        If xNode Is Nothing Then Throw New Exception("'" & nodeName & "' node not found in list")
        Return xNode.Attributes("value").Value
    End Function

    ''' <summary>
    ''' The subfolder is the second "_"-separated part of the name, so "Api_yyyyMMdd_msg_Resp" is
    ''' written to XmlFiles\yyyyMMdd\Api_yyyyMMdd_msg_Resp.txt. A name without "_" throws. Every
    ''' error is logged here and never reaches the caller.
    ''' </summary>
    Public Shared Sub SaveXmlFile(xDoc As XDocument, xmlDoc As XmlDocument, xFileName As String)
        Try
            Dim basePath As String = Path.GetFullPath(LocalBasePath & "XmlFiles\")
            Dim xPath As String = LocalBasePath & "XmlFiles\" & xFileName.Split("_"c)(1) & "\"
            Dim fullDir As String = Path.GetFullPath(xPath)
            Dim fullFile As String = Path.GetFullPath(xPath & xFileName & ".txt")
            ' Both resolved paths must stay under the XmlFiles base folder, so a name containing
            ' ".." or a rooted segment is rejected before any directory is created.
            If Not fullDir.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) OrElse
               Not fullFile.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("Invalid xml file name:" & xFileName)
            End If
            If Not Directory.Exists(xPath) Then Directory.CreateDirectory(xPath)

            ' When both documents are passed, the XDocument is the one saved.
            If xDoc IsNot Nothing Then
                xDoc.Save(xPath & xFileName & ".txt")
            ElseIf xmlDoc IsNot Nothing Then
                xmlDoc.Save(xPath & xFileName & ".txt")
            Else
                Throw New Exception("Invalid xml file:" & xFileName)
            End If
        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- X0SRTTPI0")
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in this order: save a copy, log, check the signature, then record the result. A
    ''' message that fails the check stays on disk but never reaches the database. The result is a
    ''' boxed Boolean. Any exception gives False, including one thrown by CheckSigningKey when the
    ''' Signature element is missing.
    ''' </summary>
    Public Shared Function VerifyXmlData(xmlDoc As XmlDocument, apiName As String, msgId As String, ts As DateTime, result As String, transId As String, errCode As String) As Object
        Try
            ' The date stamp is the second "_" part, and SaveXmlFile uses it to pick the
            ' subfolder.
            Dim xFileName As String = apiName & "_" & ts.ToString("yyyyMMdd") & "_" & msgId & "_Resp"

            ' Save xml file to local
            SaveXmlFile(Nothing, xmlDoc, xFileName)

            WriteLogFile(" ------------------ " & apiName & ": " & xFileName & ", " & result)

            ' Verify signature
            If Not CheckSigningKey(xmlDoc) Then
                WriteLogFile(" ------------------ " & apiName & ":" & xFileName & ", Invalid Signature Key.")
                Return False
            End If

            ' The result is written against msgId only after the signature has been accepted.
            DAL.ExecuteSQL("etc_api_Resp_UpdateMsg", 0,
                           DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId),
                           DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, transId),
                           DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result),
                           DAL.GetSqlParam("@errCode", SqlDbType.VarChar, 50, errCode))

            Return True
        Catch ex As Exception
            WriteLogFile(ex.ToString & " -- X0SSET430")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Tries at most five times, waiting one second between tries, and only when the exception text
    ''' mentions "deadlocked". Any other error is logged once and the loop ends. A successful call
    ''' reaches the Exit For below.
    ''' </summary>
    Public Shared Sub UpdateReqMsg(msgId As String, resultCode As String)
        For tryCount As Integer = 1 To 5
            Try
                DAL.QuerySQL("etc_api_UpdateMsgResult", 0,
                             DAL.GetSqlParam("@api_Id", SqlDbType.Int, msgId),
                             DAL.GetSqlParam("@api_Result", SqlDbType.VarChar, 500, resultCode))
            Catch ex As Exception
                WriteLogFile("------MsgId:" & msgId & " -- " & ex.ToString & " -- X0UPDT2I0")

                ' Retry only on deadlock
                If Not ex.ToString.ToLower.Contains("deadlocked") Then Exit For

                System.Threading.Thread.Sleep(1000)
                Continue For
            End Try

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Returns {status code, body}. If signing or sending throws, the inner Catch keeps the default
    ''' {"-1", ""}, and the outer steps still save the request and write "-1" as the result.
    ''' </summary>
    Public Shared Function Send(xDoc As XDocument, uri As String, timeout As Integer, xFileName As String, msgId As String, Optional isMsgUpdating As Boolean = True) As String()
        Dim respData As String() = {"-1", ""}
        Dim startTime As DateTime = DateTime.Now

        Try
            Try
                If uri = "" Then Throw New Exception("Destination address not found.")

                Dim signedData As String = AddSigningKey(xDoc)

                ' The clock is reset after signing, so the 10-second late-response check times
                ' only the HTTP exchange.
                startTime = DateTime.Now
                respData = SendData(signedData, uri)

                If (DateTime.Now - startTime).TotalSeconds > 10 Then WriteLogFile("------Late Response:" & xFileName & ", Seconds:" & (DateTime.Now - startTime).TotalSeconds.ToString)
            Catch ex As Exception
                WriteLogFile("------DataName:" & xFileName & " -- " & ex.ToString & " -- X0AMLPPI0")
                WriteLogFile("------Error Response:" & xFileName & ", Seconds:" & (DateTime.Now - startTime).TotalSeconds.ToString)
            End Try

            ' The copy saved is the unsigned xDoc. The signature exists only in signedData.
            SaveXmlFile(xDoc, Nothing, xFileName & "_Req")

            If isMsgUpdating Then UpdateReqMsg(msgId, respData(0))
        Catch ex As Exception
            WriteLogFile("------DataName:" & xFileName & " -- " & ex.ToString & " -- X084API0")
        End Try

        Return respData
    End Function

    ''' <summary>
    ''' Performs the HTTPS POST. Setting ServicePointManager.SecurityProtocol to TLS 1.2 changes it
    ''' for the whole application domain, not just this call. The client certificate and the two IBM
    ''' headers are added only when their config values are non-empty. Any HTTP status is returned
    ''' as a number string (for example 404 gives "404"), never thrown.
    ''' </summary>
    Private Shared Function SendData(xmlData As String, apiUri As String) As String()
        Using handler As New WebRequestHandler()
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' The server certificate is accepted only when SSL policy validation reports no
            ' errors.
            handler.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf InternalCallback)

            Dim clientCer As String = GetConfigData("Bank_Signed_2Way_Cer")
            If clientCer <> "" Then
                handler.ClientCertificateOptions = ClientCertificateOption.Manual
                handler.ClientCertificates.Add(New X509Certificate2(clientCer))
            End If

            Using client As New HttpClient(handler)
                client.BaseAddress = New Uri(apiUri)
                client.Timeout = TimeSpan.FromMinutes(9)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/xml"))

                Dim clientId As String = GetConfigData("Bank_IMB_Client_Id")
                If clientId <> "" Then client.DefaultRequestHeaders.Add("X-IBM-Client-Id", clientId)

                Dim clientSecret As String = GetConfigData("Bank_IMB_Client_Secret_Key")
                If clientSecret <> "" Then client.DefaultRequestHeaders.Add("X-IBM-Client-Secret", clientSecret)

                Using content As New StringContent(xmlData, System.Text.Encoding.UTF8, "application/xml")
                    Dim timeLog As String = ""
                    Dim postTime As DateTime = DateTime.Now

                    ' .Result blocks the request thread until the response headers arrive. The
                    ' client timeout is nine minutes.
                    Using response As HttpResponseMessage = client.PostAsync(apiUri, content).Result
                        timeLog = timeLog & "Line1:" & (DateTime.Now - postTime).TotalSeconds.ToString & ", "

                        Dim readTask = response.Content.ReadAsStringAsync().ConfigureAwait(False)

                        timeLog = timeLog & "Line2:" & (DateTime.Now - postTime).TotalSeconds.ToString & ", "

                        Dim respContent As String = readTask.GetAwaiter().GetResult()
                        Dim statusCode As HttpStatusCode = response.StatusCode

                        timeLog = timeLog & "Line3:" & (DateTime.Now - postTime).TotalSeconds.ToString

                        ' timeLog holds the cumulative seconds at three points after posting. It
                        ' is written only when the whole exchange took more than 10 seconds.
                        If (DateTime.Now - postTime).TotalSeconds > 10 Then WriteLogFile(timeLog)

                        Return New String() {CStr(CInt(statusCode)), respContent}
                    End Using
                End Using
            End Using
        End Using
    End Function

    Private Shared Function InternalCallback(sender As Object, certificate As X509Certificate, chain As X509Chain, policyErrors As SslPolicyErrors) As Boolean
        Return policyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Builds an enveloped XML-DSig signature over the whole document (the empty reference URI),
    ''' using inclusive C14N, RSA-SHA256 and a SHA-256 digest. KeyInfo carries the end certificate
    ''' and its subject name. The Signature element is appended as the last child of the root, and
    ''' the serialized document is returned.
    ''' </summary>
    Private Shared Function AddSigningKey(xDoc As XDocument) As String
        Dim canonicalizationMethod As String = "http://www.w3.org/TR/2001/REC-xml-c14n-20010315"
        Dim signatureMethod As String = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
        Dim digestMethod As String = "http://www.w3.org/2001/04/xmlenc#sha256"
        Dim referenceUri As String = ""

        ' Registers a description for the rsa-sha256 URI so that SignedXml can map it to an
        ' implementation.
        CryptoConfig.AddAlgorithm(GetType(System.Deployment.Internal.CodeSigning.RSAPKCS1SHA256SignatureDescription), signatureMethod)

        Dim rsaKey As New RSACryptoServiceProvider()

        Dim pvtCer As String = GetConfigData("Plaza_Signed_Xml_Pvt_Cer")
        Dim pvtPass As String = GetConfigData("Plaza_Signed_Xml_Pvt_Pass")

        Dim cert As X509Certificate2
        If pvtPass = "" Then
            cert = New X509Certificate2(pvtCer, X509KeyStorageFlags.Exportable)
        Else
            cert = New X509Certificate2(pvtCer, pvtPass, X509KeyStorageFlags.Exportable)
        End If

        ' The private key is copied by XML export, which works only because the certificate was
        ' loaded with the Exportable flag.
        rsaKey.FromXmlString(cert.PrivateKey.ToXmlString(True))

        Dim xmlDoc As XmlDocument = ToXmlDoc(xDoc)

        Dim signer As New SignedXml(xmlDoc)
        Dim envTransform As New XmlDsigEnvelopedSignatureTransform()
        Dim xmlRef As New Reference()

        signer.SigningKey = rsaKey
        signer.KeyInfo = New KeyInfo()

        Dim keyInfoData As New KeyInfoX509Data(cert, X509IncludeOption.EndCertOnly)
        keyInfoData.AddSubjectName(cert.Subject)
        signer.KeyInfo.AddClause(keyInfoData)

        signer.SignedInfo.CanonicalizationMethod = canonicalizationMethod
        signer.SignedInfo.SignatureMethod = signatureMethod

        xmlRef.Uri = referenceUri
        xmlRef.AddTransform(envTransform)
        xmlRef.DigestMethod = digestMethod

        signer.AddReference(xmlRef)
        signer.ComputeSignature()

        Dim xmlDigitalSignature As XmlElement = signer.GetXml()
        xmlDoc.DocumentElement.AppendChild(xmlDigitalSignature)

        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Converts the XDocument and checks it with the same logic as the XmlDocument overload.
    ''' </summary>
    Public Shared Function CheckSigningKey(xDoc As XDocument) As Object
        Return CheckSigningKey(ToXmlDoc(xDoc))
    End Function

    ''' <summary>
    ''' Verifies against the public key from the certificate file at ConfigFile plus the configured
    ''' name. Any KeyInfo inside the message is not used. Only the first element whose qualified
    ''' name is exactly "Signature" is checked, so a prefixed "ds:Signature" is not found. When
    ''' there is none, LoadXml receives Nothing and throws to the caller.
    ''' </summary>
    Public Shared Function CheckSigningKey(xmlDoc As XmlDocument) As Object
        Dim signatureMethod As String = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

        CryptoConfig.AddAlgorithm(GetType(System.Deployment.Internal.CodeSigning.RSAPKCS1SHA256SignatureDescription), signatureMethod)

        Dim cerPath As String = ConfigFile & GetConfigData("Bank_Signed_Xml_Pbl_Cer_Name_Host")
        Dim cert As New X509Certificate2(cerPath, X509KeyStorageFlags.Exportable)
        ' The cast requires the certificate's public key to be RSA.
        Dim rsaKey As RSACryptoServiceProvider = CType(cert.PublicKey.Key, RSACryptoServiceProvider)

        Dim signer As New SignedXml(xmlDoc)
        Dim nodeList As XmlNodeList = xmlDoc.GetElementsByTagName("Signature")
        signer.LoadXml(CType(nodeList(0), XmlElement))

        If signer.CheckSignature(rsaKey) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
End Namespace
