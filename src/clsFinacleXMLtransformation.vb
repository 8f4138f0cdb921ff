' Turns an incoming channel request XML into a host message for the interface number it is given,
' sends it, and maps the host reply into an INT_Response_ document, recording the request's
' progress in the database along the way. RequesXmlTransformation is the single entry point: it
' records the start, loads that interface's default parameters into xmlFinacleDefaultParam, and
' lets a CreateRequest builder fill the shared request document in place. It then hands that
' document to GetResponseFromFinacleByInterfaceName, which calls the connector and a FinacleRespTo
' mapper. Four interface numbers are passed whole to other classes and their result is returned
' unchanged. Builders and mappers read instance fields set earlier in the same call, so concurrent
' calls on one instance would overwrite each other's state.
Imports CommonLib
Imports CommonLib.clsWriteErrorLog
Imports System.Xml
Imports System.Text
Imports System.Data

Public Class clsFinacleXMLtransformation

    Public Enum Interface_Name
        AccountBalance = 3
        AccountBalanceTransfer = 6
        KYCStatusCheck = 73
        FetchInstruction = 74
        ClientInfo = 75
        CheckPanNoByBankAcc = 76
        ClientCreation = 77
        NomineeInfo = 78
        GetClientRiskProfile = 79
        CountryCodeForNRI = 80
        FetchMobileNoforOTP = 81
    End Enum

    Public Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum

    ''' <summary>
    ''' Scratch text for the last stored-procedure call built by GetErrorDescByRespCode or
    ''' GetDefaultParametersXML. Every use overwrites it.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Created at declaration and reassigned to a fresh NewDal by GetErrorDescByRespCode and
    ''' GetDefaultParametersXML. RequesXmlTransformation later reuses whichever instance is current.
    ''' </summary>
    Dim objDal As New CommonLib.NewDal
    ''' <summary>
    ''' Copied from the request id at the start of each RequesXmlTransformation call.
    ''' CreateRequestAccountBalanceXml reads it to build the STAN, so it must be set before that
    ''' builder runs.
    ''' </summary>
    Dim iTxnRefNum As Integer
    ''' <summary>
    ''' Replaced with a new instance at the start of every RequesXmlTransformation call. All status
    ''' updates and request/response saves for that call go through it.
    ''' </summary>
    Dim objclsDBUpdate As New CommonLib.clsDBUpdate
    ''' <summary>
    ''' Holds the default-parameter XML for the interface being processed. The builders read their
    ''' fixed field values from it, and it is handed to the connector as well. It stays unset for
    ''' the delegated interfaces, and it keeps the previous call's document until
    ''' GetDefaultParametersXML overwrites it.
    ''' </summary>
    Dim xmlFinacleDefaultParam As XmlDocument
    '***************************************************************
    '*************        Public Method    *************************
    Public Function RequesXmlTransformation(ByVal xmlDocIntegraRequest As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer, ByVal strPrimaryIdentifierNodes As String) As XmlDocument

        ' Call order matters here. First the start status is recorded. Then, for the five
        ' interfaces handled locally, the defaults are loaded and a builder fills
        ' xmlDocFinacleRequest in place. After that the built request is saved, sent and mapped,
        ' the response is saved, and the completion status and payment status are updated. Any
        ' exception outside the inner payment-status block is logged and rethrown to the caller.
        Try
            ' Each call records its progress through a new instance. The first update below passes
            ' status 2 together with the Request_ProcessTime column name.
            objclsDBUpdate = New CommonLib.clsDBUpdate
            Dim objclsShared As New CommonLib.clsShared
            '========================
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")

            Dim xmlDocFinacleRequest As New XmlDocument
            Dim xmlDocFinacleRes As New XmlDocument
            Dim isInterfaceFound As Boolean = True

            ' This must happen before the builders run, because CreateRequestAccountBalanceXml
            ' pads this value to form the STAN.
            iTxnRefNum = iRequest_Id

            ' In each local branch the defaults are loaded before the builder is called, because
            ' every builder reads xmlFinacleDefaultParam directly and would fail on missing or
            ' stale parameters otherwise.
            Select Case iInterface_Mode
                'CreateRequestDateBlockAccountBalanceXml
                Case Interface_Name.AccountBalance
                    'get default parameters values
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    ' The builders' return values are ignored. They work by appending to, or
                    ' reloading, the xmlDocFinacleRequest object passed in, and that same object
                    ' is what gets saved and sent below.
                    CreateRequestAccountBalanceXml(xmlDocFinacleRequest, xmlDocIntegraRequest, iInterface_Mode)
                Case Interface_Name.AccountBalanceTransfer
                    'get default parameters values
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    ' The request id is passed here as well, because the transfer builder pads it
                    ' into the AuthNum field.
                    CreateRequestAccountBalanceTransferXml(xmlDocFinacleRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)

                Case Interface_Name.CheckPanNoByBankAcc
                    'get default parameters values
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    CreateRequestCheckPanTransferXml(xmlDocFinacleRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
                Case Interface_Name.NomineeInfo
                    'get default parameters values
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    CreateRequestNomineeXml(xmlDocFinacleRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
                Case Interface_Name.FetchMobileNoforOTP
                    'get default parameters values
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)
                    CreateRequestFetchMobileNoXml(xmlDocFinacleRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
                ' The delegated branches below return the other class's result straight away. This
                ' method's request/response saves, completion status update and payment-status
                ' call are therefore skipped for them, and xmlFinacleDefaultParam is not loaded.
                Case Interface_Name.CountryCodeForNRI
                    Dim objclsClientInfoFinacleXMLtransformation As New clsClientInfoFinacleXMLtransformation
                    Return objclsClientInfoFinacleXMLtransformation.RequesXmlTransformation_CountryCodeNRI(xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
                Case Interface_Name.KYCStatusCheck
                    Dim objCVLClasses As New CVLIntegration.clsCVLIntegration
                    ' KYCStatusCheck is the only branch that uses strPrimaryIdentifierNodes. Every
                    ' other path ignores that argument.
                    Return objCVLClasses.RequestXmlTransformation(xmlDocIntegraRequest, strPrimaryIdentifierNodes, iInterface_Mode, iRequest_Id)
                Case Interface_Name.ClientInfo
                    Dim objclsClientInfoFinacleXMLtransformation As New clsClientInfoFinacleXMLtransformation
                    Return objclsClientInfoFinacleXMLtransformation.RequesXmlTransformation(xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
                Case Interface_Name.ClientCreation
                    Dim objclsClientCreationFinacleXMLtransformation As New clsClientCreationFinacleXMLtransformation
                    Return objclsClientCreationFinacleXMLtransformation.RequesXmlTransformation(xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
                ' For an unknown interface number the request document stays empty and is never
                ' saved. Only the error response below is stored.
                Case Else
                    isInterfaceFound = False
            End Select

            ' The built request is saved with XMLType 2 before it is sent. That way the outgoing
            ' message is stored even when the send or the mapping fails.
            If isInterfaceFound Then
                'SaveRequestResponseXML(ByVal Request_ID As Integer, ByVal XMLType As Integer, ByVal XMLText As String)
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlDocFinacleRequest.InnerXml)

                ' This call does not throw on connector failure. It returns an error document
                ' instead, so the response save and status update below still run.
                xmlDocFinacleRes = GetResponseFromFinacleByInterfaceName(xmlDocFinacleRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)

            Else 'generate error start
                ' The custom message is longer than two characters, so GenerateErrorXml uses it as
                ' is and skips the response-code lookup. The root element name gets no interface
                ' suffix because the mode is not one of the mapped ones.
                xmlDocFinacleRes = GenerateErrorXml(iInterface_Mode, "", "You are calling invalid Interface.")
            End If 'generate error end

            '*SaveRequestRsponseXML(ByVal Request_ID As Integer, ByVal XMLType As Integer, ByVal XMLText As String)
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocFinacleRes.InnerXml)

            ' The response is saved with XMLType 1 just above. The request is then marked with
            ' status 3 and the Request_CompleteTime column.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 3, "Request_CompleteTime")

            ' The payment-status procedure runs in its own Try, so any failure in it is only
            ' logged. The mapped response is still returned.
            Try
                Dim strDalQuery = "usp_updatertapaymentstatus @Request_ID=" & iRequest_Id
                ' This uses the objDal field as last assigned, not a new instance.
                objDal.GetTableBySqlQuery(strDalQuery, "tblupdatepaystatus", 0)

            Catch ex As Exception
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - RequesXmlTransformation:corebanking ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            End Try

            Return xmlDocFinacleRes
        Catch ex As Exception
            ' The request's status was already moved to 2 at the start and is not moved further on
            ' this path. The exception is logged and rethrown to the caller.
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - RequesXmlTransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds the balance request as child elements of a new XML root inside xmlDocFinacleRequest.
    ''' Most values come from the default parameters, the account number comes from the request, and
    ''' the STAN is built from iTxnRefNum. On any failure both the exception and the full
    ''' default-parameter XML are logged before rethrowing.
    ''' </summary>
    Private Function CreateRequestAccountBalanceXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument
        '**** Root Element XML
        Dim iCustId_LeftTrim As Integer
        Dim strAccId As String

        Try
            Dim elementRoot As XmlElement = xmlDocFinacleRequest.CreateElement("XML")
            xmlDocFinacleRequest.AppendChild(elementRoot)

            ' If CustIDLeftTrim is missing its text or is not numeric, TryParse leaves 0. The
            ' Substring below then takes nothing, and the account id gets no branch part between
            ' its two space runs.
            Integer.TryParse(xmlFinacleDefaultParam.GetElementsByTagName("CustIDLeftTrim")(0).InnerText, iCustId_LeftTrim)

            ' The STAN is the request id left-padded with zeros to STANLen. For example, id 4521
            ' with STANLen 12 gives 000000004521. PadLeft never truncates, so a longer id is kept
            ' whole.
            Dim strStan As String = iTxnRefNum.ToString.PadLeft(Convert.ToInt16(xmlFinacleDefaultParam.GetElementsByTagName("STANLen")(0).InnerText), "0"c)

            ' AcctId is prefix + spaces + the first CustIDLeftTrim characters of AccountNo +
            ' spaces + the full AccountNo. For example, prefix ABC, space lengths 3 and 2, trim 4
            ' and AccountNo 123456789012 give "ABC   1234  123456789012".
            strAccId = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
            strAccId &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))

            ' An AccountNo shorter than CustIDLeftTrim makes Substring throw. That exception is
            ' logged with the defaults and rethrown.
            strAccId &= xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText.Substring(0, iCustId_LeftTrim)
            strAccId &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
            strAccId &= xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText

            AddXMLNode(xmlDocFinacleRequest, elementRoot, "MessageType", xmlFinacleDefaultParam.GetElementsByTagName("MessageType")(0).InnerText)
            ' CustID in the host message carries the request's AccountNo, not its CustId node.
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "CustID", xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "ProcCode", xmlFinacleDefaultParam.GetElementsByTagName("ProcCode")(0).InnerText)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "TxnAmt", xmlFinacleDefaultParam.GetElementsByTagName("TxnAmt")(0).InnerText)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "STAN", strStan)
            ' Both timestamps are taken separately from the clock, so a request built across
            ' midnight can carry different dates in the two fields.
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "LocalTxnDtTime", Date.Now.ToString("yyyyMMddHHmmss"))
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "CaptureDt", Date.Now.ToString("yyyyMMdd"))


            AddXMLNode(xmlDocFinacleRequest, elementRoot, "FuncCode", xmlFinacleDefaultParam.GetElementsByTagName("FuncCode")(0).InnerText)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "AcqInstIdenCode", xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode")(0).InnerText)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "CurDef", xmlFinacleDefaultParam.GetElementsByTagName("CurDef")(0).InnerText)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "AcctId", strAccId)
            AddXMLNode(xmlDocFinacleRequest, elementRoot, "DeliveryChannelCtrlID", xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID")(0).InnerText)

            Return xmlDocFinacleRequest
        Catch ex As Exception
            ' The second log entry writes the whole default-parameter document, so a missing tag
            ' that caused a NullReferenceException can be identified from the log.
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestAccountBalanceXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestAccountBalanceXml: ", "", "", xmlFinacleDefaultParam.OuterXml, "", "", "")
            Throw ex
        End Try


    End Function
    ''' <summary>
    ''' Builds the fund-transfer request. TxnCode chooses between the MF and MF-AMC layouts, and an
    ''' order lookup by Orderno supplies the bank account codes. The data block is assembled as
    ''' escaped XML text and parsed into the XML root in one step. Each appended field is logged
    ''' with the text built so far.
    ''' </summary>
    Private Function CreateRequestAccountBalanceTransferXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        '**** Root Element XML
        Try
            Dim elementRoot As XmlElement = xmlDocFinacleRequest.CreateElement("XML")
            xmlDocFinacleRequest.AppendChild(elementRoot)
            Dim strTransectionType As String = String.Empty
            Dim lngOrderNo As Long = 0
            ' Orderno must be numeric, because CLng throws on other text. That exception reaches
            ' the outer Catch and is rethrown without being logged here.
            strTransectionType = xmlComeFromIntegra.GetElementsByTagName("TxnCode")(0).InnerText
            lngOrderNo = CLng(xmlComeFromIntegra.GetElementsByTagName("Orderno")(0).InnerText)
            ' A local NewDal is used for the order lookup, leaving the objDal field untouched.
            Dim objDal As New CommonLib.NewDal
            Dim mfquery As String = String.Empty
            Dim response As New DataTable
            Dim strFromAccountNo As String = String.Empty
            Dim strToAccountNo As String = String.Empty
            Dim strAccountCode As String = ""

            ' The order number is concatenated straight into the procedure call. It is safe to do
            ' so only because CLng has already forced it to a number.
            mfquery = "uspgetAMCSchemeDetails " & lngOrderNo
            response = objDal.GetTableBySqlQuery(mfquery, "OrderDetails", 0)

            ' Without order rows (no table or zero rows), the account code is always built from
            ' the request's AccountNo in the MF layout. With rows, TxnCode decides, and any code
            ' other than MF or MF-AMC leaves both the account code and the target account empty.
            If Not response Is Nothing Then
                If response.Rows.Count > 0 Then
                    ' For MF the target account comes from the request and the source from the
                    ' order's ChannelBankAccCode. The account code then follows the same
                    ' prefix/space/first-four/space/full pattern as the balance request.
                    If strTransectionType.ToUpper = "MF" Then
                        strToAccountNo = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                        strFromAccountNo = CStr(response.Rows(0).Item("ChannelBankAccCode"))
                        strAccountCode = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                        strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                        If strToAccountNo <> "" Then
                            ' A non-empty account shorter than four characters makes Substring
                            ' throw. An empty account skips the branch part, leaving the two space
                            ' runs adjacent.
                            strAccountCode &= strToAccountNo.Substring(0, 4)
                        End If
                        strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                        strAccountCode &= strToAccountNo
                    ElseIf strTransectionType.ToUpper = "MF-AMC" Then
                        ' For MF-AMC both accounts come from the order row. The target is
                        ' AmcSchemeBankAccCode, and the account code is built from that value
                        ' rather than from the request.
                        strFromAccountNo = CStr(response.Rows(0).Item("ChannelBankAccCode"))
                        strToAccountNo = CStr(response.Rows(0).Item("AmcSchemeBankAccCode"))
                        ' The MF-AMC layout starts with two extra spaces before the prefix. For
                        ' example, prefix ABC gives "  ABC" followed by the usual space runs and
                        ' account parts.
                        strAccountCode = New String(" "c, 2) & xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                        strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                        If strToAccountNo <> "" Then
                            strAccountCode &= strToAccountNo.Substring(0, 4)
                        End If
                        strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                        strAccountCode &= strToAccountNo
                    End If
                Else

                    ' This fallback and the one for a missing table produce the same MF-style
                    ' account code from the request's AccountNo.
                    strToAccountNo = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                    strAccountCode = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                    strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                    If strToAccountNo <> "" Then
                        strAccountCode &= strToAccountNo.Substring(0, 4)
                    End If
                    strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                    strAccountCode &= strToAccountNo
                End If
            Else
                strToAccountNo = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                strAccountCode = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                If strToAccountNo <> "" Then
                    strAccountCode &= strToAccountNo.Substring(0, 4)
                End If
                strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                strAccountCode &= strToAccountNo
            End If
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strAccountCode, "1", "Step1", "", "", "")
            Dim txnAmount As Double = 0
            ' A missing or non-numeric TxnAmount parses to 0. Positive amounts are scaled by 100,
            ' so 1250.75 becomes 125075. Zero and negative values are sent unscaled.
            Double.TryParse(xmlComeFromIntegra.GetElementsByTagName("TxnAmount")(0).InnerText, txnAmount)
            Dim isAmountPositive As Boolean = (txnAmount > 0)
            If isAmountPositive Then
                txnAmount = txnAmount * 100
            End If

            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strAccountCode, "1", "Step1", "", "", "")
            ' Values from parameters and the request pass through EscapeXmlValue so characters
            ' such as & or < cannot break the parse at the end. Dates, the amount and the padded
            ' id are written raw, since they contain only digits.
            Dim strBlockCollection As New StringBuilder
            Try
                strBlockCollection.Append("<MessageType DEFAULT=""1200"" DT=""numeric"" LSP=""0"" MNL=""4"" MXL=""4"" PL=""4"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("MessageType")(0).InnerText) & "</MessageType>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "2", "Step 2", "", "", "")
                strBlockCollection.Append("<CustID DT=""numeric"" IND=""2"" LSP=""2"" MNL=""12"" MXL=""19"" PL=""19"" PRE=""optional"">" & EscapeXmlValue(strToAccountNo) & "</CustID>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "3", "Step 3", "", "", "")
                ' MF takes ProcCode from the defaults, while MF-AMC always sends 490000. Any other
                ' TxnCode adds no ProcCode element at all.
                If strTransectionType.ToUpper = "MF" Then
                    strBlockCollection.Append("<ProcCode DEFAULT=""480000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("ProcCode")(0).InnerText) & "</ProcCode>")
                ElseIf strTransectionType.ToUpper = "MF-AMC" Then
                    strBlockCollection.Append("<ProcCode DEFAULT=""490000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">490000</ProcCode>")
                End If
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "4", "Step 4", "", "", "")
                ' The amount is written with Double.ToString, so an unscaled fraction such as -3.5
                ' keeps its decimal point.
                strBlockCollection.Append("<TRANAMT DT=""numeric"" IND=""4"" LSP=""0"" MNL=""16"" MXL=""16"" PL=""16"" PRE=""mandatory"">" & txnAmount.ToString() & "</TRANAMT>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "5", "Step 5", "", "", "")
                ' AuthNum is the request id zero-padded to 12 characters. For example, 98765
                ' becomes 000000098765. The transfer mapper later returns the reply's AuthNum as
                ' RefNo.
                strBlockCollection.Append("<AuthNum DT=""alphabetnumericspaces"" IND=""11"" LSP=""0"" MNL=""12"" MXL=""12"" PL=""12"" PRE=""mandatory"">" & iRequest_Id.ToString.PadLeft(12, "0"c) & "</AuthNum>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "6", "Step 6", "", "", "")
                strBlockCollection.Append("<LocalTxnDtTime DT=""numeric"" IND=""12"" LSP=""0"" MNL=""14"" MXL=""14"" PL=""14"" PRE=""mandatory"">" & Date.Now.ToString("yyyyMMddHHmmss") & "</LocalTxnDtTime>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "7", "Step 7", "", "", "")
                strBlockCollection.Append("<CaptureDt DT=""date"" IND=""17"" LSP=""0"" MNL=""8"" MXL=""8"" PL=""8"" PRE=""mandatory"">" & Date.Now.ToString("yyyyMMdd") & "</CaptureDt>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "8", "Step 8", "", "", "")
                strBlockCollection.Append("<FuncCode DT=""numeric"" IND=""24"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("FuncCode")(0).InnerText) & "</FuncCode>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "9", "Step 9", "", "", "")
                strBlockCollection.Append("<AcqInstIdenCode DT=""numeric"" IND=""32"" LSP=""2"" MNL=""1"" MXL=""11"" PL=""6"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode")(0).InnerText) & "</AcqInstIdenCode>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "10", "Step 10", "", "", "")
                strBlockCollection.Append("<INR DT=""alphabet"" IND=""49"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("CurDef")(0).InnerText) & "</INR>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "11", "Step 11", "", "", "")

                ' Both layouts use the same element name but different IND attributes, 102 for MF
                ' and 103 for MF-AMC. Other transaction codes omit the account element.
                If strTransectionType.ToUpper = "MF" Then ' generate account 
                    strBlockCollection.Append("<AccNum DT=""alphabetnumericspaces"" IND=""102"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" & EscapeXmlValue(strAccountCode) & "</AccNum>")
                ElseIf strTransectionType.ToUpper = "MF-AMC" Then 'generate another account
                    strBlockCollection.Append("<AccNum DT=""alphabetnumericspaces"" IND=""103"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" & EscapeXmlValue(strAccountCode) & "</AccNum>")
                End If
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "12", "Step 12", "", "", "")
                strBlockCollection.Append("<DeliveryChannelCtrlID DT=""alphabetnumericspecial"" IND=""123"" LSP=""3"" MNL=""1"" MXL=""999"" PL=""3"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID")(0).InnerText) & "</DeliveryChannelCtrlID>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "13", "Step 13", "", "", "")

                ' The request must contain a Narration node, or the indexer returns Nothing and
                ' building fails at this step.
                strBlockCollection.Append("<AddnDataPvt125 MXL=""999"" MNL=""1"" DT=""alphabetnumericspecialspaces"" PL=""720"" LSP=""3"" IND=""125"" PRE=""optional"">" & EscapeXmlValue(xmlComeFromIntegra.GetElementsByTagName("Narration")(0).InnerText) & "</AddnDataPvt125>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "14", "Step 14", "", "", "")
                ' Assigning InnerXml parses the whole accumulated text at once. A malformed
                ' fragment fails here, and the partial text is logged by the Catch below.
                elementRoot.InnerXml = strBlockCollection.ToString
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strBlockCollection.ToString(), "15", "Step 15", "", "", "")
            Catch ex As Exception
                ' The text built so far is logged so the last successful step can be seen.
                clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestDataBlockAccountBalanceTransferXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, strBlockCollection.ToString(), "", "")
                Throw ex
            End Try
            Return xmlDocFinacleRequest
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds the PAN lookup request from the request's BankAccountNo and the default parameters.
    ''' The fixed field values, including STAN, are taken from the defaults. The account number is
    ''' used twice: in AcctId and inside the PvtDataField125 template.
    ''' </summary>
    Private Function CreateRequestCheckPanTransferXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument

        ' The root is appended and all defaults are read before the Try. A missing tag in that
        ' part throws straight to the caller without the logging done below.
        Dim elementRoot As XmlElement = xmlDocFinacleRequest.CreateElement("XML")

        Dim strBankAccountNo As String = String.Empty
        Dim strAccountCode As String = ""

        xmlDocFinacleRequest.AppendChild(elementRoot)
        strBankAccountNo = xmlComeFromIntegra.GetElementsByTagName("BankAccountNo")(0).InnerText

        strAccountCode = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
        strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
        ' As in the transfer builder, the first four characters of a non-empty account form the
        ' branch part, and a shorter non-empty account makes Substring throw.
        If strBankAccountNo <> "" Then
            strAccountCode &= strBankAccountNo.Substring(0, 4)
        End If
        strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
        strAccountCode &= strBankAccountNo


        ' Every case-sensitive occurrence of "ac" in the template is replaced by the account
        ' number. For example, a template "X|ac|" with account 1234 yields "X|1234|".
        Dim strPvtDataField125 As String = xmlFinacleDefaultParam.GetElementsByTagName("PvtDataField125")(0).InnerText.Replace("ac", strBankAccountNo)

        Dim strCheckPanRespXML As New StringBuilder

        Try
            ' The attribute values on each element are literals. Only the element text comes from
            ' parameters and is escaped.
            strCheckPanRespXML.Append("<MessageType MXL=""4"" MNL=""4"" PL="""" DT=""numeric"" LSP=""0"" PRE=""mandatory"" DEFAULT=""1200"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("MessageType")(0).InnerText) & "</MessageType>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "2", "Step 2", "", "", "")
            strCheckPanRespXML.Append("<ProcCode MXL=""6"" MNL=""6"" PL="""" DT=""numeric"" LSP=""0"" IND=""3"" PRE=""mandatory"" DEFAULT=""970000"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("ProcCode")(0).InnerText) & "</ProcCode>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "3", "Step 3", "", "", "")
            strCheckPanRespXML.Append("<TxnAmt MXL=""16"" MNL=""16"" DT=""numeric"" PL="""" LSP=""0"" IND=""4"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("TxnAmt")(0).InnerText) & "</TxnAmt>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "4", "Step 4", "", "", "")
            ' STAN here is whatever text the STAN default parameter holds, unlike the balance
            ' request's padded request id.
            strCheckPanRespXML.Append("<STAN MXL=""12"" MNL=""12"" DT=""numeric"" PL="""" LSP=""0"" IND=""11"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("STAN")(0).InnerText) & "</STAN>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "5", "Step 5", "", "", "")
            strCheckPanRespXML.Append("<LocalTxnDtTime MXL=""14"" MNL=""14"" DT=""numeric"" PL="""" LSP=""0"" IND=""12"" PRE=""mandatory"">" & Date.Now.ToString("yyyyMMddHHmmss") & "</LocalTxnDtTime>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "6", "Step 6", "", "", "")
            strCheckPanRespXML.Append("<CaptureDt MXL=""8"" MNL=""8"" DT=""numeric"" PL="""" LSP=""0"" IND=""17"" PRE=""mandatory"">" & Date.Now.ToString("yyyyMMdd") & "</CaptureDt>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "7", "Step 7", "", "", "")
            strCheckPanRespXML.Append("<FuncCode MXL=""3"" MNL=""3"" DT=""numeric"" PL="""" LSP=""0"" IND=""24"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("FuncCode")(0).InnerText) & "</FuncCode>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "8", "Step 8", "", "", "")
            strCheckPanRespXML.Append("<AcqInstIdenCode MXL=""11"" MNL=""1"" DT=""numeric"" PL="""" LSP=""2"" IND=""32"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode")(0).InnerText) & "</AcqInstIdenCode>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "9", "Step 9", "", "", "")
            strCheckPanRespXML.Append("<Identification1 MXL=""28"" MNL=""1"" DT=""alphabet"" PL="""" LSP=""2"" IND=""34"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification1")(0).InnerText) & "</Identification1>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "10", "Step 10", "", "", "")
            strCheckPanRespXML.Append("<Identification2 MXL=""16"" MNL=""16"" DT=""alphabet"" PL="""" LSP=""0"" IND=""41"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification2")(0).InnerText) & "</Identification2>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "11", "Step 11", "", "", "")
            strCheckPanRespXML.Append("<Identification3 MXL=""15"" MNL=""15"" DT=""alphabet"" PL="""" LSP=""0"" IND=""42"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification3")(0).InnerText) & "</Identification3>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "12", "Step 12", "", "", "")
            strCheckPanRespXML.Append("<Currency MXL=""3"" MNL=""3"" DT=""alphabet"" PL="""" LSP=""0"" IND=""49"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Currency")(0).InnerText) & "</Currency>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "13", "Step 13", "", "", "")
            ' AcctId uses the composed account code built before the Try.
            strCheckPanRespXML.Append("<AcctId MXL=""38"" MNL=""1"" DT=""alphabetnumericspecialspaces"" PL="""" LSP=""2"" IND=""102"" PRE=""mandatory"">" & EscapeXmlValue(strAccountCode) & "</AcctId>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "14", "Step 14", "", "", "")
            strCheckPanRespXML.Append("<DeliveryChannelCtrlID MXL=""3"" MNL=""1"" DT=""alphabet"" PL="""" LSP=""3"" IND=""123"" PRE=""mandatory"">" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID")(0).InnerText) & "</DeliveryChannelCtrlID>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "15", "Step 15", "", "", "")
            strCheckPanRespXML.Append("<PvtDataField125 MXL=""999"" MNL=""1"" DT=""alphabetnumericspaces"" PL="""" LSP=""3"" IND=""125"" PRE=""mandatory"">" & EscapeXmlValue(strPvtDataField125) & "</PvtDataField125>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestGetPanTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "16", "Step 16", "", "", "")
            ' The whole string is parsed into the root at once. Failures are logged together with
            ' the text built so far, then rethrown.
            elementRoot.InnerXml = strCheckPanRespXML.ToString
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strCheckPanRespXML.ToString(), "15", "Step 15", "", "", "")
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestDataBlockAccountBalanceTransferXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, strCheckPanRespXML.ToString(), "", "")
            Throw ex
        End Try
        Return xmlDocFinacleRequest

    End Function

    ''' <summary>
    ''' Appends a 24-hour timestamp from year down to second to the given text. For example, "42"
    ''' becomes "42" followed by 14 digits.
    ''' </summary>
    Function generateID(ByVal number As String) As String

        Return number + System.DateTime.Now.ToString("yyyyMMddHHmmss")

    End Function


    ''' <summary>
    ''' Builds the nominee request as one XML string and loads it into the caller's document. Fixed
    ''' fields come from the defaults by InnerXml, and the bank account from the request appears in
    ''' both AcctId and PvtDataField125.
    ''' </summary>
    Private Function CreateRequestNomineeXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument


        Try
            Dim strNomineeSchceme As New StringBuilder

            ' The root element is written into the string itself. LoadXml below then replaces the
            ' whole content of xmlDocFinacleRequest.
            strNomineeSchceme.Append("<XML>")

            strNomineeSchceme.Append("<MessageType MXL='4' MNL='4' PL='' DT='numeric' LSP='0' PRE='mandatory' DEFAULT='1200'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("MessageType").Item(0).InnerXml) & "</MessageType>")
            strNomineeSchceme.Append("<ProcCode MXL='6' MNL='6' PL='' DT='numeric' LSP='0' IND='3' PRE='mandatory' DEFAULT='970000'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("ProcCode").Item(0).InnerXml) & "</ProcCode>")
            strNomineeSchceme.Append("<TxnAmt MXL='16' MNL='16' DT='numeric' PL='' LSP='0' IND='4' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("TxnAmt").Item(0).InnerXml) & "</TxnAmt>")
            ' As in the balance request, the STAN is the request id left-padded with zeros to STANLen.
            strNomineeSchceme.Append(" <STAN MXL='12' MNL='12' DT='numeric' PL='' LSP='0' IND='11' PRE='mandatory'>" & iRequest_Id.ToString.PadLeft(CInt(xmlFinacleDefaultParam.GetElementsByTagName("STANLen").Item(0).InnerXml), "0"c) & "</STAN>")
            strNomineeSchceme.Append("<LocalTxnDtTime MXL='14' MNL='14' DT='numeric' PL='' LSP='0' IND='12' PRE='mandatory'>" & Date.Now.ToString("yyyyMMddHHmmss") & "</LocalTxnDtTime>")
            strNomineeSchceme.Append(" <CaptureDt MXL='8' MNL='8' DT='numeric' PL='' LSP='0' IND='17' PRE='mandatory'>" & Date.Now.ToString("yyyyMMdd") & "</CaptureDt>")
            strNomineeSchceme.Append(" <FuncCode MXL='3' MNL='3' DT='numeric' PL='' LSP='0' IND='24' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("FuncCode").Item(0).InnerXml) & "</FuncCode>")
            strNomineeSchceme.Append(" <AcqInstIdenCode MXL='11' MNL='1' DT='numeric' PL='' LSP='2' IND='32' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode").Item(0).InnerXml) & "</AcqInstIdenCode>")
            strNomineeSchceme.Append(" <Identification1 MXL='28' MNL='1' DT='alphabet' PL='' LSP='2' IND='34' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification1").Item(0).InnerXml) & "</Identification1>")
            strNomineeSchceme.Append(" <Identification2 MXL='16' MNL='16' DT='alphabet' PL='' LSP='0' IND='41' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification2").Item(0).InnerXml) & "</Identification2>")
            strNomineeSchceme.Append("<Identification3 MXL='15' MNL='15' DT='alphabet' PL='' LSP='0' IND='42' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification3").Item(0).InnerXml) & "</Identification3>")
            strNomineeSchceme.Append(" <Currency MXL='3' MNL='3' DT='alphabet' PL='' LSP='0' IND='49' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("CurDef").Item(0).InnerXml) & "</Currency>")
            ' AcctId here is a fixed literal followed by the request's BankAccountNo. The
            ' AcctIdPrefix and space-length parameters are not used.
            strNomineeSchceme.Append(" <AcctId MXL='38' MNL='1' DT='alphabetnumericspecialspaces' PL='' LSP='2' IND='102' PRE='mandatory'>ICI        0001    " & EscapeXmlValue(xmlComeFromIntegra.GetElementsByTagName("BankAccountNo").Item(0).InnerXml) & "</AcctId>")
            strNomineeSchceme.Append(" <DeliveryChannelCtrlID MXL='3' MNL='1' DT='alphabet' PL='' LSP='3' IND='123' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID").Item(0).InnerXml) & "</DeliveryChannelCtrlID>")
            ' The account number is escaped and placed between the fixed leading segment and a
            ' trailing pipe.
            strNomineeSchceme.Append(" <PvtDataField125 MXL='999' MNL='1' DT='alphabetnumericspaces' PL='' LSP='3' IND='125' PRE='mandatory'>88|IE|" & EscapeXmlValue(xmlComeFromIntegra.GetElementsByTagName("BankAccountNo").Item(0).InnerXml) & "|</PvtDataField125>")
            strNomineeSchceme.Append("</XML>")

            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestNomineeXml: ", "StackTrace : " & strNomineeSchceme.ToString(), "15", "Step 15", "", "", "")
            ' LoadXml fills the caller's document object, which is why the caller can ignore the
            ' return value.
            xmlDocFinacleRequest.LoadXml(strNomineeSchceme.ToString)

        Catch ex As Exception
            Throw ex
        End Try

        Return xmlDocFinacleRequest

    End Function


    ''' <summary>
    ''' Builds the OTP mobile-number request as one XML string, in the same form as the nominee
    ''' request. AcctId uses the composed account code from the defaults, and a different fixed
    ''' segment leads PvtDataField125. Failures log the exception and the full defaults, then
    ''' rethrow.
    ''' </summary>
    Private Function CreateRequestFetchMobileNoXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Dim strBankAccountNo As String = String.Empty
        Dim strAccountCode As String = ""

        Try
            ' A missing BankAccountNo node throws here. That exception is caught, logged with the
            ' defaults and rethrown.
            strBankAccountNo = xmlComeFromIntegra.GetElementsByTagName("BankAccountNo")(0).InnerText

            strAccountCode = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
            strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
            If strBankAccountNo <> "" Then
                strAccountCode &= strBankAccountNo.Substring(0, 4)
            End If
            strAccountCode &= New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
            strAccountCode &= strBankAccountNo

            Dim strFetchMobileNo As New StringBuilder

            ' Leading spaces before some elements are whitespace between elements, which LoadXml
            ' accepts.
            strFetchMobileNo.Append("<XML>")
            strFetchMobileNo.Append("<MessageType MXL='4' MNL='4' PL='' DT='numeric' LSP='0' PRE='mandatory' DEFAULT='1200'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("MessageType").Item(0).InnerXml) & "</MessageType>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "1", "Step 1", "", "", "")
            strFetchMobileNo.Append("<ProcCode MXL='6' MNL='6' PL='' DT='numeric' LSP='0' IND='3' PRE='mandatory' DEFAULT='970000'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("ProcCode").Item(0).InnerXml) & "</ProcCode>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "2", "Step 2", "", "", "")
            strFetchMobileNo.Append("<TxnAmt MXL='16' MNL='16' DT='numeric' PL='' LSP='0' IND='4' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("TxnAmt").Item(0).InnerXml) & "</TxnAmt>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "3", "Step 3", "", "", "")
            strFetchMobileNo.Append(" <STAN MXL='12' MNL='12' DT='numeric' PL='' LSP='0' IND='11' PRE='mandatory'>" & iRequest_Id.ToString.PadLeft(CInt(xmlFinacleDefaultParam.GetElementsByTagName("STANLen").Item(0).InnerXml), "0"c) & "</STAN>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "4", "Step 4", "", "", "")
            ' yyyyMMddHHmmss gives the 14 characters that the element's MNL and MXL attributes
            ' declare.
            strFetchMobileNo.Append("<LocalTxnDtTime MXL='14' MNL='14' DT='numeric' PL='' LSP='0' IND='12' PRE='mandatory'>" & Date.Now.ToString("yyyyMMddHHmmss") & "</LocalTxnDtTime>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "5", "Step 5", "", "", "")
            strFetchMobileNo.Append(" <CaptureDt MXL='8' MNL='8' DT='numeric' PL='' LSP='0' IND='17' PRE='mandatory'>" & Date.Now.ToString("yyyyMMdd") & "</CaptureDt>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "6", "Step 6", "", "", "")
            strFetchMobileNo.Append(" <FuncCode MXL='3' MNL='3' DT='numeric' PL='' LSP='0' IND='24' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("FuncCode").Item(0).InnerXml) & "</FuncCode>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "7", "Step 7", "", "", "")
            strFetchMobileNo.Append(" <AcqInstIdenCode MXL='11' MNL='1' DT='numeric' PL='' LSP='2' IND='32' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode").Item(0).InnerXml) & "</AcqInstIdenCode>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "8", "Step 8", "", "", "")
            strFetchMobileNo.Append(" <Identification1 MXL='28' MNL='1' DT='alphabet' PL='' LSP='2' IND='34' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification1").Item(0).InnerXml) & "</Identification1>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "9", "Step 9", "", "", "")
            strFetchMobileNo.Append(" <Identification2 MXL='16' MNL='16' DT='alphabet' PL='' LSP='0' IND='41' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification2").Item(0).InnerXml) & "</Identification2>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "10", "Step 10", "", "", "")
            strFetchMobileNo.Append("<Identification3 MXL='15' MNL='15' DT='alphabet' PL='' LSP='0' IND='42' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("Identification3").Item(0).InnerXml) & "</Identification3>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "11", "Step 11", "", "", "")
            strFetchMobileNo.Append(" <Currency MXL='3' MNL='3' DT='alphabet' PL='' LSP='0' IND='49' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("CurDef").Item(0).InnerXml) & "</Currency>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "12", "Step 12", "", "", "")
            strFetchMobileNo.Append(" <AcctId MXL='38' MNL='1' DT='alphabetnumericspecialspaces' PL='' LSP='2' IND='102' PRE='mandatory'>" & EscapeXmlValue(strAccountCode) & "</AcctId>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "13", "Step 13", "", "", "")
            strFetchMobileNo.Append(" <DeliveryChannelCtrlID MXL='3' MNL='1' DT='alphabet' PL='' LSP='3' IND='123' PRE='mandatory'>" & EscapeXmlValue(xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID").Item(0).InnerXml) & "</DeliveryChannelCtrlID>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "14", "Step 14", "", "", "")
            ' The account number goes between the fixed leading segment and a trailing pipe.
            strFetchMobileNo.Append(" <PvtDataField125 MXL='999' MNL='1' DT='alphabetnumericspaces' PL='' LSP='3' IND='125' PRE='mandatory'>88|RI|" & EscapeXmlValue(xmlComeFromIntegra.GetElementsByTagName("BankAccountNo").Item(0).InnerXml) & "|</PvtDataField125>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "15", "Step 15", "", "", "")
            strFetchMobileNo.Append("</XML>")
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestFetchMobileNoXml: ", "StackTrace : " & strFetchMobileNo.ToString(), "16", "Step 16", "", "", "")
            ' LoadXml replaces the caller document's content, so the object the caller already
            ' holds becomes the request.
            xmlDocFinacleRequest.LoadXml(strFetchMobileNo.ToString)

        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestFetchMobileNoXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestFetchMobileNoXml: ", "", "", xmlFinacleDefaultParam.OuterXml, "", "", "")
            Throw ex
        End Try

        Return xmlDocFinacleRequest
    End Function
    ''' <summary>
    ''' Sends the built request through clsFinacleConnector, together with the original request, the
    ''' defaults and the ids. It then picks the mapper for the interface. Any exception thrown here,
    ''' whether from the connector or a mapper, is turned into a communication-failed error document
    ''' instead of being rethrown.
    ''' </summary>
    Private Function GetResponseFromFinacleByInterfaceName(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocFinacleRes As New XmlDocument
        Dim xmlDocIntegraRes As New XmlDocument
        Dim objclsFinacleConnector As New clsFinacleConnector

        Try
            ' Only the five locally built interfaces reach this method. Any other mode would
            ' return the empty document created above.
            Select Case iInterface_Mode
                Case Interface_Name.AccountBalance
                    xmlDocFinacleRes = objclsFinacleConnector.GetFinacleResponse(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraRes = FinacleRespToIntegraResAccountBalance(xmlDocFinacleRes, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.AccountBalanceTransfer
                    xmlDocFinacleRes = objclsFinacleConnector.GetFinacleResponse(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraRes = FinacleRespToIntegraResAccountBalanceTransfer(xmlDocFinacleRes, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.CheckPanNoByBankAcc
                    xmlDocFinacleRes = objclsFinacleConnector.GetFinacleResponse(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraRes = FinacleRespToIntegraResCheckPan(xmlDocFinacleRes, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.NomineeInfo
                    xmlDocFinacleRes = objclsFinacleConnector.GetFinacleResponse(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id)
                    ' Nominee and OTP replies are returned as the host sent them, with no
                    ' INT_Response_ wrapping.
                    xmlDocIntegraRes = xmlDocFinacleRes

                Case Interface_Name.FetchMobileNoforOTP
                    xmlDocFinacleRes = objclsFinacleConnector.GetFinacleResponse(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraRes = xmlDocFinacleRes

            End Select
            Return xmlDocIntegraRes
        Catch ex As Exception
            ' The error code comes from a shared parameter. GenerateErrorXml adds the fixed prefix
            ' only when this code equals COMMUNICATIONFAILED, case-insensitively.
            Dim ErrorRespCode As String = CommonLib.clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
    End Function


    'FinacleRespToIntegraResAccountBalance
    Private Function FinacleRespToIntegraResAccountBalance(ByVal xmlDocFinacleResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument

        'Response XML Related Variables
        Dim xmlDocIntegraResponse As New XmlDocument
        ' Maps a balance reply into Header/ExtendedData and Data elements. On success it returns
        ' Status S, the error description, the ids from the request, the currency and a free
        ' balance combining the two host balances. On failure it returns Status F with the
        ' description. Any exception, including a missing reply tag, yields the XML-transformation
        ' error document instead.
        Dim strxmlRootNodeName_IntegraRequest As String
        Dim elementRoot As XmlElement
        Dim iStatus As Char
        Dim mandatoryNodeList As XmlNodeList
        Dim strErrorDescriptionText As String = ""

        Try
            ' The root name depends only on the interface number. For balance it is
            ' INT_Response_GetAccountBalance.
            strxmlRootNodeName_IntegraRequest = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)

            elementRoot = xmlDocIntegraResponse.CreateElement(strxmlRootNodeName_IntegraRequest)
            xmlDocIntegraResponse.AppendChild(elementRoot)

            ' The Header receives a single ExtendedData element set to No, while Data receives the
            ' status fields.
            Dim elementRootHeader As XmlElement = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Header", "")
            Dim elementRootData As XmlElement

            AddXMLNode(xmlDocIntegraResponse, elementRootHeader, "ExtendedData", "No")
            elementRootData = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Data", "")


            ' The description is looked up for the reply's first ActCode whenever one exists, so a
            ' success also carries the text stored for that code.
            mandatoryNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
            If mandatoryNodeList.Count > 0 Then
                strErrorDescriptionText = GetErrorDescByRespCode(mandatoryNodeList.Item(0).InnerXml)
            End If

            ' S only when the first ActCode, trimmed, is exactly 000. A missing ActCode counts as
            ' failure.
            iStatus = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)

            If iStatus = "S" Then

                Dim strCustId As String
                Dim strAccountNo As String
                Dim strAccountCurrency As String
                Dim strAvailableBalance As String
                Dim strFFDBalance As String
                Dim strAccountUsable As String

                ' The request must contain a CustId node as well as AccountNo, or this step throws
                ' and the transformation error is returned.
                strCustId = xmlComeFromIntegra.GetElementsByTagName("CustId").Item(0).InnerText
                strAccountNo = xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText
                strAccountCurrency = xmlDocFinacleResponse.GetElementsByTagName("Currency").Item(0).InnerText
                ' Both balances are read as signed text. The reply must contain Currency,
                ' AvailableBalance and FFDBalance.
                strAvailableBalance = xmlDocFinacleResponse.GetElementsByTagName("AvailableBalance").Item(0).InnerText
                strFFDBalance = xmlDocFinacleResponse.GetElementsByTagName("FFDBalance").Item(0).InnerText


                ' On a successful reply AccountUsable is always Y. No field of the reply is
                ' checked for it.
                strAccountUsable = "Y"

                ' Plus signs are stripped and the two balances are added as doubles. For example,
                ' "+000000012345" and "+000000000500" sum to 12845.
                Dim avbl As String = strAvailableBalance.Replace("+", "")
                Dim ftBaln As String = strFFDBalance.Replace("+", "")
                Dim strFreeBalance As String = CStr(Convert.ToDouble(avbl) + Convert.ToDouble(ftBaln))
                ' A decimal point is inserted two characters from the end, so 12845 becomes
                ' "128.45" and -1234 becomes "-12.34". A sum between -99 and 99 is too short, so
                ' Insert throws and the transformation error is returned.
                strFreeBalance = strFreeBalance.Insert((strFreeBalance.Trim.Length - 2), ".")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "S")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText.Trim())
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "CustID", strCustId.Trim())
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "AccountNo", strAccountNo.Trim())
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Currency", strAccountCurrency.Trim())
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "FreeBalance", strFreeBalance)
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "AccountUsable", strAccountUsable.Trim())

            Else
                ' On failure the description is written untrimmed, unlike the success branch.
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText)
            End If

        Catch ex As Exception
            Dim ErrorRespCode As String = CommonLib.clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try

        Return xmlDocIntegraResponse
    End Function
    Private Function FinacleRespToIntegraResAccountBalanceTransfer(ByVal xmlDocFinacleResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument

        'Response XML Related Variables
        Dim xmlDocIntegraResponse As New XmlDocument
        ' Maps a transfer reply with the same envelope and status rule as the balance mapper. On
        ' success it adds the reply's AuthNum as RefNo. A successful reply without AuthNum
        ' produces the transformation error instead.
        Dim strxmlRootNodeName_IntegraRequest As String
        Dim elementRoot As XmlElement
        Dim iStatus As Char
        Dim mandatoryNodeList As XmlNodeList
        Dim strErrorDescriptionText As String = ""

        Try
            strxmlRootNodeName_IntegraRequest = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)

            elementRoot = xmlDocIntegraResponse.CreateElement(strxmlRootNodeName_IntegraRequest)
            xmlDocIntegraResponse.AppendChild(elementRoot)

            Dim elementRootHeader As XmlElement = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Header", "")
            Dim elementRootData As XmlElement

            AddXMLNode(xmlDocIntegraResponse, elementRootHeader, "ExtendedData", "No")
            elementRootData = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Data", "")


            mandatoryNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
            If mandatoryNodeList.Count > 0 Then
                strErrorDescriptionText = GetErrorDescByRespCode(mandatoryNodeList.Item(0).InnerXml)
            End If

            iStatus = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)

            If iStatus = "S" Then

                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "S")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText.Trim())
                ' AuthNum echoes the 12-digit value built from the request id, so RefNo can be
                ' traced back to the request.
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "RefNo", xmlDocFinacleResponse.GetElementsByTagName("AuthNum").Item(0).InnerText)
            Else
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText)
            End If


        Catch ex As Exception
            Dim ErrorRespCode As String = CommonLib.clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try

        Return xmlDocIntegraResponse
    End Function

    Private Function FinacleRespToIntegraResCheckPan(ByVal xmlDocFinacleResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument

        'Response XML Related Variables
        Dim xmlDocIntegraResponse As New XmlDocument
        ' Maps a PAN lookup reply with the same envelope and status rule as the other mappers. On
        ' success it adds a PanNo element.
        Dim strxmlRootNodeName_IntegraRequest As String
        Dim elementRoot As XmlElement
        Dim iStatus As Char
        Dim mandatoryNodeList As XmlNodeList
        Dim strErrorDescriptionText As String = ""

        Try
            strxmlRootNodeName_IntegraRequest = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)

            elementRoot = xmlDocIntegraResponse.CreateElement(strxmlRootNodeName_IntegraRequest)
            xmlDocIntegraResponse.AppendChild(elementRoot)

            Dim elementRootHeader As XmlElement = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Header", "")
            Dim elementRootData As XmlElement

            AddXMLNode(xmlDocIntegraResponse, elementRootHeader, "ExtendedData", "No")
            elementRootData = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Data", "")


            mandatoryNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
            If mandatoryNodeList.Count > 0 Then
                strErrorDescriptionText = GetErrorDescByRespCode(mandatoryNodeList.Item(0).InnerXml)
            End If

            iStatus = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)

            If iStatus = "S" Then

                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "S")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText.Trim())
                ' PanNo takes the text of the reply's PanNo element.
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "PanNo", xmlDocFinacleResponse.GetElementsByTagName("PanNo").Item(0).InnerText)
            Else
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
                AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText)
            End If


        Catch ex As Exception
            Dim ErrorRespCode As String = CommonLib.clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try

        Return xmlDocIntegraResponse
    End Function
    ''' <summary>
    ''' Builds a failure document with Status F and a description. A custom message longer than two
    ''' characters is used as is. Otherwise the description comes from the response-code lookup,
    ''' with a fixed prefix for COMMUNICATIONFAILED.
    ''' </summary>
    Private Function GenerateErrorXml(ByVal iInterface_Mode As Integer, ByVal ErrorRespCode As String, Optional strCustomErrorMsg As String = "") As XmlDocument
        Dim elementRoot As XmlElement
        Dim elementRootData As XmlElement
        Dim xmlDocIntegraResponse As New XmlDocument
        Dim strxmlRootNodeName_IntegraRequest As String

        Dim strErrorDescriptionText As String

        strxmlRootNodeName_IntegraRequest = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)

        elementRoot = xmlDocIntegraResponse.CreateElement(strxmlRootNodeName_IntegraRequest)
        xmlDocIntegraResponse.AppendChild(elementRoot)

        ' Unlike the mappers, the error Header gets no ExtendedData child.
        Dim elementRootHeader As XmlElement = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Header", "")
        elementRootData = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Data", "")

        strErrorDescriptionText = ""

        ' A message of two characters or fewer, including the empty default, falls back to the
        ' database lookup of ErrorRespCode.
        If strCustomErrorMsg.Length > 2 Then
            strErrorDescriptionText = strCustomErrorMsg
        Else
            strErrorDescriptionText = GetErrorDescByRespCode(ErrorRespCode)
            If ErrorRespCode.ToUpper = "COMMUNICATIONFAILED" Then
                strErrorDescriptionText = "Finacle " & strErrorDescriptionText
            End If
        End If

        AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
        AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", strErrorDescriptionText)
        Return xmlDocIntegraResponse
    End Function
    ''' <summary>
    ''' The result starts as F and becomes S only when the first ActCode, trimmed, equals 000. Any
    ''' other code, or no ActCode at all, returns F.
    ''' </summary>
    Private Function GetStatusFinacleResponse(ByVal iInterface_Mode As Integer, ByVal xmlDocFinacleResponse As XmlDocument) As Char
        GetStatusFinacleResponse = "F"c
        Dim mandatoryNodeList As XmlNodeList

        mandatoryNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
        If mandatoryNodeList.Count > 0 Then
            If mandatoryNodeList.Item(0).InnerText.Trim = "000" Then
                GetStatusFinacleResponse = "S"c
            End If
        End If


    End Function
    ''' <summary>
    ''' Prefixes the path with the local name of the document's first child. For example, first
    ''' child Request and path "/Data/AccountNo" give "Request/Data/AccountNo". If no node matches,
    ''' SelectSingleNode returns Nothing and reading InnerXml throws.
    ''' </summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDocfromIntegra As XmlDocument, ByVal strNodePath As String) As String
        strNodePath = xmlDocfromIntegra.FirstChild.LocalName & strNodePath

        Dim xmlSingleNode As XmlNode = xmlDocfromIntegra.SelectSingleNode(strNodePath)

        Return xmlSingleNode.InnerXml
    End Function
    ''' <summary>
    ''' Creates the element and a text node, appends the element to the parent and returns it, so
    ''' callers can add children under it. An empty text still adds an empty text node.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        Dim newElement As XmlElement = xmlDoc.CreateElement(strNode)
        Dim newElementText As XmlText = xmlDoc.CreateTextNode(strNodeText)

        'Append the node.
        parentNode.AppendChild(newElement)
        newElement.AppendChild(newElementText)
        Return newElement
    End Function
    ''' <summary>
    ''' Same as above but without a text node, for container elements.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String) As XmlElement
        Dim newElement As XmlElement = xmlDoc.CreateElement(strNode)

        'Append the node.
        parentNode.AppendChild(newElement)
        Return newElement
    End Function
    ''' <summary>
    ''' Creates an element carrying one attribute, appends it to the parent and returns it.
    ''' </summary>
    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strAttributeName As String, ByVal strAttributeValue As String) As XmlElement
        Dim newElement As XmlElement = xmlDoc.CreateElement(strNode)

        'Specify the attribute information.
        newElement.SetAttribute(strAttributeName, strAttributeValue)

        'Append the node.
        parentNode.AppendChild(newElement)
        Return newElement
    End Function
    ''' <summary>
    ''' Same as the attribute overload above, plus a text node appended after the element is
    ''' attached.
    ''' </summary>
    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String, ByVal strAttributeName As String, ByVal strAttributeValue As String) As XmlElement
        Dim newElement As XmlElement = xmlDoc.CreateElement(strNode)
        Dim newElementText As XmlText = xmlDoc.CreateTextNode(strNodeText)

        'Specify the attribute information.
        newElement.SetAttribute(strAttributeName, strAttributeValue)

        'Append the node.
        parentNode.AppendChild(newElement)
        newElement.AppendChild(newElementText)
        Return newElement
    End Function
    Private Function AddXMLSiblingsNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        Dim newElement As XmlElement = xmlDoc.CreateElement(strNode)
        Dim newElementText As XmlText = xmlDoc.CreateTextNode(strNodeText)

        parentNode.ParentNode.InsertAfter(newElement, parentNode)
        newElement.AppendChild(newElementText)
        Return newElement
    End Function
    ''' <summary>
    ''' Returns "INT_Response_" plus a name for the balance, transfer and PAN interfaces. Any other
    ''' mode gets the bare prefix, which is a valid element name. The document argument is not
    ''' changed.
    ''' </summary>
    Private Function CreateRootElementForIntegraResponse(ByVal xmlDocFinacleRespToIntegraRes As XmlDocument, ByVal iInterface_Mode As Integer) As String
        Dim strInterfaceType As String = ""
        Dim strRequestCollection As String

        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance
                strInterfaceType = "GetAccountBalance"
            Case Interface_Name.AccountBalanceTransfer
                strInterfaceType = "AccountBalanceTransfer"
            Case Interface_Name.CheckPanNoByBankAcc
                strInterfaceType = "CheckPanNoByBankAcc"
        End Select
        strRequestCollection = "INT_Response_" & strInterfaceType

        Return strRequestCollection

    End Function
    ''' <summary>
    ''' Replaces the XML special characters &lt;, &gt;, &amp;, quote and apostrophe with entities,
    ''' so the value can be concatenated into element text that is parsed later.
    ''' </summary>
    Private Function EscapeXmlValue(ByVal strValue As String) As String
        Return System.Security.SecurityElement.Escape(strValue)
    End Function

    ''' <summary>
    ''' Looks up the description for a response code through UspGetErrorDesc and returns whatever
    ''' ExecScalerQuiery gives back.
    ''' </summary>
    Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
        GetErrorDescByRespCode = ""
        ' Apostrophes are doubled so the code stays inside its SQL string literal. For example,
        ' O'K becomes 'O''K'.
        sql = "UspGetErrorDesc @RespCode = '" & Replace(strRespCode, "'", "''") & "'"
        ' This replaces the objDal field, which the payment-status call in RequesXmlTransformation
        ' later reuses.
        objDal = New CommonLib.NewDal
        GetErrorDescByRespCode = objDal.ExecScalerQuiery(sql)
    End Function

    ''' <summary>
    ''' Fetches the interface's parameter XML string through UspGetInterfaceParametersXML and parses
    ''' it into a new document. A result that is not well-formed XML makes LoadXml throw, and that
    ''' exception reaches RequesXmlTransformation's outer Catch.
    ''' </summary>
    Private Function GetDefaultParametersXML(ByVal iInterface_Mode As Integer) As XmlDocument
        Dim strDefaultParam As String = ""
        sql = "UspGetInterfaceParametersXML @InterfaceID = " & iInterface_Mode & ", @Integration_Type = 6" 'Integration_Type 6 for individual parameter
        objDal = New CommonLib.NewDal
        strDefaultParam = objDal.ExecScalerQuiery(sql)
        Dim xmlDefaultParamString As New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
        ' stored parameter XML.
        xmlDefaultParamString.XmlResolver = Nothing

        ' Each CreateRequest builder indexes tags from this document with (0), so every tag a
        ' builder reads must be present in the stored XML.
        xmlDefaultParamString.LoadXml(strDefaultParam)

        Return xmlDefaultParamString
    End Function


End Class
