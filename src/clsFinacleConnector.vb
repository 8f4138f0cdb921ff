' Routes requests to the core-banking system and returns the response as an XmlDocument, with one
' path for balance requests, one for client information and one for client creation. Each public
' entry point looks up a stub response file name for the request id and hands off to a private
' dispatcher. The dispatcher reads the shared CommonLib.clsStaticParameter.DeploymentMode setting:
' Production sends the request over a socket or as an HTTP POST through ServiceCall, and Stub
' loads a canned file from PathReqRespFolder_Stub. Each path that gets a response saves it through
' SaveRequestResponseXML, keyed by request id and a numeric type code. Connection settings come
' from the first matching element in the default-parameter document, and failures are logged and
' rethrown.
Public Class clsFinacleConnector

    ''' <summary>
    ''' These values are compared with the shared CommonLib.clsStaticParameter.DeploymentMode
    ''' setting. Production makes live calls and Stub reads files from disk.
    ''' </summary>
    Public Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum

    Public Enum Interface_Name
        AccountBalance = 3
        AccountBalanceTransfer = 6
        ClientInfo = 75
        CountryCodeForNRI = 80
    End Enum
    ''' <summary>
    ''' The values 1 to 3 match the integer stagename arguments that the stage-aware methods switch
    ''' on.
    ''' </summary>
    Public Enum Stage_Name
        ToGetCustID = 1
        CustomerRequestResponse = 2
        CountryCodeForNRI = 3
    End Enum
    ''' <summary>
    ''' Entry point for the single-stage socket path. It gets the stub file name for the request
    ''' from the database and passes everything to FinacleResponse. Any exception is logged with its
    ''' stack trace and rethrown, so the caller still receives it.
    ''' </summary>
    Public Function GetFinacleResponse(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal xmlComeFromIntegra As Xml.XmlDocument, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As Xml.XmlDocument
        Try
            Dim xmlDocFinacleResponse As New Xml.XmlDocument()
            Dim objDBUpdate As New CommonLib.clsDBUpdate()
            ' The file name is looked up in every deployment mode, but only the Stub branch of
            ' FinacleResponse reads it.
            xmlDocFinacleResponse = FinacleResponse(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iRequest_Id, objDBUpdate.getBankingResponseFileNameByRequestID(iRequest_Id))
            Return xmlDocFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - GetFinacleResponse : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            'log the error and location
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Entry point for client-information requests that pass through stages. stagename chooses
    ''' which stub file or save code is used, and requestxmltype is the save code for stages 2 and 3
    ''' in Stub mode.
    ''' </summary>
    Public Function GetFinacleResponseClientInfo(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal xmlComeFromIntegra As Xml.XmlDocument, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer, ByVal stagename As Integer, ByVal requestxmltype As Integer) As Xml.XmlDocument
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("start - GetFinacleResponseClientInfo : " & xmlDocFinacleRequest.InnerXml, "", 0, " Source :  ", "", "", "")
            Dim xmlDocFinacleResponse As New Xml.XmlDocument()
            Dim objDBUpdate As New CommonLib.clsDBUpdate()
            ' The stub file name from the database is used only for stage 1 in Stub mode. The
            ' later stages use a fixed file name.
            xmlDocFinacleResponse = FinacleResponseWithStageName(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iRequest_Id, objDBUpdate.getBankingResponseFileNameByRequestID(iRequest_Id), stagename, requestxmltype)
            Return xmlDocFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - GetFinacleResponseClientInfo : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            'log the error and location
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetFinacleResponseClientInfo, but the dispatcher behind it handles only stages
    ''' 1 and 2 and uses client-creation stub files.
    ''' </summary>
    Public Function GetFinacleResponseClientCreation(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal xmlComeFromIntegra As Xml.XmlDocument, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer, ByVal stagename As Integer, ByVal requestxmltype As Integer) As Xml.XmlDocument
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("start - GetFinacleResponseClientCreation : " & xmlDocFinacleRequest.InnerXml, "", 0, " Source :  ", "", "", "")
            Dim xmlDocFinacleResponse As New Xml.XmlDocument()
            Dim objDBUpdate As New CommonLib.clsDBUpdate()
            xmlDocFinacleResponse = FinacleResponseWithStageNameClientCreation(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iRequest_Id, objDBUpdate.getBankingResponseFileNameByRequestID(iRequest_Id), stagename, requestxmltype)
            Return xmlDocFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - GetFinacleResponseClientCreation : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            'log the error and location
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Chooses between a live web-service call and a canned file for the client-information flow.
    ''' If the stage is not 1, 2 or 3 in Stub mode, nothing is saved and the new empty document is
    ''' returned.
    ''' </summary>
    Private Function FinacleResponseWithStageName(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal xmlComeFromIntegra As Xml.XmlDocument, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal iRequest_Id As Integer, ByVal XmlName As String, ByVal stagename As Integer, ByVal requestxmltype As Integer) As Xml.XmlDocument
        CommonLib.clsWriteErrorLog.WriteLogFilethrd("start - FinacleResponseWithStageName : " & xmlDocFinacleRequest.InnerXml, "", 0, " iRequest_Id =" & iRequest_Id.ToString & " xmlComeFromIntegra :  " & xmlComeFromIntegra.InnerXml, "", "", "")
        Dim xmlDocFinacleResponse As New Xml.XmlDocument()
        ' In Production the live result replaces the empty document created above, and the save to
        ' the database happens inside the send method.
        If CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocFinacleResponse = FinacleSendReceiveWithStageName(xmlDocFinacleRequest, iRequest_Id, xmlFinacleDefaultParam, stagename, requestxmltype) 'Adding the XMLResponse Name to load file in Stage 1
        ElseIf CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            Dim objDBUpdate As New CommonLib.clsDBUpdate()
            Select Case stagename
                Case Stage_Name.ToGetCustID
                    ' The path is a plain string concatenation, so the folder setting must already
                    ' end with a path separator. A missing file makes Load throw, and the
                    ' exception goes up to the public caller's catch block.
                    xmlDocFinacleResponse.Load(CommonLib.clsStaticParameter.PathReqRespFolder_Stub & XmlName)
                    ' Stage 1 always saves under code 3, whatever requestxmltype is.
                    objDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocFinacleResponse.InnerXml)
                Case Stage_Name.CustomerRequestResponse
                    ' Stages 2 and 3 load the same fixed file and save it under the caller's
                    ' requestxmltype.
                    xmlDocFinacleResponse.Load(CommonLib.clsStaticParameter.PathReqRespFolder_Stub & "ClientInfo_Response2.xml")
                    objDBUpdate.SaveRequestResponseXML(iRequest_Id, requestxmltype, xmlDocFinacleResponse.InnerXml)
                Case Stage_Name.CountryCodeForNRI
                    xmlDocFinacleResponse.Load(CommonLib.clsStaticParameter.PathReqRespFolder_Stub & "ClientInfo_Response2.xml")
                    objDBUpdate.SaveRequestResponseXML(iRequest_Id, requestxmltype, xmlDocFinacleResponse.InnerXml)
            End Select
        End If
        Return xmlDocFinacleResponse
    End Function
    ''' <summary>
    ''' Client-creation version of the stage dispatcher. It has only stages 1 and 2, so stage 3 in
    ''' Stub mode returns an empty document and saves nothing.
    ''' </summary>
    Private Function FinacleResponseWithStageNameClientCreation(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal xmlComeFromIntegra As Xml.XmlDocument, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal iRequest_Id As Integer, ByVal XmlName As String, ByVal stagename As Integer, ByVal requestxmltype As Integer) As Xml.XmlDocument
        CommonLib.clsWriteErrorLog.WriteLogFilethrd("start - FinacleResponseWithStageNameClientCreation : " & xmlDocFinacleRequest.InnerXml, "", 0, " iRequest_Id =" & iRequest_Id.ToString & " xmlComeFromIntegra :  " & xmlComeFromIntegra.InnerXml, "", "", "")

        Dim xmlDocFinacleResponse As New Xml.XmlDocument()
        If CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocFinacleResponse = FinacleSendReceiveWithStageNameClientCreation(xmlDocFinacleRequest, iRequest_Id, xmlFinacleDefaultParam, stagename, requestxmltype) 'Adding the XMLResponse Name to load file in Stage 1
        ElseIf CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            Dim objDBUpdate As New CommonLib.clsDBUpdate()
            Select Case stagename
                Case Stage_Name.ToGetCustID
                    xmlDocFinacleResponse.Load(CommonLib.clsStaticParameter.PathReqRespFolder_Stub & XmlName)
                    objDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocFinacleResponse.InnerXml)
                Case Stage_Name.CustomerRequestResponse
                    ' Stage 2 uses the client-creation stub file and saves it under the caller's
                    ' requestxmltype, as Production does.
                    xmlDocFinacleResponse.Load(CommonLib.clsStaticParameter.PathReqRespFolder_Stub & "ClientCreation_Response2.xml")
                    objDBUpdate.SaveRequestResponseXML(iRequest_Id, requestxmltype, xmlDocFinacleResponse.InnerXml)
            End Select
        End If
        Return xmlDocFinacleResponse
    End Function

    ''' <summary>
    ''' Dispatcher for the balance-style path, which has no stages. Production goes through the
    ''' socket, and Stub loads the database-named file and saves it under code 3.
    ''' </summary>
    Private Function FinacleResponse(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal xmlComeFromIntegra As Xml.XmlDocument, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal iRequest_Id As Integer, ByVal XmlName As String) As Xml.XmlDocument
        Dim xmlDocFinacleResponse As New Xml.XmlDocument()
        If CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocFinacleResponse = FinacleSendReceive(xmlDocFinacleRequest, iRequest_Id, xmlFinacleDefaultParam) 'Adding the XMLResponse Name to load file in Stage 1
        ElseIf CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf CommonLib.clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            Dim objDBUpdate As New CommonLib.clsDBUpdate()
            xmlDocFinacleResponse.Load(CommonLib.clsStaticParameter.PathReqRespFolder_Stub & XmlName) 'Adding the XMLResponse Name to load file
            objDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocFinacleResponse.InnerXml)
        End If
        Return xmlDocFinacleResponse
    End Function
    ''' <summary>
    ''' Sends the request XML over a raw socket, using the host settings taken from the
    ''' default-parameter document.
    ''' </summary>
    Private Function FinacleSendReceive(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal iRequest_ID As Integer, ByVal xmlFinacleDefaultParam As Xml.XmlDocument) As Xml.XmlDocument

        Dim xmlDocFinacleResponse As New Xml.XmlDocument()
        Dim objDBUpdate As New CommonLib.clsDBUpdate()
        Try

            ' Each setting is the first element with that tag. If the tag is missing, indexing
            ' returns Nothing and InnerText throws. A non-numeric port or timeout makes CInt
            ' throw. Either way, the catch block logs the error and rethrows it.
            Dim iPortNumber As Integer = CInt(xmlFinacleDefaultParam.GetElementsByTagName("TRAN_PORT")(0).InnerText)
            Dim strIPAddress As String = xmlFinacleDefaultParam.GetElementsByTagName("TRAN_IP")(0).InnerText
            Dim strCDCI_Time_Out As String = xmlFinacleDefaultParam.GetElementsByTagName("CDCI_TIME_OUT")(0).InnerText
            Dim objSockets As New FinacleConnector.Sockets()

            ' Only the request's serialized InnerXml is sent, and the reply comes back as a
            ' string.
            Dim strResponse As String = objSockets.SocketClient(iPortNumber, strIPAddress, xmlDocFinacleRequest.InnerXml, CInt(strCDCI_Time_Out))

            ' The raw reply is stored under code 6 before it is parsed, so a reply that is not
            ' well-formed XML is still recorded before LoadXml throws.
            objDBUpdate.SaveRequestResponseXML(iRequest_ID, 6, strResponse)
            xmlDocFinacleResponse.LoadXml(strResponse)

            Return xmlDocFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - FinacleSendReceive : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            'log the error and location
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Web-service call for client creation. It posts the request, takes the payload out of the
    ''' SOAP reply, saves it according to the stage and returns it as a new document.
    ''' </summary>
    Private Function FinacleSendReceiveWithStageNameClientCreation(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal iRequest_ID As Integer, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal stagename As Integer, ByVal requestxmltype As Integer) As Xml.XmlDocument

        Dim xmlDocFinacleResponse As New Xml.XmlDocument()
        Dim objDBUpdate As New CommonLib.clsDBUpdate()
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("start- FinacleSendReceiveWithStageNameClientCreation : ", "start", 0, "", "", "", "")
            ' The endpoint is the first webserviceURL element. A missing element throws before any
            ' request is made.
            Dim strUrl As String = xmlFinacleDefaultParam.GetElementsByTagName("webserviceURL")(0).InnerText
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("start- FinacleSendReceiveWithStageNameClientCreation url: ", "url" & strUrl, 0, "", "", "", "")
            ' An empty action makes ServiceCall build the request with CreateWebRequest instead of
            ' CreateSoapRequest.
            xmlDocFinacleResponse = ServiceCall(strUrl, xmlDocFinacleRequest.InnerXml, "")
            Dim strResponse As String = xmlDocFinacleResponse.InnerXml

            CommonLib.clsWriteErrorLog.WriteLogFilethrd("FinacleSendReceiveWithStageNameClientCreation repsonse: ", "strResponse" & strResponse, 0, "", "", "", "")
            If Not xmlDocFinacleResponse.GetElementsByTagName("executeServiceReturn") Is Nothing Then
                Dim objList As Xml.XmlNodeList
                objList = xmlDocFinacleResponse.GetElementsByTagName("executeServiceReturn")
                ' ServiceCall has already turned escaped markup into real elements, so the
                ' InnerXml of executeServiceReturn is the payload document itself. If there is no
                ' such element, the whole reply is kept.
                If objList.Count > 0 Then
                    strResponse = objList(0).InnerXml
                End If
            End If
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("FinacleSendReceiveWithStageNameClientCreation after format: ", "strResponse" & strResponse, 0, "", "", "", "")

            ' Stage 1 saves under code 3 and stage 2 under the caller's requestxmltype. Any other
            ' stage saves nothing but still parses and returns the reply.
            Select Case stagename
                Case Stage_Name.ToGetCustID
                    objDBUpdate.SaveRequestResponseXML(iRequest_ID, 3, strResponse)
                Case Stage_Name.CustomerRequestResponse
                    objDBUpdate.SaveRequestResponseXML(iRequest_ID, requestxmltype, strResponse)
            End Select
            ' The saved string is parsed again here. A payload with more than one root element, or
            ' with only text, makes LoadXml throw after the save has already happened.
            xmlDocFinacleResponse.LoadXml(strResponse)
            Return xmlDocFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - FinacleSendReceiveWithStageNameClientCreation : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            'log the error and location
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Client-information version of the web-service call. It is the same as the client-creation
    ''' version except that it adds stage 3.
    ''' </summary>
    Private Function FinacleSendReceiveWithStageName(ByVal xmlDocFinacleRequest As Xml.XmlDocument, ByVal iRequest_ID As Integer, ByVal xmlFinacleDefaultParam As Xml.XmlDocument, ByVal stagename As Integer, ByVal requestxmltype As Integer) As Xml.XmlDocument

        Dim xmlDocFinacleResponse As New Xml.XmlDocument()
        Dim objDBUpdate As New CommonLib.clsDBUpdate()
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("start- FinacleSendReceiveWithStageName : ", "start", 0, "", "", "", "")
            Dim strUrl As String = xmlFinacleDefaultParam.GetElementsByTagName("webserviceURL")(0).InnerText
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("start- FinacleSendReceiveWithStageName url: ", "url" & strUrl, 0, "", "", "", "")
            xmlDocFinacleResponse = ServiceCall(strUrl, xmlDocFinacleRequest.InnerXml, "")
            Dim strResponse As String = xmlDocFinacleResponse.InnerXml

            CommonLib.clsWriteErrorLog.WriteLogFilethrd("FinacleSendReceiveWithStageName repsonse: ", "strResponse" & strResponse, 0, "", "", "", "")
            If Not xmlDocFinacleResponse.GetElementsByTagName("executeServiceReturn") Is Nothing Then
                Dim objList As Xml.XmlNodeList
                objList = xmlDocFinacleResponse.GetElementsByTagName("executeServiceReturn")
                ' Example: the reply "<executeServiceReturn><A>1</A></executeServiceReturn>"
                ' leaves strResponse as "<A>1</A>", which then becomes the returned document.
                If objList.Count > 0 Then
                    strResponse = objList(0).InnerXml
                End If
            End If
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("FinacleSendReceiveWithStageName after format: ", "strResponse" & strResponse, 0, "", "", "", "")

            ' Stages 1 and 3 both save under code 3, and stage 2 under the caller's requestxmltype.
            Select Case stagename
                Case Stage_Name.ToGetCustID
                    objDBUpdate.SaveRequestResponseXML(iRequest_ID, 3, strResponse)
                Case Stage_Name.CustomerRequestResponse
                    objDBUpdate.SaveRequestResponseXML(iRequest_ID, requestxmltype, strResponse)
                Case Stage_Name.CountryCodeForNRI
                    objDBUpdate.SaveRequestResponseXML(iRequest_ID, 3, strResponse)
            End Select
            xmlDocFinacleResponse.LoadXml(strResponse)
            Return xmlDocFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - FinacleSendReceiveWithStageName : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            'log the error and location
            Throw ex
        End Try
    End Function

#Region "Consume webservice"
    ''' <summary>
    ''' Builds a plain XML POST request. ServiceCall uses it when no SOAP action is given, which is
    ''' the case for every caller in this class.
    ''' </summary>
    Public Shared Function CreateWebRequest(url As String) As System.Net.HttpWebRequest

        Dim request As Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(url), Net.HttpWebRequest)

        ' The single-argument Headers.Add splits its text at the colon, so this sends a header
        ' named SOAP with the value Action.
        request.Headers.Add("SOAP:Action")

        ' The charset value is quoted inside the content type, so the header reads
        ' text/xml;charset="utf-8".
        request.ContentType = "text/xml;charset=""utf-8"""

        request.Accept = "text/xml"

        request.Method = "POST"

        Return request

    End Function

    ''' <summary>
    ''' Same request settings as CreateWebRequest, except that it sets a real SOAPAction header to
    ''' the given action.
    ''' </summary>
    Private Shared Function CreateSoapRequest(url As String, action As String) As System.Net.HttpWebRequest
        Dim request As Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(url), Net.HttpWebRequest)

        request.Headers.Add("SOAPAction", action)

        request.ContentType = "text/xml;charset=""utf-8"""

        request.Accept = "text/xml"

        request.Method = "POST"

        Return request

    End Function
    ''' <summary>
    ''' Posts an XML string to a URL and returns the reply as an XmlDocument after turning escaped
    ''' angle brackets back into markup. Any failure is logged and rethrown, so the method returns
    ''' only after a reply has been parsed.
    ''' </summary>
    Public Function ServiceCall(url As String, xml As String, action As String) As System.Xml.XmlDocument
        Dim xd As New System.Xml.XmlDocument
        CommonLib.clsWriteErrorLog.WriteLogFilethrd("Start - ServiceCall : ", "start", 0, " Source : " & "url" & url & "xml " & xml, "", "", "")
        Try
            Dim soapResult As String

            Dim request As Net.HttpWebRequest = Nothing

            ' A non-empty action selects the request that carries a SOAPAction header.
            If action <> "" Then
                request = CreateSoapRequest(url, action)
            Else
                request = CreateWebRequest(url)

            End If
            Dim soapEnvelopeXml As New System.Xml.XmlDocument
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("ServiceCall : ", "start", 0, "ServiceCall br load xml", "", "", "")
            ' The request text is parsed before anything is sent, so malformed XML throws here and
            ' no connection is opened.
            soapEnvelopeXml.LoadXml(xml)
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("ServiceCall br GetRequestStream : ", "ServiceCall br GetRequestStream", 0, "ServiceCall br GetRequestStream", "", "", "")
            ' The request body has to be fully written and the stream closed before the response
            ' is requested.
            Using stream As System.IO.Stream = request.GetRequestStream()

                soapEnvelopeXml.Save(stream)

            End Using
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("ServiceCall after load soapEnvelopeXml", "ServiceCall after load soapEnvelopeXml", 0, "ServiceCall after load soapEnvelopeXml" & soapEnvelopeXml.InnerXml, "", "", "")
            ' The response is started asynchronously, but WaitOne blocks until it completes, so
            ' the method still works as a synchronous call.
            Dim asyncResult = request.BeginGetResponse(Nothing, Nothing)
            asyncResult.AsyncWaitHandle.WaitOne()


            CommonLib.clsWriteErrorLog.WriteLogFilethrd("ServiceCall b4 load soapResult GetResponseStream", "ServiceCall b4 load soapResult GetResponseStream", 0, "ServiceCall b4 load soapResult GetResponseStream", "", "", "")
            ' EndGetResponse throws a WebException for an HTTP error status, and the catch block
            ' logs and rethrows it.
            Using webResponse As System.Net.WebResponse = request.EndGetResponse(asyncResult)

                Using rd As New System.IO.StreamReader(webResponse.GetResponseStream())
                    soapResult = rd.ReadToEnd()
                End Using
            End Using
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("ServiceCall soapResult", "ServiceCall soapResult", 0, "ServiceCall soapResult" & soapResult.Replace("&lt;", "<").Replace("&gt;", ">"), "", "", "")

            ' Only &lt; and &gt; are unescaped. Example: "<r>&lt;A&gt;1&lt;/A&gt;</r>" becomes
            ' "<r><A>1</A></r>", so the embedded payload can be read as elements. Other entities
            ' such as &amp; are left as they are.
            xd.LoadXml(soapResult.Replace("&lt;", "<").Replace("&gt;", ">"))
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Response  ServiceCall", "Response  ServiceCall", 0, "Response  ServiceCall" & xd.InnerXml, "", "", "")

        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - ServiceCall : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            Throw ex
        End Try
        CommonLib.clsWriteErrorLog.WriteLogFilethrd("End ServiceCall", "END ServiceCall", 0, "end ServiceCall", "", "", "")
        ' This point is reached only when parsing succeeded, so xd always holds the parsed reply.
        Return xd
    End Function

#End Region

End Class
