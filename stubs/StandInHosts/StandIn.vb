' STAND-IN, not the real hosts: a small replacement for the core-banking host (TCP
' 127.0.0.1:9101), its SOAP web service (http://127.0.0.1:9102/finacle/) and the KYC agency
' (http://127.0.0.1:9102/kyc/). Every answer is computed from the request and Data.xml.
Imports System.Net
Imports System.Net.Sockets

Public Module StandIn

    Private xmlData As XmlDocument
    Private tcpListener As TcpListener
    Private httpListener As HttpListener

    Public Sub Main()
        Start()
        Console.WriteLine("Stand-in hosts on 127.0.0.1:9101 and http://127.0.0.1:9102/ - Enter stops")
        Console.ReadLine()
        [Stop]()
    End Sub

    Public Sub Start()
        xmlData = New XmlDocument
        xmlData.Load(IO.Path.Combine(AppContext.BaseDirectory, "Data.xml"))
        tcpListener = New TcpListener(IPAddress.Loopback, 9101)
        tcpListener.Start()
        httpListener = New HttpListener
        httpListener.Prefixes.Add("http://127.0.0.1:9102/")
        httpListener.Start()
        Dim tcp As TcpListener = tcpListener, http As HttpListener = httpListener
        Threading.Tasks.Task.Run(Sub() ServeTcp(tcp))
        Threading.Tasks.Task.Run(Sub() ServeHttp(http))
    End Sub

    Public Sub [Stop]()
        tcpListener.Stop()
        httpListener.Close()
    End Sub

    Private Sub ServeTcp(ByVal listener As TcpListener)
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim stream As NetworkStream = client.GetStream()
                    Dim strRequest As String = New IO.StreamReader(stream, Text.Encoding.UTF8).ReadToEnd()
                    Dim bytReply As Byte() = Text.Encoding.UTF8.GetBytes(AnswerCoreBanking(strRequest))
                    stream.Write(bytReply, 0, bytReply.Length)
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Function Account(ByVal strNumber As String) As XmlElement
        Return CType(xmlData.SelectSingleNode("/Data/Account[@Number=" & Literal(strNumber) & "]"), XmlElement)
    End Function

    Private Function Literal(ByVal strValue As String) As String
        Return If(strValue.Contains("'"), """" & strValue & """", "'" & strValue & "'")
    End Function

    Private Function Signed(ByVal lAmount As Long) As String
        Return If(lAmount < 0, "-", "+") & Math.Abs(lAmount).ToString().PadLeft(12, "0"c)
    End Function

    Private Function Field(ByVal xmlDoc As XmlDocument, ByVal strName As String) As String
        Dim nodes As XmlNodeList = xmlDoc.GetElementsByTagName(strName)
        Return If(nodes.Count > 0, nodes(0).InnerText.Trim(), "")
    End Function

    Private Function AnswerCoreBanking(ByVal strRequest As String) As String
        Dim xmlRequest As New XmlDocument
        xmlRequest.LoadXml(strRequest)
        Dim reply As New Text.StringBuilder
        Dim strPvt As String = Field(xmlRequest, "PvtDataField125")
        SyncLock xmlData
            If strPvt <> "" Then
                Dim parts As String() = strPvt.Split("|"c)
                Dim acct As XmlElement = Account(If(parts.Length > 2, parts(2), ""))
                If acct Is Nothing Then Return "<XML><ActCode>114</ActCode></XML>"
                Select Case parts(1)
                    Case "PN" : reply.Append("<PanNo>" & acct.GetAttribute("Pan") & "</PanNo>")
                    Case "IE"
                        Dim nominee As String() = acct.GetAttribute("Nominee").Split("|"c)
                        reply.Append("<NomineeName>" & nominee(0) & "</NomineeName><NomineeRelation>" & nominee(1) & "</NomineeRelation>")
                    Case "RI" : reply.Append("<MobileNo>" & acct.GetAttribute("Mobile") & "</MobileNo>")
                End Select
                Return "<XML><ActCode>000</ActCode>" & reply.ToString() & "</XML>"
            End If
            Dim acctBalance As XmlElement = Account(Field(xmlRequest, "CustID"))
            If acctBalance Is Nothing Then Return "<XML><ActCode>114</ActCode></XML>"
            Dim lAvailable As Long = CLng(acctBalance.GetAttribute("Available"))
            If Field(xmlRequest, "AuthNum") <> "" Then
                Dim lAmount As Long = CLng(Double.Parse(Field(xmlRequest, "TRANAMT")))
                If lAmount > lAvailable Then Return "<XML><ActCode>116</ActCode></XML>"
                acctBalance.SetAttribute("Available", (lAvailable - lAmount).ToString())
                Return "<XML><ActCode>000</ActCode><AuthNum>" & Field(xmlRequest, "AuthNum") & "</AuthNum></XML>"
            End If
            Return "<XML><ActCode>000</ActCode><Currency>" & acctBalance.GetAttribute("Currency") & "</Currency><AvailableBalance>" & Signed(lAvailable) &
                   "</AvailableBalance><FFDBalance>" & Signed(CLng(acctBalance.GetAttribute("FFD"))) & "</FFDBalance></XML>"
        End SyncLock
    End Function

    Private Sub ServeHttp(ByVal listener As HttpListener)
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Dim strBody As String = New IO.StreamReader(context.Request.InputStream).ReadToEnd()
                Dim strReply As String
                Try
                    Dim xmlRequest As New XmlDocument
                    xmlRequest.LoadXml(strBody)
                    strReply = If(context.Request.Url.AbsolutePath.StartsWith("/kyc/"), AnswerKyc(xmlRequest), AnswerSoap(xmlRequest))
                    context.Response.StatusCode = 200
                Catch ex As Exception
                    strReply = "<Error>" & System.Security.SecurityElement.Escape(ex.Message) & "</Error>"
                    context.Response.StatusCode = 400
                End Try
                Dim bytReply As Byte() = Text.Encoding.UTF8.GetBytes(strReply)
                context.Response.ContentType = "text/xml"
                context.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Function AnswerKyc(ByVal xmlRequest As XmlDocument) As String
        Dim kyc As XmlElement = CType(xmlData.SelectSingleNode("/Data/KYC[@Pan=" & Literal(Field(xmlRequest, "PAN")) & "]"), XmlElement)
        If kyc Is Nothing Then Return "<KYCStatusResponse><ErrorCode>KYC404</ErrorCode></KYCStatusResponse>"
        Return "<KYCStatusResponse><StatusCode>" & kyc.GetAttribute("Code") & "</StatusCode><StatusDesc>" & System.Security.SecurityElement.Escape(kyc.GetAttribute("Desc")) & "</StatusDesc></KYCStatusResponse>"
    End Function

    ''' <summary>
    ''' Reads the FIXML text of arg_0_0 and answers with a SOAP envelope whose executeServiceReturn
    ''' holds the reply FIXML as escaped text.
    ''' </summary>
    Private Function AnswerSoap(ByVal xmlEnvelope As XmlDocument) As String
        Dim xmlFixml As New XmlDocument
        xmlFixml.LoadXml(Field(xmlEnvelope, "arg_0_0"))
        Dim strStatus As String = "FAILURE"
        Dim body As New Text.StringBuilder
        Select Case Field(xmlFixml, "ServiceRequestId")
            Case "executeFinacleScript"
                Dim acct As XmlElement = If(Field(xmlFixml, "requestId") = "FI_Integra_AcctInq.scr", Account(Field(xmlFixml, "acctno")), Nothing)
                If acct IsNot Nothing Then
                    strStatus = "SUCCESS"
                    body.Append("<executeFinacleScriptResponse><AcctNo>" & acct.GetAttribute("Number") & "</AcctNo>")
                    For Each strCustId As String In acct.GetAttribute("Holders").Split(","c)
                        body.Append("<CustId>" & strCustId & "</CustId>")
                    Next
                    body.Append("</executeFinacleScriptResponse>")
                End If
            Case "RetCustInq"
                Dim cust As XmlElement = CType(xmlData.SelectSingleNode("/Data/Customer[@Id=" & Literal(Field(xmlFixml, "CustId")) & "]"), XmlElement)
                If cust IsNot Nothing Then
                    strStatus = "SUCCESS"
                    body.Append("<RetCustInqResponse><CustId>" & cust.GetAttribute("Id") & "</CustId><Name>" & cust.GetAttribute("Name") & "</Name><PAN>" & cust.GetAttribute("Pan") &
                                "</PAN><BirthDt>" & cust.GetAttribute("BirthDt") & "</BirthDt><Addr>" & cust.GetAttribute("Addr") & "</Addr><CountryCode>" & cust.GetAttribute("CountryCode") & "</CountryCode></RetCustInqResponse>")
                End If
        End Select
        If strStatus = "FAILURE" Then body.Append("<Error><ErrorDesc>No record found</ErrorDesc></Error>")
        Dim strFixml As String = "<FIXML xmlns=""http://www.finacle.com/fixml""><Header><ResponseHeader><HostTransaction><Status>" & strStatus &
                                 "</Status></HostTransaction></ResponseHeader></Header><Body>" & body.ToString() & "</Body></FIXML>"
        Return "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body><executeServiceResponse><executeServiceReturn>" &
               strFixml.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;") & "</executeServiceReturn></executeServiceResponse></soapenv:Body></soapenv:Envelope>"
    End Function

End Module
