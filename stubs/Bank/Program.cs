// Stand-in for the bank, both sides of its link with the plaza's service:
//   send URL FILE   signs the file's XML with the bank's key and POSTs it (the bank as client)
//   serve PORT      answers each signed etc:ReqTagDetails on 127.0.0.1 (the bank as server)
// The keys are read from BANK_KEYS (default /tmp/eTollETCapiService/Config/): bank.pfx (the bank's
// key pair, password "bank") and plaza.cer (the plaza's certificate).
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;

string keyDir = Environment.GetEnvironmentVariable("BANK_KEYS") ?? "/tmp/eTollETCapiService/Config/";
var bankKey = X509CertificateLoader.LoadPkcs12FromFile(Path.Combine(keyDir, "bank.pfx"), "bank");

if (args[0] == "send")
{
    using var http = new HttpClient();
    var content = new StringContent(Sign(File.ReadAllText(args[2])), Encoding.UTF8, "application/xml");
    var response = http.PostAsync(args[1], content).Result;
    Console.WriteLine((int)response.StatusCode);
    Console.WriteLine(response.Content.ReadAsStringAsync().Result);
    return (int)response.StatusCode < 300 ? 0 : 1;
}

var plazaCert = X509CertificateLoader.LoadCertificateFromFile(Path.Combine(keyDir, "plaza.cer"));
var listener = new HttpListener();
listener.Prefixes.Add($"http://127.0.0.1:{args[1]}/");
listener.Start();
Console.WriteLine($"Bank stand-in listening on http://127.0.0.1:{args[1]}/");
while (true)
{
    var context = listener.GetContext();
    string reply = "";
    try
    {
        var request = new XmlDocument();
        request.Load(context.Request.InputStream);
        var signature = new SignedXml(request);
        signature.LoadXml((XmlElement)request.GetElementsByTagName("Signature")[0]);
        if (!signature.CheckSignature(plazaCert, true)) throw new Exception("the plaza's signature does not verify");
        var head = (XmlElement)request.GetElementsByTagName("Head")[0];
        var txn = (XmlElement)request.GetElementsByTagName("Txn")[0];
        var vehicle = (XmlElement)request.GetElementsByTagName("Vehicle")[0];
        string now = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
        reply = Sign($@"<etc:RespTagDetails xmlns:etc=""http://npci.org/etc/schema/"">" +
            $@"<Head ver=""1.0"" ts=""{now}"" orgId=""BANK"" msgId=""{head.GetAttribute("msgId")}""/>" +
            $@"<Txn id=""{txn.GetAttribute("id")}"" note="""" refId="""" refUrl="""" ts=""{now}"" type=""FETCH"" orgTxnId="""">" +
            $@"<Resp ts=""{now}"" result=""SUCCESS"" respCode=""000"" totReqCnt=""1"" successReqCnt=""1"">" +
            $@"<Vehicle errCode=""000""><VehicleDetails>" +
            $@"<Detail name=""TAGID"" value=""{vehicle.GetAttribute("tagId")}""/>" +
            $@"<Detail name=""TID"" value=""{vehicle.GetAttribute("TID")}""/>" +
            $@"<Detail name=""REGNUMBER"" value=""{vehicle.GetAttribute("vehicleRegNo")}""/>" +
            "</VehicleDetails></Vehicle></Resp></Txn></etc:RespTagDetails>");
        context.Response.StatusCode = 202;
        Console.WriteLine($"ReqTagDetails {head.GetAttribute("msgId")}: 202");
    }
    catch (Exception ex)
    {
        context.Response.StatusCode = 401;
        Console.WriteLine($"ReqTagDetails refused: {ex.Message}");
    }
    var body = Encoding.UTF8.GetBytes(reply);
    context.Response.ContentType = "application/xml";
    context.Response.OutputStream.Write(body);
    context.Response.Close();
}

// Enveloped XML-DSig, RSA-SHA256 with a SHA-256 digest, C14N and the X509 certificate in KeyInfo.
string Sign(string xml)
{
    var document = new XmlDocument();
    document.LoadXml(xml);
    var signer = new SignedXml(document) { SigningKey = bankKey.GetRSAPrivateKey() };
    signer.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigC14NTransformUrl;
    signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url;
    var reference = new Reference("") { DigestMethod = SignedXml.XmlDsigSHA256Url };
    reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
    signer.AddReference(reference);
    var keyInfoData = new KeyInfoX509Data(bankKey, X509IncludeOption.EndCertOnly);
    keyInfoData.AddSubjectName(bankKey.Subject);
    signer.KeyInfo = new KeyInfo();
    signer.KeyInfo.AddClause(keyInfoData);
    signer.ComputeSignature();
    document.DocumentElement.AppendChild(signer.GetXml());
    return document.OuterXml;
}
