' Turns a client-creation request into SOAP calls to the core banking platform and assembles the
' replies into one record. RequesXmlTransformation drives the flow. It loads the interface's
' default parameters, builds and sends an account inquiry, reads the resulting customer ids back
' from the database, and sends one customer inquiry per holder. Each outbound request is stored
' under the request id and a numbered XML type, and a final query gathers the stored replies into
' one ClientCreation document. The default-parameter document and the data-access object live in
' fields, so GetDefaultParametersXML must run before any code that reads the parameters. GenerateErrorXml
' and the AddXMLNode helpers build the Status F documents returned on failure.
Imports CommonLib
Imports FinacleConnector
Imports System.Text
Imports System.Xml
Imports System.IO
''' <summary>
''' Keeps per-request state in fields: the data-access object, the default parameters and the
''' request id. Each call replaces those fields, so one instance should serve one request at a time.
''' </summary>
Public Class clsClientCreationFinacleXMLtransformation
#Region "Declarations"
    ''' <summary>
    ''' Shared SQL text, overwritten by GetErrorDescByRespCode and GetDefaultParametersXML on each
    ''' lookup.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Created at declaration, so the queries after the Select also run for an unknown interface;
    ''' GetDefaultParametersXML and GetErrorDescByRespCode replace it with a fresh instance.
    ''' </summary>
    Dim objDal As New CommonLib.NewDal
    ''' <summary>
    ''' Copy of the request id, set at the start of RequesXmlTransformation.
    ''' </summary>
    Dim iTxnRefNum As Integer
    ''' <summary>
    ''' Replaced with a fresh instance at the start of every RequesXmlTransformation call.
    ''' </summary>
    Private objclsDBUpdate As clsDBUpdate = New clsDBUpdate()

    ''' <summary>
    ''' Parameter document for the current interface. It is passed to the connector on every call
    ''' and read by CreateRequestAccountBalanceTransferXml for the account prefix, spacing lengths
    ''' and default codes, so it must be loaded before either runs.
    ''' </summary>
    Private xmlFinacleDefaultParam As XmlDocument

    ''' <summary>
    ''' These values double as the StageName given to CreateRequestClientCreationXml and the type
    ''' given to GetResponseFromFinacleByInterfaceName: 1 selects the account inquiry and 2 the
    ''' customer inquiry.
    ''' </summary>
    Public Enum Stage_Name
        ToGetCustID = 1
        CustomerRequestResponse = 2

    End Enum
#End Region

#Region "Integra Interface List "
    ''' <summary>
    ''' Defines different interface types which recives request from Integra
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Interface_Name
        ''' <summary>
        ''' The only interface mode RequesXmlTransformation handles; any other value falls into its
        ''' error branch.
        ''' </summary>
        ClientCreation = 77
    End Enum

#End Region

   
#Region " Mode and Interface Enums"
    Public Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum
#End Region


#Region "File Path Declarations"

#End Region
#Region "Integra XML Transformation Methods"

    ''' <summary>
    ''' Runs the whole client-creation exchange for one request and returns the last reply received,
    ''' or an error document. Its other results are written to the database: the outbound requests,
    ''' the consolidated ClientCreation record and the final Success or Failed status. Any exception
    ''' is logged, turned into a Status F document, saved under XML type 1 and returned, so callers
    ''' do not receive the exception.
    ''' </summary>
    Public Function RequesXmlTransformation(ByVal xmlDocIntegraRequest As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Inside - clsClientCreationFinacleXMLtransformation-RequesXmlTransformation: ", "", 0, xmlDocIntegraRequest.ToString())
            Dim dt As DataTable

            objclsDBUpdate = New clsDBUpdate()
            Dim objclsshared As clsShared = New clsShared()
            Dim sSql As String
            ' Records status 2 against the Request_ProcessTime column before the first external
            ' call is made.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")


            Const iMaxConn As Integer = 3
            Dim bIsAccInquirySuccess As Boolean = True
            Dim xmlFinacleRequest As XmlDocument = New XmlDocument()
            Dim xmlFinacleResponse As XmlDocument = New XmlDocument()
            iTxnRefNum = iRequest_Id '' store request id to track the request throgh CVL
            Dim strStatus As String = ""
            Dim errormessage As String = ""

            Const strCVLTransaction_Tabel As String = "CVL_Transaction"

            


            Select Case iInterface_Mode
                Case Interface_Name.ClientCreation
                    ' Loads the default parameters and, as a side effect, replaces objDal with a
                    ' fresh instance.
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    ' The builder fills xmlFinacleRequest in place through LoadXml, so its return
                    ' value is not needed here.
                    CreateRequestClientCreationXml(xmlFinacleRequest, xmlDocIntegraRequest, Stage_Name.ToGetCustID)

                    ' Saves the account-inquiry request under XML type 2 before it is sent.
                    objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlFinacleRequest.InnerXml)

                    ' The outcome of this call is read back by the database query that follows,
                    ' not by parsing this reply. The reply is only kept as the value to return if
                    ' no holder inquiry runs.
                    xmlFinacleResponse = GetResponseFromFinacleByInterfaceName(xmlFinacleRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id, Stage_Name.ToGetCustID, 3)
                    ' Mode 1 returns the customer ids for the request, and the first row's custid
                    ' decides the path: the text SUCCESS continues, anything else fails the
                    ' request. With no rows, strStatus stays empty, so the failure status is
                    ' written here and again in the Else branch below.
                    sSql = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id & ",@mode=1"
                    dt = objDal.GetTableBySqlQuery(sSql, "tbl1stpackage")
                    If dt.Rows.Count > 0 Then
                        strStatus = dt.Rows(0)("custid").ToString()
                    Else
                        Dim sSqlStatus As String = "UspUpdateRequestStatus_clientinfo @Request_ID=" & iRequest_Id & ",@Request_Status=3,@RquestStatusDateTimeColumnName='Request_CompleteTime',@status='Failed'"
                        objDal.GetTableBySqlQuery(sSqlStatus, "tblStatusclientinfo")
                    End If


                    ' Each row whose custid is not SUCCESS gets a customer inquiry, and Lsequence
                    ' moves by two per holder. The first holder saves its request as type 4,
                    ' fetches and checks type 5, and leaves Lsequence at 6; the second holder uses
                    ' 6 and 7. Rows marked SUCCESS are skipped and use no numbers.
                    If strStatus = "SUCCESS" Then
                        'We are use this for loop only for now.
                        Dim Lsequence As Integer = 4

                        For Each row As DataRow In dt.Rows

                            ' Only rows carrying a real customer id are inquired; the SUCCESS rows
                            ' act as markers.
                            If row("custid") <> "SUCCESS" Then

                                Dim sqlCust As New StringBuilder
                                sqlCust.Append("<XML>")
                                sqlCust.Append("<Custid>" & row("custid").ToString & "</Custid>")
                                sqlCust.Append("</XML>")
                                ' Reuses the caller's input document: its content is replaced by a
                                ' one-element Custid document so the stage-2 builder can find the
                                ' id by tag name. After the first holder, the original input is no
                                ' longer in this object.
                                xmlDocIntegraRequest.LoadXml(sqlCust.ToString())

                                Dim xmlFinacleRequestSecondPackage As XmlDocument = New XmlDocument()
                                CreateRequestClientCreationXml(xmlFinacleRequestSecondPackage, xmlDocIntegraRequest, Stage_Name.CustomerRequestResponse)
                                ' The request is saved under the current, even, sequence number.
                                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, Lsequence, xmlFinacleRequestSecondPackage.InnerXml)
                                Lsequence = Lsequence + 1
                                ' The sequence number is passed already incremented, so the
                                ' connector receives the odd number (5, 7, …) that the status
                                ' query below reads.
                                xmlFinacleResponse = GetResponseFromFinacleByInterfaceName(xmlFinacleRequestSecondPackage, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id, Stage_Name.CustomerRequestResponse, Lsequence)

                                ' Mode 2 reads the status stored under that same odd XML type.
                                Dim sSqlLoop As String = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id.ToString & ",@mode=2,@Request_XML_Type=" & Lsequence.ToString
                                Dim table = objDal.GetTableBySqlQuery(sSqlLoop, "tbl2ndpackage")
                                ' Read only while every earlier holder succeeded, so the first
                                ' failure stays in strStatus; a missing row counts as Failed.
                                If strStatus = "SUCCESS" Then
                                    strStatus = "Failed"
                                    If table.Rows.Count > 0 Then
                                        strStatus = table.Rows(0)("Status").ToString()
                                    End If
                                End If

                                ' The second increment moves to the next even slot for the
                                ' following holder's request.
                                Lsequence += 1
                            End If
                        Next

                    Else
                        ' Reached when the first row's custid was not SUCCESS, including when
                        ' there were no rows. The failure status is written now and again at the
                        ' end of the method.
                        strStatus = "Failed"
                        Dim sSqlStatus As String = "UspUpdateRequestStatus_clientinfo @Request_ID=" & iRequest_Id & ",@Request_Status=3,@RquestStatusDateTimeColumnName='Request_CompleteTime',@status='Failed'"
                        objDal.GetTableBySqlQuery(sSqlStatus, "tblStatusclientinfo")
                    End If

                Case Else
                    ' For an unknown interface the reply becomes an error document, and the code
                    ' after this Select still runs.
                    bIsAccInquirySuccess = False
                    CommonLib.clsWriteErrorLog.WriteLogFilethrd("You are calling invalid Interface. : " & iRequest_Id & " in Client info RequestXmlTransformation: ", "", 0)
                    xmlFinacleResponse = GenerateErrorXml(iInterface_Mode, 0, "You are calling invalid Interface. Request ID: " & iRequest_Id & " in  Client info RequestXmlTransformation ")
            End Select


            ' Mode 0 returns every stored reply for the request, which are merged into one record
            ' below.
            sSql = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id & ",@mode=0"

            dt = objDal.GetTableBySqlQuery(sSql, "tblConsolidate")

            ' Rows of XML type 3 are wrapped in AccountInfo, the first other row becomes
            ' ClientInfo, and later rows become JtHolder1, JtHolder2 and so on, in the order the
            ' query returns them. For rows of types 3, 5 and 7 the result is AccountInfo,
            ' ClientInfo, JtHolder1. RequestOutput is appended as raw text, so the record is only
            ' well formed if each stored reply is.
            Dim xmlconsolidate As New StringBuilder
            xmlconsolidate.Append("<ClientCreation>")

            If dt.Rows.Count > 0 Then
                Dim cnt = 0
                For Each row As DataRow In dt.Rows
                    ' Type 3 is the slot passed for the account inquiry, so that reply lands in
                    ' AccountInfo.
                    If row("Request_XML_Type") = "3" Then
                        xmlconsolidate.Append("<AccountInfo>")
                        xmlconsolidate.Append(row("RequestOutput").ToString())
                        xmlconsolidate.Append("</AccountInfo>")
                    Else
                        ' cnt counts only rows that are not type 3, so the JtHolder numbering
                        ' starts at 1 right after ClientInfo.
                        If cnt > 0 Then
                            xmlconsolidate.Append("<JtHolder" & cnt.ToString() & ">")
                            xmlconsolidate.Append(row("RequestOutput").ToString())
                            xmlconsolidate.Append("</JtHolder" & cnt.ToString() & ">")
                            cnt = cnt + 1
                        Else
                            xmlconsolidate.Append("<ClientInfo>")
                            xmlconsolidate.Append(row("RequestOutput").ToString())
                            xmlconsolidate.Append("</ClientInfo>")
                            cnt = cnt + 1
                        End If
                    End If
                Next
            Else
                ' With no stored replies, the record is ClientCreation holding the text No data.
                xmlconsolidate.Append("No data")
            End If
            xmlconsolidate.Append("</ClientCreation>")

            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Full consolidate xml: " & xmlconsolidate.ToString, "", 0)

            ' Saved under XML type 1, the same slot the catch block uses for its error document.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlconsolidate.ToString)

            ' Only the exact text SUCCESS maps to Success. Failed, an empty string or any other
            ' status text maps to Failed.
            If strStatus = "SUCCESS" Then
                strStatus = "Success"
            Else
                strStatus = "Failed"
            End If

            ' Writes status 3 with the Request_CompleteTime column. strStatus is now either
            ' Success or Failed, so the quoted literal only ever holds one of those two values.
            Dim sSqlStatu As String = "UspUpdateRequestStatus_clientinfo @Request_ID=" & iRequest_Id & ",@Request_Status=3,@RquestStatusDateTimeColumnName='Request_CompleteTime',@status='" & strStatus & "'"
            objDal.GetTableBySqlQuery(sSqlStatu, "tblStatusclientinfo")
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Processing Complete : " & iRequest_Id & " in Client creation  RequestXmlTransformation: ", "", 0)

            ' Returns the account inquiry's reply when no holder inquiry ran; otherwise it returns
            ' the last holder's reply.
            Return xmlFinacleResponse
        Catch ex As Exception
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - RequesXmlTransformation-clsClientCreationFinacleXMLtransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            Dim xmlFinacleResponse As XmlDocument = New XmlDocument() ''Taking here as with in catch we ghave to decide XML
            ' The custom message is longer than two characters, so GenerateErrorXml uses it
            ' directly instead of looking up the code.
            xmlFinacleResponse = GenerateErrorXml(iInterface_Mode, 0, "Internal Error, please check error log for more details")

            ' The error document is saved under XML type 1, the slot where the consolidated record
            ' would go.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlFinacleResponse.InnerXml)
            Return xmlFinacleResponse
        End Try
    End Function

    ''' <summary>
    ''' Appends a 14-digit local timestamp (year to second, 24-hour clock) to the given value. Two
    ''' calls with the same value in the same second return the same result.
    ''' </summary>
    Public Function generateID(ByVal number As String) As String
        Return number & DateTime.Now.ToString("yyyyMMddHHmmss")

    End Function

    ''' <summary>
    ''' Builds the SOAP envelope for one stage and loads it into the caller's document. Stage 1 asks
    ''' for an account inquiry script for the first BankAccountNo element in the input, and stage 2
    ''' asks for a customer inquiry for the first Custid element. Any other StageName leaves the
    ''' builder empty, so LoadXml fails. That failure, or a missing element, raises an exception
    ''' that is logged and rethrown.
    ''' </summary>
    Private Function CreateRequestClientCreationXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal StageName As Integer) As XmlDocument
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestClientCreationXml: ", "Start", "1", "StageName" & StageName.ToString())
            Dim sbFinacleSegment As StringBuilder

            sbFinacleSegment = New StringBuilder

            Select Case StageName

                Case Stage_Name.ToGetCustID

                    sbFinacleSegment.Append(" <soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:web='http://webservice.fiusb.ci.infosys.com'>")
                    sbFinacleSegment.Append("  <soapenv:Header/>")
                    sbFinacleSegment.Append(" <soapenv:Body>")
                    sbFinacleSegment.Append(" <web:executeService>")
                    sbFinacleSegment.Append(" <arg_0_0>")
                    ' The inner message sits in a CDATA section, so the outer parser keeps it as
                    ' plain text. This includes its own XML declaration, which would be invalid in
                    ' the middle of the document.
                    sbFinacleSegment.Append("<![CDATA[")
                    sbFinacleSegment.Append("<?xml version='1.0' encoding='UTF-8'?>")
                    sbFinacleSegment.Append(" <FIXML xsi:schemaLocation='http://www.finacle.com/fixml executeFinacleScript.xsd' xmlns='http://www.finacle.com/fixml' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>")
                    sbFinacleSegment.Append("<Header>")

                    sbFinacleSegment.Append(" <RequestHeader>")
                    sbFinacleSegment.Append("  <MessageKey>")
                    ' RequestUUID is a fixed prefix followed by the account number and the
                    ' timestamp from generateID. A missing BankAccountNo makes Item(0) return
                    ' Nothing, and reading it throws.
                    sbFinacleSegment.Append(" <RequestUUID>INTEGRA_" & generateID(xmlComeFromIntegra.GetElementsByTagName("BankAccountNo").Item(0).InnerXml) & "</RequestUUID>")
                    sbFinacleSegment.Append("  <ServiceRequestId>executeFinacleScript</ServiceRequestId>")
                    sbFinacleSegment.Append("  <ServiceRequestVersion>10.2</ServiceRequestVersion>")
                    sbFinacleSegment.Append("  <ChannelId>IPL</ChannelId>")
                    sbFinacleSegment.Append("   <LanguageId></LanguageId>")
                    sbFinacleSegment.Append("  </MessageKey>")
                    sbFinacleSegment.Append(" <RequestMessageInfo>")
                    sbFinacleSegment.Append(" <BankId>BM3</BankId>")
                    sbFinacleSegment.Append("<TimeZone></TimeZone>")
                    sbFinacleSegment.Append(" <EntityId></EntityId>")
                    sbFinacleSegment.Append(" <EntityType></EntityType>")
                    sbFinacleSegment.Append(" <ArmCorrelationId></ArmCorrelationId>")
                    ' The round-trip format starts with date, T, time, a dot and seven fraction
                    ' digits. Cutting at 23 characters keeps the text through milliseconds (10 + 1
                    ' + 8 + 1 + 3) and drops the remaining digits and any offset.
                    sbFinacleSegment.Append("<MessageDateTime>" & DateTime.Now.ToString("o").Substring(0, 23) & "</MessageDateTime>")
                    sbFinacleSegment.Append("</RequestMessageInfo>")
                    sbFinacleSegment.Append(" <Security>")
                    sbFinacleSegment.Append(" <Token>")
                    sbFinacleSegment.Append(" <PasswordToken>")
                    sbFinacleSegment.Append("<UserId></UserId>")
                    sbFinacleSegment.Append(" <Password></Password>")
                    sbFinacleSegment.Append("</PasswordToken>")
                    sbFinacleSegment.Append("</Token>")
                    sbFinacleSegment.Append("<FICertToken></FICertToken>")
                    sbFinacleSegment.Append("<RealUserLoginSessionId></RealUserLoginSessionId>")
                    sbFinacleSegment.Append(" <RealUser></RealUser>")
                    sbFinacleSegment.Append(" <RealUserPwd></RealUserPwd>")
                    sbFinacleSegment.Append(" <SSOTransferToken></SSOTransferToken>")
                    sbFinacleSegment.Append(" </Security>")
                    sbFinacleSegment.Append(" </RequestHeader>")
                    sbFinacleSegment.Append("</Header>")
                    sbFinacleSegment.Append(" <Body>")
                    sbFinacleSegment.Append("<executeFinacleScriptRequest>")
                    sbFinacleSegment.Append(" <ExecuteFinacleScriptInputVO>")
                    sbFinacleSegment.Append("  <requestId>FI_Integra_AcctInq.scr</requestId>  ")
                    sbFinacleSegment.Append(" </ExecuteFinacleScriptInputVO>")
                    sbFinacleSegment.Append(" <executeFinacleScript_CustomData>")
                    ' The account number is inserted as plain text. The ampersand replacement
                    ' before loading is the only escaping applied to it.
                    sbFinacleSegment.Append("  <acctno>" & xmlComeFromIntegra.GetElementsByTagName("BankAccountNo").Item(0).InnerXml & "</acctno>  ")
                    sbFinacleSegment.Append(" </executeFinacleScript_CustomData>")
                    sbFinacleSegment.Append(" </executeFinacleScriptRequest>")
                    sbFinacleSegment.Append(" </Body>")
                    sbFinacleSegment.Append(" </FIXML>")
                    sbFinacleSegment.Append("    ]]>")
                    sbFinacleSegment.Append(" </arg_0_0>")
                    sbFinacleSegment.Append("  </web:executeService>")
                    sbFinacleSegment.Append("  </soapenv:Body>")
                    sbFinacleSegment.Append(" </soapenv:Envelope>")

                Case Stage_Name.CustomerRequestResponse

                    sbFinacleSegment.Append(" <soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:web='http://webservice.fiusb.ci.infosys.com'>")
                    sbFinacleSegment.Append("  <soapenv:Header/>")
                    sbFinacleSegment.Append(" <soapenv:Body>")
                    sbFinacleSegment.Append(" <web:executeService>")
                    sbFinacleSegment.Append(" <arg_0_0>")
                    sbFinacleSegment.Append("<![CDATA[")
                    sbFinacleSegment.Append("<?xml version='1.0' encoding='UTF-8'?>")
                    ' Stage 2 points at the customer-inquiry schema and service id instead of the
                    ' script service.
                    sbFinacleSegment.Append("<FIXML xsi:schemaLocation='http://www.finacle.com/fixml RetCustInq.xsd' xmlns='http://www.finacle.com/fixml' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>")
                    sbFinacleSegment.Append("<Header>")
                    sbFinacleSegment.Append("<RequestHeader>")
                    sbFinacleSegment.Append(" <MessageKey>")
                    sbFinacleSegment.Append("  <RequestUUID>INTEGRA_" & generateID(xmlComeFromIntegra.GetElementsByTagName("Custid").Item(0).InnerXml) & "</RequestUUID>")
                    sbFinacleSegment.Append("  <ServiceRequestId>RetCustInq</ServiceRequestId> ")
                    sbFinacleSegment.Append("  <ServiceRequestVersion>10.2</ServiceRequestVersion> ")
                    sbFinacleSegment.Append("  <ChannelId>IPL</ChannelId>")
                    sbFinacleSegment.Append("  <LanguageId></LanguageId>")
                    sbFinacleSegment.Append("</MessageKey>")
                    sbFinacleSegment.Append(" <RequestMessageInfo>")
                    sbFinacleSegment.Append(" <BankId>BM3</BankId> ")
                    sbFinacleSegment.Append(" <TimeZone></TimeZone>")
                    sbFinacleSegment.Append(" <EntityId></EntityId>")
                    sbFinacleSegment.Append("  <EntityType></EntityType>")
                    sbFinacleSegment.Append("  <ArmCorrelationId></ArmCorrelationId>")
                    sbFinacleSegment.Append("  <MessageDateTime>" & DateTime.Now.ToString("o").Substring(0, 23) & "</MessageDateTime> ")
                    sbFinacleSegment.Append(" </RequestMessageInfo>")
                    sbFinacleSegment.Append(" <Security>")
                    sbFinacleSegment.Append(" <Token>")
                    sbFinacleSegment.Append(" <PasswordToken>")
                    sbFinacleSegment.Append("   <UserId></UserId>")
                    sbFinacleSegment.Append("   <Password></Password>")
                    sbFinacleSegment.Append("  </PasswordToken>")
                    sbFinacleSegment.Append(" </Token>")
                    sbFinacleSegment.Append(" <FICertToken></FICertToken>")
                    sbFinacleSegment.Append("  <RealUserLoginSessionId></RealUserLoginSessionId>")
                    sbFinacleSegment.Append("  <RealUser></RealUser>")
                    sbFinacleSegment.Append(" <RealUserPwd></RealUserPwd>")
                    sbFinacleSegment.Append("  <SSOTransferToken></SSOTransferToken>")
                    sbFinacleSegment.Append(" </Security>")
                    sbFinacleSegment.Append("</RequestHeader>")
                    sbFinacleSegment.Append(" </Header>")
                    sbFinacleSegment.Append(" <Body>")
                    sbFinacleSegment.Append(" <RetCustInqRequest>")
                    sbFinacleSegment.Append("  <RetCustInqRq>")
                    ' Reads the Custid element from the one-element document that
                    ' RequesXmlTransformation builds for each holder.
                    sbFinacleSegment.Append("    <CustId>" & xmlComeFromIntegra.GetElementsByTagName("Custid").Item(0).InnerXml & "</CustId> ")
                    sbFinacleSegment.Append("  </RetCustInqRq>")
                    sbFinacleSegment.Append(" </RetCustInqRequest>")
                    sbFinacleSegment.Append("  </Body>")
                    sbFinacleSegment.Append(" </FIXML>")
                    sbFinacleSegment.Append("    ]]>")
                    sbFinacleSegment.Append(" </arg_0_0>")
                    sbFinacleSegment.Append("  </web:executeService>")
                    sbFinacleSegment.Append("  </soapenv:Body>")
                    sbFinacleSegment.Append(" </soapenv:Envelope>")
            End Select

            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestClientCreationXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "15", "Step 15")
            ' Every & becomes &amp; so that LoadXml accepts values containing it. Inside the CDATA
            ' section the replacement stays in the text exactly as written.
            xmlDocFinacleRequest.LoadXml(sbFinacleSegment.ToString().Replace("&", "&amp;"))
            Return xmlDocFinacleRequest

        Catch ex As Exception

            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestClientCreationXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestClientCreationXml: ", "", "", xmlDocFinacleRequest.OuterXml)

            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Builds a flat XML root of attribute-tagged fields for a balance transfer. It takes TxnCode,
    ''' Orderno, AccountNo, TxnAmount and Narration from the input and the codes from
    ''' xmlFinacleDefaultParam, which must already be loaded. The order details returned for Orderno
    ''' decide how the account number is formed.
    ''' </summary>
    Private Function CreateRequestAccountBalanceTransferXml(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Try
            Dim xmlPathChild As XmlElement = xmlDocFinacleRequest.CreateElement("XML")
            xmlDocFinacleRequest.AppendChild(xmlPathChild)
            Dim strCVL_Txn_Type As String = String.Empty
            Dim lCVL_Request_Id As Int64 = 0
            strCVL_Txn_Type = xmlComeFromIntegra.GetElementsByTagName("TxnCode")(0).InnerText
            ' The Orderno text is converted implicitly to Int64; text that is not numeric throws,
            ' and the outer Catch rethrows it.
            lCVL_Request_Id = xmlComeFromIntegra.GetElementsByTagName("Orderno")(0).InnerText
            Dim objnewdal As New NewDal
            Dim sql As String = String.Empty
            Dim dtCVL_Transaction As New DataTable
            Dim strClientChannelID As String = String.Empty
            Dim strClientSchemeID As String = String.Empty

            Dim strAccNoInFinaleFormat As String = ""
            Dim bIsDebit As Boolean
            sql = "uspgetAMCSchemeDetails " & lCVL_Request_Id
            dtCVL_Transaction = objnewdal.GetTableBySqlQuery(sql, "OrderDetails")


            ' Every branch builds the account number the same way: prefix, AcctIdFirstSpaceLen
            ' spaces, the first four characters of the scheme id, AcctIdSecondSpaceLen spaces,
            ' then the full scheme id. With prefix AB, lengths 2 and 1, and scheme id 12345678,
            ' the result is 'AB  1234 12345678'. A non-empty scheme id shorter than four
            ' characters makes Substring throw.
            If (dtCVL_Transaction IsNot Nothing) Then
                If (dtCVL_Transaction.Rows.Count > 0) Then
                    ' MF takes the scheme id from the input AccountNo and the channel code from
                    ' the first order row.
                    If strCVL_Txn_Type.ToUpper() = "MF" Then
                        strClientSchemeID = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                        strClientChannelID = CStr(dtCVL_Transaction.Rows(0)("ChannelBankAccCode"))

                        strAccNoInFinaleFormat = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                        If strClientSchemeID <> "" Then strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID.Substring(0, 4)
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID

                    ElseIf strCVL_Txn_Type.ToUpper() = "MF-AMC" Then
                        strClientChannelID = CStr(dtCVL_Transaction.Rows(0)("ChannelBankAccCode"))
                        strClientSchemeID = CStr(dtCVL_Transaction.Rows(0)("AmcSchemeBankAccCode"))

                        strAccNoInFinaleFormat = New String(" "c, 2)
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                        If strClientSchemeID <> "" Then strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID.Substring(0, 4)
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                        strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID
                    End If
                Else
                    ' With no order rows, the layout falls back to the MF form using the input
                    ' AccountNo.
                    strClientSchemeID = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                    strAccNoInFinaleFormat = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                    strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                    If strClientSchemeID <> "" Then strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID.Substring(0, 4)
                    strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                    strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID
                End If
            Else
                ' The same fallback applies when the lookup returned no table at all.
                strClientSchemeID = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                strAccNoInFinaleFormat = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                If strClientSchemeID <> "" Then strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID.Substring(0, 4)
                strAccNoInFinaleFormat = strAccNoInFinaleFormat & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                strAccNoInFinaleFormat = strAccNoInFinaleFormat & strClientSchemeID
            End If
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strAccNoInFinaleFormat, "1", "Step1")

            Dim dTxnAmount As Double = 0
            ' An amount that does not parse leaves 0. Only positive amounts are multiplied by 100,
            ' so 12.5 becomes 1250, while zero and negative amounts are sent unscaled. bIsDebit is
            ' True only for positive amounts.
            Double.TryParse(xmlComeFromIntegra.GetElementsByTagName("TxnAmount")(0).InnerText, dTxnAmount)
            bIsDebit = (dTxnAmount > 0)
            If bIsDebit Then
                dTxnAmount = dTxnAmount * 100
            End If
            Dim sbFinacleSegment As StringBuilder = New StringBuilder
            Try
                ' Each field carries fixed DT, IND, MNL, MXL, PL and PRE attributes; only the
                ' element text depends on the input and the parameters.
                sbFinacleSegment.Append("<MessageType DEFAULT=""1200"" DT=""numeric"" LSP=""0"" MNL=""4"" MXL=""4"" PL=""4"" PRE=""mandatory"">" & xmlFinacleDefaultParam.GetElementsByTagName("MessageType")(0).InnerText & "</MessageType>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "2", "Step 2")
                sbFinacleSegment.Append("<CustID DT=""numeric"" IND=""2"" LSP=""2"" MNL=""12"" MXL=""19"" PL=""19"" PRE=""optional"">" & strClientSchemeID & "</CustID>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "3", "Step 3")
                ' ProcCode and AccNum are written only for MF and MF-AMC, so any other TxnCode
                ' produces a message without them. MF uses the configured ProcCode, and MF-AMC
                ' uses the value written here.
                If strCVL_Txn_Type.ToUpper() = "MF" Then
                    sbFinacleSegment.Append("<ProcCode DEFAULT=""480000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">" & xmlFinacleDefaultParam.GetElementsByTagName("ProcCode")(0).InnerText & "</ProcCode>")
                ElseIf strCVL_Txn_Type.ToUpper() = "MF-AMC" Then
                    sbFinacleSegment.Append("<ProcCode DEFAULT=""490000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">490000</ProcCode>")
                End If
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "4", "Step 4")
                sbFinacleSegment.Append("<TRANAMT DT=""numeric"" IND=""4"" LSP=""0"" MNL=""16"" MXL=""16"" PL=""16"" PRE=""mandatory"">" & dTxnAmount.ToString() & "</TRANAMT>") ', BINARY is conditinal
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "5", "Step 5")
                ' The request id is padded with leading zeros to 12 digits, so 457 becomes
                ' 000000000457. PadLeft does not shorten ids longer than 12 digits.
                sbFinacleSegment.Append("<AuthNum DT=""alphabetnumericspaces"" IND=""11"" LSP=""0"" MNL=""12"" MXL=""12"" PL=""12"" PRE=""mandatory"">" & iRequest_Id.ToString.PadLeft(12, "0"c) & "</AuthNum>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "6", "Step 6")
                sbFinacleSegment.Append("<LocalTxnDtTime DT=""numeric"" IND=""12"" LSP=""0"" MNL=""14"" MXL=""14"" PL=""14"" PRE=""mandatory"">" & DateTime.Now.ToString("yyyyMMddHHmmss") & "</LocalTxnDtTime>")  'always transactions time for any operation DE-18
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "7", "Step 7")
                sbFinacleSegment.Append("<CaptureDt DT=""date"" IND=""17"" LSP=""0"" MNL=""8"" MXL=""8"" PL=""8"" PRE=""mandatory"">" & DateTime.Now.ToString("yyyyMMdd") & "</CaptureDt>") 'PL = PI
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "8", "Step 8")
                sbFinacleSegment.Append("<FuncCode DT=""numeric"" IND=""24"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">" & xmlFinacleDefaultParam.GetElementsByTagName("FuncCode")(0).InnerText & "</FuncCode>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "9", "Step 9")
                sbFinacleSegment.Append("<AcqInstIdenCode DT=""numeric"" IND=""32"" LSP=""2"" MNL=""1"" MXL=""11"" PL=""6"" PRE=""mandatory"">" & xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode")(0).InnerText & "</AcqInstIdenCode>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "10", "Step 10")
                sbFinacleSegment.Append("<INR DT=""alphabet"" IND=""49"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">" & xmlFinacleDefaultParam.GetElementsByTagName("CurDef")(0).InnerText & "</INR>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "11", "Step 11")
                If strCVL_Txn_Type.ToUpper() = "MF" Then
                    ' The MF and MF-AMC forms differ only in the IND attribute, 102 versus 103.
                    sbFinacleSegment.Append("<AccNum DT=""alphabetnumericspaces"" IND=""102"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" & strAccNoInFinaleFormat & "</AccNum>")
                ElseIf strCVL_Txn_Type.ToUpper() = "MF-AMC" Then
                    sbFinacleSegment.Append("<AccNum DT=""alphabetnumericspaces"" IND=""103"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" & strAccNoInFinaleFormat & "</AccNum>")
                End If
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "12", "Step 12")
                sbFinacleSegment.Append("<DeliveryChannelCtrlID DT=""alphabetnumericspecial"" IND=""123"" LSP=""3"" MNL=""1"" MXL=""999"" PL=""3"" PRE=""mandatory"">" & xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID")(0).InnerText & "</DeliveryChannelCtrlID>")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "13", "Step 13")
                ' Narration is copied as markup text, so characters other than & in it reach the
                ' parser unescaped.
                sbFinacleSegment.Append("<AddnDataPvt125 MXL=""999"" MNL=""1"" DT=""alphabetnumericspecialspaces"" PL=""720"" LSP=""3"" IND=""125"" PRE=""optional"">" & xmlComeFromIntegra.GetElementsByTagName("Narration")(0).InnerText & "</AddnDataPvt125>") 'IND position not confirmed
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "14", "Step 14")
                ' Assigning to InnerXml parses all the fields as children of the XML root.
                ' Ampersands are escaped first so that text containing & does not stop the parse.
                xmlPathChild.InnerXml = sbFinacleSegment.ToString().Replace("&", "&amp;")
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sbFinacleSegment.ToString(), "15", "Step 15")
            Catch ex As Exception
                ' Inner failures log the partly built fragment before being rethrown.
                CommonLib.clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestDataBlockAccountBalanceTransferXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, sbFinacleSegment.ToString())
                Throw ex
            End Try
            Return xmlDocFinacleRequest
        Catch ex As Exception
            Throw ex
        End Try

    End Function

   

    ''' <param name="xmlDocFinacleRequest">
    ''' <remarks>
    ''' This method gets request in Finacle format. this method passes request to Finacle though establish a server connection defined in
    ''' FinacleConnector library. This method gets the response from Finacle back through server connection and assign this value to finacle response xml.
    ''' </remarks>
    Private Function GetResponseFromFinacleByInterfaceName(ByVal xmlDocFinacleRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer, ByVal type As Integer, ByVal requestxmltype As Integer) As XmlDocument
        ' Stage 1 always passes request XML type 3, whatever requestxmltype holds, and stage 2
        ' passes the caller's value. Any other type returns an empty XmlDocument. Connector
        ' exceptions are not rethrown; they become an error document built from the
        ' communication-failed code, so RequesXmlTransformation goes on to its database checks.
        Dim xmlDocFinacleResponse As New XmlDocument
        Dim objclsFinacleConnector As New clsFinacleConnector
        Try
            CommonLib.clsWriteErrorLog.WriteLogFilethrd("Inside - GetResponseFromFinacleByInterfaceName-RequesXmlTransformation: requestid " & iRequest_Id.ToString & " type=" & type.ToString(), "", 0, xmlDocFinacleRequest.InnerXml)
            Select Case type
                Case Stage_Name.ToGetCustID
                    xmlDocFinacleResponse = objclsFinacleConnector.GetFinacleResponseClientCreation(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id, type, 3)

                Case Stage_Name.CustomerRequestResponse
                    xmlDocFinacleResponse = objclsFinacleConnector.GetFinacleResponseClientCreation(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id, type, requestxmltype)

            End Select

            Return xmlDocFinacleResponse
        Catch ex As Exception
            Dim strFinacleError As String = clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, strFinacleError)
        End Try
    End Function

    ''' <param name="xmlDocFinacleResponse">
    ''' <remarks>
    ''' This method gets response in Finacle format. We have to just transform response from finacle format to Integra format as this Method name says
    ''' </remarks>
    Private Function FinacleRespToIntegraResAccountBalance(ByVal xmlDocFinacleResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument
        ' Converts a balance reply into a response with a root element, a Header holding
        ' ExtendedData No, and a Data element with Status and ErrorDesc. ErrorDesc is looked up
        ' from the first ActCode. On success, the customer id and account number come from the
        ' request, and the currency and balances come from the reply. Any exception, such as a
        ' missing element, returns the transformation error document instead.
        Dim xmlDocFinacleRespToIntegraRes As New XmlDocument
        Dim chrStatus As Char
        Try
            ''ONLY IF REQUEST IS SUCCESSFUL - FETCH BALANCE INFORMATION, IF NOT THEN SKIP
            Dim strRootElement As String = Me.CreateRootElementForIntegraResponse(xmlDocFinacleRespToIntegraRes, iInterface_Mode)
            Dim xmlPathRoot As XmlElement = xmlDocFinacleRespToIntegraRes.CreateElement(strRootElement)
            xmlDocFinacleRespToIntegraRes.AppendChild(xmlPathRoot)
            Dim xmlHeader As XmlElement = AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlPathRoot, "Header", "")
            Dim xmlData As XmlElement

            AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlHeader, "ExtendedData", "No")
            xmlData = AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlPathRoot, "Data", "")
            Dim strErrorDesc As String = ""

            Dim xmlActCodeList As XmlNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
            If xmlActCodeList.Count > 0 Then
                strErrorDesc = GetErrorDescByRespCode(xmlActCodeList.Item(0).InnerXml)
            End If

            chrStatus = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)
            If chrStatus = "S" Then
                Dim strCustID As String = xmlComeFromIntegra.GetElementsByTagName("CustId").Item(0).InnerText ''CustID not present in response XML
                Dim strAccNo As String = xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText
                Dim strCurrency As String = xmlDocFinacleResponse.GetElementsByTagName("Currency").Item(0).InnerText
                Dim strBalAmt As String = xmlDocFinacleResponse.GetElementsByTagName("AvailableBalance").Item(0).InnerText
                Dim strBalAmt2 As String = xmlDocFinacleResponse.GetElementsByTagName("FFDBalance").Item(0).InnerText
                Dim strIsActive As String = "Y"
                ' Plus signs are removed and the two balances are added as doubles. A decimal
                ' point is then placed before the last two characters of the sum, so 1500 and 250
                ' give 1750, written as 17.50. A sum shorter than two characters makes Insert
                ' throw, which leads to the error document.
                strBalAmt = strBalAmt.Replace("+", "")
                strBalAmt2 = strBalAmt2.Replace("+", "")
                Dim strCombinedBalAmt As String = Convert.ToDouble(strBalAmt) + Convert.ToDouble(strBalAmt2)
                strCombinedBalAmt = strCombinedBalAmt.Insert(strCombinedBalAmt.Trim.Length - 2, ".")

                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "Status", "S")
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "ErrorDesc", strErrorDesc.Trim())
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "CustID", strCustID.Trim())
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "AccountNo", strAccNo.Trim())
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "Currency", strCurrency.Trim())
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "FreeBalance", strCombinedBalAmt)
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "AccountUsable", strIsActive.Trim())
            Else
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "Status", "F")
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "ErrorDesc", strErrorDesc)
            End If
        Catch ex As Exception
            Dim strFinacleError As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strFinacleError)
        End Try
        Return xmlDocFinacleRespToIntegraRes
    End Function

    ''' <summary>
    ''' Uses the same response shape and status rule as the balance converter. On success, RefNo is
    ''' the reply's first AuthNum; if AuthNum is missing, the method returns the error document.
    ''' </summary>
    Private Function FinacleRespToIntegraResClientInfo(ByVal xmlDocFinacleResponse As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer) As XmlDocument
        Dim xmlDocFinacleRespToIntegraRes As New XmlDocument
        Dim chrStatus As Char
        Try
            Dim strRootElement As String = Me.CreateRootElementForIntegraResponse(xmlDocFinacleRespToIntegraRes, iInterface_Mode)
            Dim xmlPathRoot As XmlElement = xmlDocFinacleRespToIntegraRes.CreateElement(strRootElement)
            xmlDocFinacleRespToIntegraRes.AppendChild(xmlPathRoot)
            Dim xmlHeader As XmlElement = AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlPathRoot, "Header", "")
            Dim xmlData As XmlElement

            AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlHeader, "ExtendedData", "No")

            xmlData = AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlPathRoot, "Data", "")
            Dim strErrorDesc As String = ""

            Dim xmlActCodeList As XmlNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
            If xmlActCodeList.Count > 0 Then
                strErrorDesc = GetErrorDescByRespCode(xmlActCodeList.Item(0).InnerXml)
            End If

            chrStatus = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)
            If chrStatus = "S" Then
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "Status", "S")
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "ErrorDesc", strErrorDesc.Trim())
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "RefNo", xmlDocFinacleResponse.GetElementsByTagName("AuthNum").Item(0).InnerText)
            Else
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "Status", "F")
                AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "ErrorDesc", strErrorDesc)
            End If
        Catch ex As Exception
            Dim strFinacleError As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strFinacleError)
        End Try
        Return xmlDocFinacleRespToIntegraRes
    End Function

    ''' <summary>
    ''' Builds a Status F document with an empty Header. A custom message of three or more
    ''' characters is used as given. Otherwise the description is looked up for the code, and a code
    ''' equal to COMMUNICATIONFAILED in any letter case gets a fixed word placed in front.
    ''' </summary>
    Private Function GenerateErrorXml(ByVal iInterface_Mode As Integer, ByVal ErrorRespCode As String, Optional ByVal strCustomErrorMsg As String = "") As XmlDocument
        Dim xmlDocFinacleRespToIntegraRes As New XmlDocument
        Dim strRootElement As String = Me.CreateRootElementForIntegraResponse(xmlDocFinacleRespToIntegraRes, iInterface_Mode)
        Dim xmlPathRoot As XmlElement = xmlDocFinacleRespToIntegraRes.CreateElement(strRootElement)
        xmlDocFinacleRespToIntegraRes.AppendChild(xmlPathRoot)
        Dim xmlHeader As XmlElement = AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlPathRoot, "Header", "")
        Dim xmlData As XmlElement = AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlPathRoot, "Data", "")
        Dim strErrorDesc As String = ""
        If strCustomErrorMsg.Length > 2 Then
            strErrorDesc = strCustomErrorMsg
        Else

            strErrorDesc = Me.GetErrorDescByRespCode(ErrorRespCode)
            If ErrorRespCode.ToUpper() = "COMMUNICATIONFAILED" Then
                strErrorDesc = "Finacle " + strErrorDesc
            End If
        End If


        AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "Status", "F")
        AddXMLNode(xmlDocFinacleRespToIntegraRes, xmlData, "ErrorDesc", strErrorDesc)
        Return xmlDocFinacleRespToIntegraRes
    End Function

#End Region

#Region "Common Methods "

    ''' <param name="xmlDocFinacleResponse">
    ''' <remarks>
    ''' This method reads requested tag information we use it to read a success info in finacle response. Finacle response gives success code we 
    ''' banks to read the success and replicate the same in Integra format.
    ''' </remarks>
    Private Function GetStatusFinacleResponse(ByVal iInterface_Mode As Integer, ByVal xmlDocFinacleResponse As XmlDocument) As Char
        ' Returns S only when the first ActCode element exists and its trimmed text is 000; a
        ' missing element or any other code gives F.
        Dim chrStatus As Char = "F"
        Dim xmlActCodeList As XmlNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")

        If xmlActCodeList.Count > 0 AndAlso xmlActCodeList.Item(0).InnerText.Trim = "000" Then
            chrStatus = "S"
        End If
        Return chrStatus
    End Function

    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDocfromIntegra As XmlDocument, ByVal strNodePath As String) As String
        'Returns text of node mentioned in path
        'path must start from Parent node of root element
        'e.g. /Request/Authentication/MMID
        Dim strRootNodeName As String = xmlDocfromIntegra.FirstChild.LocalName ' Returns Name of Root node e.g Request
        ' Puts the root element's local name in front of the given path, so root Request and path
        ' /Authentication/MMID give Request/Authentication/MMID. A path that matches nothing
        ' leaves xmlPathNode as Nothing, and reading InnerXml then throws.
        strNodePath = strRootNodeName & strNodePath
        Dim xmlPathNode As XmlNode = xmlDocfromIntegra.SelectSingleNode(strNodePath)
        Return xmlPathNode.InnerXml

    End Function

    ''' <summary>
    ''' Creates the element, appends it to the parent and gives it a text child. Text added this way
    ''' is escaped when the document is written, unlike the string-built messages above.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        ' Create a new elements.
        Dim childNode As XmlElement = xmlDoc.CreateElement(strNode)
        Dim txtElement As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.AppendChild(childNode)
        childNode.AppendChild(txtElement)
        Return childNode
    End Function

    ''' <summary>
    ''' Overload that appends the new element with no children.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String) As XmlElement
        ' Create a new elements.
        Dim childNode As XmlElement = xmlDoc.CreateElement(strNode)
        parentNode.AppendChild(childNode)
        Return childNode
    End Function

    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strAttributeName As String, ByVal strAttributeValue As String) As XmlElement
        ' Create a new elements.
        Dim childNode As XmlElement = xmlDoc.CreateElement(strNode)
        ' The attribute value is set through the DOM, so it is escaped on output.
        childNode.SetAttribute(strAttributeName, strAttributeValue)
        parentNode.AppendChild(childNode)
        Return childNode
    End Function

    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String, ByVal strAttributeName As String, ByVal strAttributeValue As String) As XmlElement
        ' Create a new elements.
        Dim childNode As XmlElement = xmlDoc.CreateElement(strNode)
        Dim txtElement As XmlText = xmlDoc.CreateTextNode(strNodeText)
        ' Same as the overload above, but also adds a text child after the element is attached.
        childNode.SetAttribute(strAttributeName, strAttributeValue)
        parentNode.AppendChild(childNode)
        childNode.AppendChild(txtElement)
        Return childNode
    End Function

    Private Function AddXMLSiblingsNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
        ' Create a new elements.
        Dim childNode As XmlElement = xmlDoc.CreateElement(strNode)
        Dim txtElement As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.ParentNode.InsertAfter(childNode, parentNode)
        childNode.AppendChild(txtElement)
        Return childNode
    End Function

    ''' <summary>
    ''' Returns the same root name, INT_Response_ followed by an empty interface name, for every
    ''' interface mode. Nothing is added to the document passed in; each caller creates and appends
    ''' the root itself.
    ''' </summary>
    Private Function CreateRootElementForIntegraResponse(ByVal xmlDocFinacleRespToIntegraRes As XmlDocument, ByVal iInterface_Mode As Integer) As String
        Dim strInterfaceName As String = ""
        Dim strRootElement As String = "INT_Response_" & strInterfaceName
        Return strRootElement
    End Function

    Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
        Dim strErrorDesc As String = ""
        ' Doubles single quotes so the code stays inside the quoted literal, and treats Nothing as
        ' an empty code.
        sql = "UspGetErrorDesc @RespCode = '" & If(strRespCode, "").Replace("'", "''") & "'"
        ' Creates a fresh NewDal and stores it in objDal, replacing the object the main flow uses
        ' for its later queries.
        objDal = New CommonLib.NewDal
        strErrorDesc = objDal.ExecScalerQuiery(sql)
        Return strErrorDesc
    End Function
    Private Function GetDefaultParametersXML(ByVal iInterface_Mode As Integer) As XmlDocument
        Dim strXMLDefaultParam As String = ""
        ' Asks for this interface's parameter XML with integration type 6.
        sql = "UspGetInterfaceParametersXML @InterfaceID = " & iInterface_Mode & ", @Integration_Type = 6"
        ' Replaces objDal with the instance RequesXmlTransformation uses afterwards.
        objDal = New CommonLib.NewDal
        strXMLDefaultParam = objDal.ExecScalerQuiery(sql)
        Dim xmlDocResult As New XmlDocument
        ' An empty or malformed result makes LoadXml throw. In RequesXmlTransformation that
        ' exception ends in its catch block and an error document.
        xmlDocResult.LoadXml(strXMLDefaultParam)
        Return xmlDocResult
    End Function

#End Region


End Class
