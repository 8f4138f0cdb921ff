' Takes an inbound inquiry document and a request id, builds SOAP envelopes that carry a
' core-banking request as CDATA text, and sends each one through the connector class, then reads
' the stored results back from the database by request id. A client-information request first
' sends one account inquiry, then sends one customer inquiry for each customer id the database
' returns, and merges all stored outputs into one ClientRegistrationData document. A country-code
' request sends a single customer inquiry and wraps its stored output. Progress is kept in the
' database as status updates and numbered request/response XML types, with type 1 holding the
' final merged document and type 2 the first outgoing envelope. Interface parameters, the
' data-access object and the request id are kept in instance fields shared by all methods, so
' calls on one instance overwrite each other's state.
Imports CommonLib
Imports FinacleConnector
Imports CVLIntegration

Public Class clsClientInfoFinacleXMLtransformation

    ''' <summary>
    ''' Holds the last command text built by GetErrorDescByRespCode or GetDefaultParametersXML; each
    ''' of them overwrites it before running its own query.
    ''' </summary>
    Private sql As String
    ''' <summary>
    ''' Shared data-access object, created at declaration and replaced inside GetErrorDescByRespCode
    ''' and GetDefaultParametersXML; the stored-procedure calls in both entry points run on
    ''' whichever instance is current, also for an unsupported interface id.
    ''' </summary>
    Private objDal As New CommonLib.NewDal
    ''' <summary>
    ''' Holds the id of the request currently being processed; both entry points set it from their
    ''' iRequest_Id argument.
    ''' </summary>
    Private iTxnRefNum As Integer
    ''' <summary>
    ''' Status and XML-logging helper; both entry points create a fresh one on entry before writing
    ''' any status.
    ''' </summary>
    Dim objclsDBUpdate As New CommonLib.clsDBUpdate

    Enum DeploymentMode
        Stub
        Testing
        Production
    End Enum


    ''' <summary>
    ''' Interface parameter document loaded by GetDefaultParametersXML; the connector calls and the
    ''' balance-transfer builder read tag values from it, so it must be loaded before either runs
    ''' for the current request.
    ''' </summary>
    Dim xmlFinacleDefaultParam As System.Xml.XmlDocument
    ''' <summary>
    ''' Interface ids as the database knows them; the value is passed straight into
    ''' UspGetInterfaceParametersXML and also selects the branch in each entry point and the
    ''' response root name.
    ''' </summary>
    Enum Interface_Name
        ClientInfo = 75
        AccountBalance = 3
        AccountBalanceTransfer = 6
        CountryCodeForNRI = 80
    End Enum
    ''' <summary>
    ''' Values of the type argument of GetResponseFromFinacleByInterfaceName: 1 for the account
    ''' inquiry that yields customer ids, 2 for each customer inquiry, 3 for the country-code
    ''' inquiry.
    ''' </summary>
    Enum Stage_Name
        ToGetCustID = 1
        CustomerRequestResponse = 2
        CountryCodeForNRI = 3
    End Enum
    ''' <summary>
    ''' Handles a client-information request end to end and returns the last connector response (or
    ''' an error document), while the merged registration document is only stored as XML type 1.
    ''' Inbound XML must contain an AccountNo element for the first envelope. Any exception is
    ''' logged, turned into an error document, stored as type 1 and returned, so callers never see
    ''' the exception itself.
    ''' </summary>
    Function RequesXmlTransformation(ByVal xmlDocIntegraRequest As System.Xml.XmlDocument, _
                                    ByVal iInterface_Mode As Integer, _
                                    ByVal iRequest_Id As Integer) As System.Xml.XmlDocument

        Dim xmlDocFinacleRequest As New System.Xml.XmlDocument

        Dim xmlDocIntegraResponse As New System.Xml.XmlDocument

        Try
            clsWriteErrorLog.WriteLogFilethrd("Inside - clsClientInfoFinacleXMLtransformation-RequesXmlTransformation: ", "", 0, xmlDocIntegraRequest.ToString(), "", "", "")

            'Add in DB
            objclsDBUpdate = New CommonLib.clsDBUpdate
            Dim clsshared As New CommonLib.clsShared
            ' Marks the request as status 2 and stamps Request_ProcessTime before any outbound
            ' call, so a request that fails later still shows it was picked up.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")
            Dim boolrequestxmlfinacletoSLIC As Boolean = True

            iTxnRefNum = iRequest_Id
            Dim strSql As String = "", strStatus As String = ""

            Select Case iInterface_Mode

                ' GetDefaultParametersXML also replaces objDal, which the Usp_GetPackageClientinfo
                ' queries below run on.
                Case Interface_Name.ClientInfo


                    '//Get Default Parameters From DB
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    '//Create Customer Request XML for Integra

                    CreateRequestClientInfoXml(xmlDocFinacleRequest, xmlDocIntegraRequest, Stage_Name.ToGetCustID)
                   
                    ' The first outgoing envelope is stored as XML type 2; the numbered
                    ' customer-inquiry stages below start at 4 so they never overwrite it.
                    objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlDocFinacleRequest.InnerXml)


                    ' Type 1 sends the account inquiry; the request-XML-type argument 3 is ignored
                    ' here because GetResponseFromFinacleByInterfaceName always passes 3 for this
                    ' type.
                    xmlDocIntegraResponse = GetResponseFromFinacleByInterfaceName(xmlDocFinacleRequest, _
                                                                               xmlDocIntegraRequest, _
                                                                               iInterface_Mode, _
                                                                                iRequest_Id, Stage_Name.ToGetCustID, 3)
                    ' Mode 1 returns the rows from the account inquiry; column custid of the first
                    ' row doubles as the outcome marker, and the remaining rows carry one customer
                    ' id each.
                    Dim strSqlgetcustid As String = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id & ",@mode=" & "1"
                    Dim datatget1stpackage As DataTable = objDal.GetTableBySqlQuery(strSqlgetcustid, "tbl1stpackage", 0)
                    ' With no rows, the request is closed as Failed right away; strStatus stays
                    ' empty, so the Else branch further down also runs and writes the same Failed
                    ' status again.
                    If datatget1stpackage.Rows.Count > 0 Then
                        '//If Success Get Response CusID
                        strStatus = datatget1stpackage.Rows(0)("custid").ToString
                    Else
                        '//If fail, Proceed with Request Reset to Integration Backed..
                        Dim stgupdatefailstatus As String = "UspUpdateRequestStatus_clientinfo @Request_ID=" & iRequest_Id & ",@Request_Status=" & "3,@RquestStatusDateTimeColumnName='Request_CompleteTime',@status='Failed'"
                        objDal.GetTableBySqlQuery(stgupdatefailstatus, "tblStatusclientinfo", 0)
                    End If


                    ' Only the literal marker SUCCESS in the first row starts the per-customer
                    ' loop; any other value, including a customer id there, sends control to the
                    ' failure branch.
                    If strStatus = "SUCCESS" Then
                        ' Each customer uses two consecutive type numbers, request then response.
                        ' With two customer ids the requests are stored as types 4 and 6 and the
                        ' responses are requested as types 5 and 7.
                        Dim stage As Integer = 4
                        For Each datarw As DataRow In datatget1stpackage.Rows
                            ' Skips the marker row itself; every other row is treated as a
                            ' customer id to look up.
                            If datarw("custid") <> "SUCCESS" Then


                                Dim strCustidXml As New Text.StringBuilder
                                strCustidXml.Append("<XML>")
                                ' Escape turns characters such as < or & into entities so that
                                ' LoadXml below can parse the one-element document.
                                strCustidXml.Append("<Custid>" & System.Security.SecurityElement.Escape(datarw("custid").ToString) & "</Custid>")

                                strCustidXml.Append("</XML>")
                                ' Replaces the content of the caller's inbound document with the
                                ' single Custid element, because CreateRequestClientInfoXml stage
                                ' 2 looks up Custid by tag name in that document.
                                xmlDocIntegraRequest.LoadXml(strCustidXml.ToString)

                                Dim xmlDocCustomerRequest As New System.Xml.XmlDocument


                                ' xmlDocCustomerRequest is filled in place by the builder; the
                                ' return value is not needed because the same document object is
                                ' changed.
                                CreateRequestClientInfoXml(xmlDocCustomerRequest, xmlDocIntegraRequest, Stage_Name.CustomerRequestResponse)
                                ' Stores this customer's envelope under the current even stage
                                ' number before the counter moves on to the response slot.
                                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, stage, xmlDocCustomerRequest.InnerXml)
                                stage = stage + 1
                                ' Type 2 passes the now-odd stage through as the request XML type,
                                ' and the mode-2 query below reads back the row stored under that
                                ' same number.
                                xmlDocIntegraResponse = GetResponseFromFinacleByInterfaceName(xmlDocCustomerRequest, _
                                                                        xmlDocIntegraRequest, _
                                                                        iInterface_Mode, _
                                                                         iRequest_Id, Stage_Name.CustomerRequestResponse, stage)
                                ' Mode 2 filtered by Request_XML_Type returns the status row for
                                ' exactly this customer's response.
                                Dim strsql2ndpackage As String = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id.ToString & ",@mode=" & "2,@Request_XML_Type=" & stage.ToString
                                Dim datatget2ndpackage As DataTable = objDal.GetTableBySqlQuery(strsql2ndpackage, "tbl2ndpackage", 0)

                                ' Read only while every earlier customer succeeded, so the first
                                ' failure decides the final outcome; a missing status row counts
                                ' as Failed.
                                If strStatus = "SUCCESS" Then
                                    strStatus = "Failed"
                                    If datatget2ndpackage.Rows.Count > 0 Then
                                        '//If Success Get Response CusID
                                        strStatus = datatget2ndpackage.Rows(0)("Status").ToString
                                    End If
                                End If

                                ' Moves past the response slot so the next customer's request
                                ' lands on the next even number.
                                stage = stage + 1

                            End If
                        Next
                    Else
                        ' Reached when the first row is not SUCCESS or when no rows came back; the
                        ' request is closed as Failed, and the consolidation below still runs on
                        ' whatever rows are stored.
                        strStatus = "Failed"
                        Dim stgupdatefailstatus As String = "UspUpdateRequestStatus_clientinfo @Request_ID=" & iRequest_Id & ",@Request_Status=" & "3,@RquestStatusDateTimeColumnName='Request_CompleteTime',@status='Failed'"
                        objDal.GetTableBySqlQuery(stgupdatefailstatus, "tblStatusclientinfo", 0)

                    End If




                ' Any interface id other than ClientInfo is rejected without contacting the
                ' core-banking system; consolidation and the final status update below still run
                ' for this request id.
                Case Else
                    'Raise Error, not supported in current version
                    boolrequestxmlfinacletoSLIC = False
                    clsWriteErrorLog.WriteLogFilethrd("You are calling invalid Interface. : " & iRequest_Id & " in Client info RequestXmlTransformation: ", "", 0, "", "", "", "")
                    ' The message is longer than two characters, so GenerateErrorXml uses it as is
                    ' and skips the error-code lookup.
                    xmlDocIntegraResponse = GenerateErrorXml(iInterface_Mode, 0, "You are calling invalid Interface. Request ID: " & iRequest_Id & " in  Client info RequestXmlTransformation ")
                    'Error Need to be reponsed with Zero Value
            End Select


            '******************Create final xml for Integra *********************
            Dim strSqlconsolidate As String = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id & ",@mode=" & "0"
            ' Mode 0 returns every stored output for the request; the row order from the procedure
            ' decides which holder becomes ClientInfo and which become joint holders.
            Dim dataTbl0 As DataTable = objDal.GetTableBySqlQuery(strSqlconsolidate, "tblConsolidate", 0)
            Dim strxmlconsolidate As New Text.StringBuilder
            strxmlconsolidate.Append("<ClientRegistrationData>")
            If dataTbl0.Rows.Count > 0 Then
                Dim counter As Integer = 0
                ' Rows of type 3 become AccountInfo; the first row of any other type becomes
                ' ClientInfo and later ones JtHolder1, JtHolder2 and so on. Example: rows typed 3,
                ' 5, 7, 9 produce AccountInfo, ClientInfo, JtHolder1, JtHolder2. The counter is
                ' shared, so AccountInfo rows do not shift the numbering.
                For Each rowdata1 As DataRow In dataTbl0.Rows
                    If rowdata1("Request_XML_Type") = "3" Then
                        strxmlconsolidate.Append("<AccountInfo>")
                        ' RequestOutput is appended as raw markup, not escaped, so each stored
                        ' output must already be well-formed XML for the merged text to be usable.
                        strxmlconsolidate.Append(rowdata1("RequestOutput").ToString)
                        strxmlconsolidate.Append("</AccountInfo>")
                    ElseIf counter > 0 Then
                        strxmlconsolidate.Append("<JtHolder" & counter.ToString & ">")
                        strxmlconsolidate.Append(rowdata1("RequestOutput").ToString)
                        strxmlconsolidate.Append("</JtHolder" & counter.ToString & ">")
                        counter = counter + 1
                    Else
                        strxmlconsolidate.Append("<ClientInfo>")
                        strxmlconsolidate.Append(rowdata1("RequestOutput").ToString)
                        strxmlconsolidate.Append("</ClientInfo>")
                        counter = counter + 1
                    End If

                Next
            Else
                ' With no stored rows the element holds only this text, and it is still saved as
                ' the type 1 document.
                strxmlconsolidate.Append("No data")

            End If

            strxmlconsolidate.Append("</ClientRegistrationData>")
            'Save complete consolidation xml in Request Profile
            clsWriteErrorLog.WriteLogFilethrd("Full consolidate xml: " & strxmlconsolidate.ToString, "", 0, "", "", "", "")
            ' XML type 1 holds the final merged document for the request, saved as a string.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, strxmlconsolidate.ToString)

            ' Only the exact upper-case SUCCESS, whether from the marker row or the customer
            ' statuses, maps to Success; every other value, including an empty one, is written as
            ' Failed.
            If strStatus = "SUCCESS" Then
                strStatus = "Success"
            Else
                strStatus = "Failed"
            End If
            Dim stgupdatesucessstatus As String = "UspUpdateRequestStatus_clientinfo @Request_ID=" & iRequest_Id & ",@Request_Status=" & "3,@RquestStatusDateTimeColumnName='Request_CompleteTime',@status='" & strStatus & "'"
            objDal.GetTableBySqlQuery(stgupdatesucessstatus, "tblStatusclientinfo", 0)
            clsWriteErrorLog.WriteLogFilethrd("Processing Complete : " & iRequest_Id & " in Client info  RequestXmlTransformation: ", "", 0, "", "", "", "")
            ' Returns the document from the last connector call, or the invalid-interface error
            ' document, not the merged registration XML saved above.
            Return xmlDocIntegraResponse
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - RequesXmlTransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            ' Error code 0 with a long custom message, so the error text comes from the message
            ' and no database lookup happens.
            xmlDocIntegraResponse = GenerateErrorXml(iInterface_Mode, 0, "Internal Error, please check error log for more details")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocIntegraResponse.InnerXml)
            Return xmlDocIntegraResponse
        End Try

    End Function


    ''' <summary>
    ''' Handles a country-code inquiry: one customer inquiry keyed by the inbound InfinityID, then
    ''' the first stored output is wrapped in CustomerPacketResponse and saved as XML type 1. It
    ''' returns the connector response or an error document, and any exception is turned into a
    ''' stored error document.
    ''' </summary>
    Function RequesXmlTransformation_CountryCodeNRI(ByVal xmlDocIntegraRequest As System.Xml.XmlDocument, _
                                    ByVal iInterface_Mode As Integer, _
                                    ByVal iRequest_Id As Integer) As System.Xml.XmlDocument

        Dim xmlDocFinacleRequest As New System.Xml.XmlDocument
        Dim xmlDocIntegraResponse As New System.Xml.XmlDocument
        Try
            clsWriteErrorLog.WriteLogFilethrd("Inside - clsClientInfoFinacleXMLtransformation-RequesXmlTransformation_CountryCodeNRI() : ", "", 0, xmlDocIntegraRequest.ToString(), "", "", "")

            'Add in DB
            objclsDBUpdate = New CommonLib.clsDBUpdate
            Dim clsshared As New CommonLib.clsShared
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")
            Dim boolrequestxmlfinacletoSLIC As Boolean = True

            iTxnRefNum = iRequest_Id


            Select Case iInterface_Mode

                ' Loads interface parameters for id 80 before building, because the connector call
                ' below reads them from the shared field.
                Case Interface_Name.CountryCodeForNRI


                    '//Get Default Parameters From DB
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    '//Create Customer Request XML for Integra

                    CreateRequestClientInfoXml(xmlDocFinacleRequest, xmlDocIntegraRequest, Stage_Name.CountryCodeForNRI)

                Case Else
                    'Raise Error, not supported in current version
                    boolrequestxmlfinacletoSLIC = False
            End Select

            ' The flag lets the invalid-interface case skip both saving the envelope and calling
            ' out, while consolidation still runs.
            If boolrequestxmlfinacletoSLIC = True Then
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlDocFinacleRequest.InnerXml)
                ' Type 3 with request XML type 3, so the stored response is the type 3 row the
                ' consolidation below looks for.
                xmlDocIntegraResponse = GetResponseFromFinacleByInterfaceName(xmlDocFinacleRequest, _
                                                                           xmlDocIntegraRequest, _
                                                                           iInterface_Mode, _
                                                                            iRequest_Id, Stage_Name.CountryCodeForNRI, 3)

            Else
                clsWriteErrorLog.WriteLogFilethrd("You are calling invalid Interface. : " & iRequest_Id & " in Customer Packet RequesXmlTransformation_CountryCodeNRI: ", "", 0, "", "", "", "")
                ' An empty error code with a long custom message still yields a Status F document
                ' carrying that message.
                xmlDocIntegraResponse = GenerateErrorXml(iInterface_Mode, "", "You are calling invalid Interface.")
            End If

            Dim strSqlconsolidatecp As String = "Usp_GetPackageClientinfo @Request_ID=" & iRequest_Id & ",@mode=" & "0"
            Dim datatableresponse_cp As DataTable = objDal.GetTableBySqlQuery(strSqlconsolidatecp, "tblCustomerPacket", 0)

            Dim strxmlconsolidate_cp As New Text.StringBuilder
            strxmlconsolidate_cp.Append("<CustomerPacketResponse>")

            If datatableresponse_cp.Rows.Count > 0 Then
                ' Only the first row is considered; if its type is not 3, CustomerPacketResponse
                ' is saved empty rather than reading further rows.
                If datatableresponse_cp.Rows(0)("Request_XML_Type") = "3" Then
                    strxmlconsolidate_cp.Append(datatableresponse_cp.Rows(0)("RequestOutput").ToString)
                End If
            Else
                strxmlconsolidate_cp.Append("No data")

            End If

            strxmlconsolidate_cp.Append("</CustomerPacketResponse>")
            'Save complete consolidation xml in Request Profile
            clsWriteErrorLog.WriteLogFilethrd("Final xml for Request Id - " & iRequest_Id & " : " & strxmlconsolidate_cp.ToString, "", 0, "", "", "", "")
            ' Overwrites XML type 1 with the wrapped output, the same slot the catch block uses
            ' for the error document.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, strxmlconsolidate_cp.ToString)
            ' The request is closed with status 3 whatever the outcome; unlike the client-info
            ' flow, no Success or Failed text is written here.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 3, "Request_CompleteTime")
            clsWriteErrorLog.WriteLogFilethrd("Processing Complete : " & iRequest_Id & " in Customer Packet RequesXmlTransformation_CountryCodeNRI: ", "", 0, "", "", "", "")
            Return xmlDocIntegraResponse


        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error in RequesXmlTransformation_CountryCodeNRI() - RequesXmlTransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            xmlDocIntegraResponse = GenerateErrorXml(iInterface_Mode, 0, "Internal Error, please check error log for more details")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocIntegraResponse.InnerXml)
            Return xmlDocIntegraResponse
        End Try

    End Function

    ''' <summary>
    ''' Appends the current local time as yyyyMMddHHmmss, so account 1234 gives 1234 followed by 14
    ''' digits; the same input within one second gives the same id.
    ''' </summary>
    Function generateID(ByVal number As String) As String

        Return number & DateTime.Now.ToString("yyyyMMddHHmmss")

    End Function
#Region "Request Transformation - Integra XML to Finacle XML"
    ''' <summary>
    ''' To Create Finacle XML for Inquiry request
    ''' </summary>
    Private Function CreateRequestClientInfoXml(ByVal xmlDocFinacleRequest As System.Xml.XmlDocument, _
                                                ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal StageName As Integer) As System.Xml.XmlDocument
        ' Fills the passed document in place with one of three fixed SOAP envelopes and also
        ' returns it. Stage 1 requires an AccountNo element in the inbound document, stage 2
        ' requires Custid and stage 3 requires InfinityID; a missing element or any other stage
        ' value makes LoadXml or Item(0) throw, and the exception is logged and rethrown to the
        ' caller.
        Try
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestClientInfoXml: ", "Start", "1", "StageName" & StageName.ToString, "", "", "")

            Dim sFinacleXML As New Text.StringBuilder

            ' Stage 1 is the account-number script request; stages 2 and 3 are both customer
            ' inquiries and differ only in which inbound tag supplies the customer id.
            Select Case StageName
                Case Stage_Name.ToGetCustID
                    ' The envelope is built as plain text with single-quoted attributes; the outer
                    ' SOAP part is parsed by LoadXml at the end, while the inner request travels
                    ' as text.
                    sFinacleXML.Append(" <soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:web='http://webservice.fiusb.ci.infosys.com'>")
                    sFinacleXML.Append("  <soapenv:Header/>")
                    sFinacleXML.Append(" <soapenv:Body>")
                    sFinacleXML.Append(" <web:executeService>")
                    sFinacleXML.Append(" <arg_0_0>")
                    ' The inner request with its own XML declaration sits inside CDATA, so it is
                    ' passed as the text of arg_0_0 rather than as child elements; the
                    ' core-banking markup it contains is never parsed here.
                    sFinacleXML.Append("<![CDATA[")
                    sFinacleXML.Append("<?xml version='1.0' encoding='UTF-8'?>")
                    sFinacleXML.Append(" <FIXML xsi:schemaLocation='http://www.finacle.com/fixml executeFinacleScript.xsd' xmlns='http://www.finacle.com/fixml' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>")
                    sFinacleXML.Append("<Header>")
                    sFinacleXML.Append(" <RequestHeader>")
                    sFinacleXML.Append("  <MessageKey>")
                    ' The request id is a fixed prefix, the account number and the current
                    ' timestamp; Escape keeps account values with markup characters from breaking
                    ' the text.
                    sFinacleXML.Append(" <RequestUUID>INTEGRA_" & System.Security.SecurityElement.Escape(generateID(xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText)) & "</RequestUUID>")
                    sFinacleXML.Append("  <ServiceRequestId>executeFinacleScript</ServiceRequestId>")
                    sFinacleXML.Append("  <ServiceRequestVersion>10.2</ServiceRequestVersion>")
                    sFinacleXML.Append("  <ChannelId>IPL</ChannelId>")
                    sFinacleXML.Append("   <LanguageId></LanguageId>")
                    sFinacleXML.Append("  </MessageKey>")
                    sFinacleXML.Append(" <RequestMessageInfo>")
                    sFinacleXML.Append(" <BankId>BM3</BankId>")
                    sFinacleXML.Append("<TimeZone></TimeZone>")
                    sFinacleXML.Append(" <EntityId></EntityId>")
                    sFinacleXML.Append(" <EntityType></EntityType>")
                    sFinacleXML.Append(" <ArmCorrelationId></ArmCorrelationId>")
                    ' The round-trip format starts yyyy-MM-ddTHH:mm:ss.fffffff, and the first 23
                    ' characters keep it down to milliseconds, dropping the remaining fraction
                    ' digits and the offset.
                    sFinacleXML.Append("<MessageDateTime>" & DateTime.Now.ToString("o").Substring(0, 23) & "</MessageDateTime>")
                    sFinacleXML.Append("</RequestMessageInfo>")
                    sFinacleXML.Append(" <Security>")
                    sFinacleXML.Append(" <Token>")
                    sFinacleXML.Append(" <PasswordToken>")
                    sFinacleXML.Append("<UserId></UserId>")
                    sFinacleXML.Append(" <Password></Password>")
                    sFinacleXML.Append("</PasswordToken>")
                    sFinacleXML.Append("</Token>")
                    sFinacleXML.Append("<FICertToken></FICertToken>")
                    sFinacleXML.Append("<RealUserLoginSessionId></RealUserLoginSessionId>")
                    sFinacleXML.Append(" <RealUser></RealUser>")
                    sFinacleXML.Append(" <RealUserPwd></RealUserPwd>")
                    sFinacleXML.Append(" <SSOTransferToken></SSOTransferToken>")
                    sFinacleXML.Append(" </Security>")
                    sFinacleXML.Append(" </RequestHeader>")
                    sFinacleXML.Append("</Header>")
                    sFinacleXML.Append(" <Body>")
                    sFinacleXML.Append("<executeFinacleScriptRequest>")
                    sFinacleXML.Append(" <ExecuteFinacleScriptInputVO>")
                    sFinacleXML.Append("  <requestId>FI_Integra_AcctInq.scr</requestId>  ")
                    sFinacleXML.Append(" </ExecuteFinacleScriptInputVO>")
                    sFinacleXML.Append(" <executeFinacleScript_CustomData>")
                    ' Inside CDATA the escaped entities stay as literal text, so the receiver sees
                    ' the escaped form of any special character in the account number.
                    sFinacleXML.Append("  <acctno>" & System.Security.SecurityElement.Escape(xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText) & "</acctno>  ")
                    sFinacleXML.Append(" </executeFinacleScript_CustomData>")
                    sFinacleXML.Append(" </executeFinacleScriptRequest>")
                    sFinacleXML.Append(" </Body>")
                    sFinacleXML.Append(" </FIXML>")
                    sFinacleXML.Append("    ]]>")
                    sFinacleXML.Append(" </arg_0_0>")
                    sFinacleXML.Append("  </web:executeService>")
                    sFinacleXML.Append("  </soapenv:Body>")
                    sFinacleXML.Append(" </soapenv:Envelope>")

                ' Customer inquiry built from the one-element Custid document that
                ' RequesXmlTransformation writes into xmlComeFromIntegra for each customer.
                Case Stage_Name.CustomerRequestResponse
                    sFinacleXML.Append(" <soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:web='http://webservice.fiusb.ci.infosys.com'>")
                    sFinacleXML.Append("  <soapenv:Header/>")
                    sFinacleXML.Append(" <soapenv:Body>")
                    sFinacleXML.Append(" <web:executeService>")
                    sFinacleXML.Append(" <arg_0_0>")
                    sFinacleXML.Append("<![CDATA[")
                    sFinacleXML.Append("<?xml version='1.0' encoding='UTF-8'?>")
                    sFinacleXML.Append("<FIXML xsi:schemaLocation='http://www.finacle.com/fixml RetCustInq.xsd' xmlns='http://www.finacle.com/fixml' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>")
                    sFinacleXML.Append("<Header>")
                    sFinacleXML.Append("<RequestHeader>")
                    sFinacleXML.Append(" <MessageKey>")
                    ' The same customer id supplies both the request id prefix and the CustId body
                    ' value below.
                    sFinacleXML.Append("  <RequestUUID>INTEGRA_" & System.Security.SecurityElement.Escape(generateID(xmlComeFromIntegra.GetElementsByTagName("Custid").Item(0).InnerText)) & "</RequestUUID>")
                    sFinacleXML.Append("  <ServiceRequestId>RetCustInq</ServiceRequestId> ")
                    sFinacleXML.Append("  <ServiceRequestVersion>10.2</ServiceRequestVersion> ")
                    sFinacleXML.Append("  <ChannelId>IPL</ChannelId>")
                    sFinacleXML.Append("  <LanguageId></LanguageId>")
                    sFinacleXML.Append("</MessageKey>")
                    sFinacleXML.Append(" <RequestMessageInfo>")
                    sFinacleXML.Append(" <BankId>BM3</BankId> ")
                    sFinacleXML.Append(" <TimeZone></TimeZone>")
                    sFinacleXML.Append(" <EntityId></EntityId>")
                    sFinacleXML.Append("  <EntityType></EntityType>")
                    sFinacleXML.Append("  <ArmCorrelationId></ArmCorrelationId>")
                    sFinacleXML.Append("  <MessageDateTime>" & DateTime.Now.ToString("o").Substring(0, 23) & "</MessageDateTime> ")
                    sFinacleXML.Append(" </RequestMessageInfo>")
                    sFinacleXML.Append(" <Security>")
                    sFinacleXML.Append(" <Token>")
                    sFinacleXML.Append(" <PasswordToken>")
                    sFinacleXML.Append("   <UserId></UserId>")
                    sFinacleXML.Append("   <Password></Password>")
                    sFinacleXML.Append("  </PasswordToken>")
                    sFinacleXML.Append(" </Token>")
                    sFinacleXML.Append(" <FICertToken></FICertToken>")
                    sFinacleXML.Append("  <RealUserLoginSessionId></RealUserLoginSessionId>")
                    sFinacleXML.Append("  <RealUser></RealUser>")
                    sFinacleXML.Append(" <RealUserPwd></RealUserPwd>")
                    sFinacleXML.Append("  <SSOTransferToken></SSOTransferToken>")
                    sFinacleXML.Append(" </Security>")
                    sFinacleXML.Append("</RequestHeader>")
                    sFinacleXML.Append(" </Header>")
                    sFinacleXML.Append(" <Body>")
                    sFinacleXML.Append(" <RetCustInqRequest>")
                    sFinacleXML.Append("  <RetCustInqRq>")
                    sFinacleXML.Append("    <CustId>" & System.Security.SecurityElement.Escape(xmlComeFromIntegra.GetElementsByTagName("Custid").Item(0).InnerText) & "</CustId> ")
                    sFinacleXML.Append("  </RetCustInqRq>")
                    sFinacleXML.Append(" </RetCustInqRequest>")
                    sFinacleXML.Append("  </Body>")
                    sFinacleXML.Append(" </FIXML>")
                    sFinacleXML.Append("    ]]>")
                    sFinacleXML.Append(" </arg_0_0>")
                    sFinacleXML.Append("  </web:executeService>")
                    sFinacleXML.Append("  </soapenv:Body>")
                    sFinacleXML.Append(" </soapenv:Envelope>")

                ' Same customer inquiry as stage 2, but the id is read from the inbound InfinityID
                ' element of the country-code request.
                Case Stage_Name.CountryCodeForNRI
                    sFinacleXML.Append(" <soapenv:Envelope xmlns:soapenv='http://schemas.xmlsoap.org/soap/envelope/' xmlns:web='http://webservice.fiusb.ci.infosys.com'>")
                    sFinacleXML.Append("  <soapenv:Header/>")
                    sFinacleXML.Append(" <soapenv:Body>")
                    sFinacleXML.Append(" <web:executeService>")
                    sFinacleXML.Append(" <arg_0_0>")
                    sFinacleXML.Append("<![CDATA[")
                    sFinacleXML.Append("<?xml version='1.0' encoding='UTF-8'?>")
                    sFinacleXML.Append("<FIXML xsi:schemaLocation='http://www.finacle.com/fixml RetCustInq.xsd' xmlns='http://www.finacle.com/fixml' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>")
                    sFinacleXML.Append("<Header>")
                    sFinacleXML.Append("<RequestHeader>")
                    sFinacleXML.Append(" <MessageKey>")
                    ' InfinityID also becomes the CustId value in the body below, so it must be a
                    ' value the customer inquiry accepts.
                    sFinacleXML.Append("  <RequestUUID>INTEGRA_" & System.Security.SecurityElement.Escape(generateID(xmlComeFromIntegra.GetElementsByTagName("InfinityID").Item(0).InnerText)) & "</RequestUUID>")
                    sFinacleXML.Append("  <ServiceRequestId>RetCustInq</ServiceRequestId> ")
                    sFinacleXML.Append("  <ServiceRequestVersion>10.2</ServiceRequestVersion> ")
                    sFinacleXML.Append("  <ChannelId>IPL</ChannelId>")
                    sFinacleXML.Append("  <LanguageId></LanguageId>")
                    sFinacleXML.Append("</MessageKey>")
                    sFinacleXML.Append(" <RequestMessageInfo>")
                    sFinacleXML.Append(" <BankId>BM3</BankId> ")
                    sFinacleXML.Append(" <TimeZone></TimeZone>")
                    sFinacleXML.Append(" <EntityId></EntityId>")
                    sFinacleXML.Append("  <EntityType></EntityType>")
                    sFinacleXML.Append("  <ArmCorrelationId></ArmCorrelationId>")
                    sFinacleXML.Append("  <MessageDateTime>" & DateTime.Now.ToString("o").Substring(0, 23) & "</MessageDateTime> ")
                    sFinacleXML.Append(" </RequestMessageInfo>")
                    sFinacleXML.Append(" <Security>")
                    sFinacleXML.Append(" <Token>")
                    sFinacleXML.Append(" <PasswordToken>")
                    sFinacleXML.Append("   <UserId></UserId>")
                    sFinacleXML.Append("   <Password></Password>")
                    sFinacleXML.Append("  </PasswordToken>")
                    sFinacleXML.Append(" </Token>")
                    sFinacleXML.Append(" <FICertToken></FICertToken>")
                    sFinacleXML.Append("  <RealUserLoginSessionId></RealUserLoginSessionId>")
                    sFinacleXML.Append("  <RealUser></RealUser>")
                    sFinacleXML.Append(" <RealUserPwd></RealUserPwd>")
                    sFinacleXML.Append("  <SSOTransferToken></SSOTransferToken>")
                    sFinacleXML.Append(" </Security>")
                    sFinacleXML.Append("</RequestHeader>")
                    sFinacleXML.Append(" </Header>")
                    sFinacleXML.Append(" <Body>")
                    sFinacleXML.Append(" <RetCustInqRequest>")
                    sFinacleXML.Append("  <RetCustInqRq>")
                    sFinacleXML.Append("    <CustId>" & System.Security.SecurityElement.Escape(xmlComeFromIntegra.GetElementsByTagName("InfinityID").Item(0).InnerText) & "</CustId> ")
                    sFinacleXML.Append("  </RetCustInqRq>")
                    sFinacleXML.Append(" </RetCustInqRequest>")
                    sFinacleXML.Append("  </Body>")
                    sFinacleXML.Append(" </FIXML>")
                    sFinacleXML.Append("    ]]>")
                    sFinacleXML.Append(" </arg_0_0>")
                    sFinacleXML.Append("  </web:executeService>")
                    sFinacleXML.Append("  </soapenv:Body>")
                    sFinacleXML.Append(" </soapenv:Envelope>")

            End Select

            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestClientInfoXml: ", "StackTrace : " & sFinacleXML.ToString, "15", "Step 15", "", "", "")

            ' Replaces any content the passed document held; callers rely on this in-place load
            ' rather than on the return value.
            xmlDocFinacleRequest.LoadXml(sFinacleXML.ToString())

            Return xmlDocFinacleRequest
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestClientInfoXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestClientInfoXml: ", "", "", xmlDocFinacleRequest.OuterXml, "", "", "")
            ' The partially built document has already been logged, so the caller's catch only
            ' needs to build the error response.
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' To Create Finacle XML for Account Balance Transfer request
    ''' </summary>
    Private Function CreateRequestAccountBalanceTransferXml(ByVal xmlDocFinacleRequest As System.Xml.XmlDocument, _
                                             ByVal xmlComeFromIntegra As System.Xml.XmlDocument, _
                                             ByVal iInterface_Mode As Integer, _
                                             ByVal iRequest_Id As Integer) As System.Xml.XmlDocument
        ' Builds a flat XML document of named fields, each with fixed descriptive attributes, for
        ' a balance-transfer posting. It reads TxnCode, Orderno, AccountNo, TxnAmount and
        ' Narration from the inbound document and prefixes and lengths from
        ' xmlFinacleDefaultParam, which must already be loaded. The passed document must have no
        ' root element yet, because a second root makes AppendChild throw.
        Try
            'Create Root Element
            Dim xmlElemRoot As System.Xml.XmlElement
            xmlElemRoot = xmlDocFinacleRequest.CreateElement("XML")
            xmlDocFinacleRequest.AppendChild(xmlElemRoot)
            Dim strTxnCode As String = String.Empty
            Dim iOrderNo As Long = 0
            'Changes
            strTxnCode = xmlComeFromIntegra.GetElementsByTagName("TxnCode")(0).InnerText
            iOrderNo = CLng(xmlComeFromIntegra.GetElementsByTagName("Orderno")(0).InnerText)
            Dim cldal As New NewDal
            Dim sqlcmd As String = String.Empty
            Dim dtCuSTID As New DataTable
            Dim strSegment As String = String.Empty
            Dim strCustId As String = String.Empty
            Dim strAccNum As String = ""
            Dim boolIsPositive As Boolean
            ' Orderno must parse as a number or CLng throws before this query; the first returned
            ' row supplies the scheme bank account codes.
            sqlcmd = "uspgetAMCSchemeDetails " & iOrderNo
            dtCuSTID = cldal.GetTableBySqlQuery(sqlcmd, "OrderDetails", 0)
            If Not dtCuSTID Is Nothing Then
                If dtCuSTID.Rows.Count > 0 Then
                    ' MF keeps the inbound account number as the customer id.
                    If strTxnCode.ToUpper = "MF" Then
                        strCustId = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                        strSegment = CStr(dtCuSTID.Rows(0)("ChannelBankAccCode"))
                        strAccNum = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                        ' Account number is prefix, a run of spaces, the first four customer-id
                        ' characters, another run of spaces, then the whole customer id. Example:
                        ' prefix AB, lengths 1 and 2, id 123456789 give AB, one space, 1234, two
                        ' spaces, 123456789.
                        strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                        If strCustId <> "" Then
                            ' A non-empty customer id shorter than four characters makes Substring
                            ' throw; an empty id skips this part and leaves only prefix and
                            ' spaces.
                            strAccNum = strAccNum & strCustId.Substring(0, 4)
                        End If
                        strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                        strAccNum = strAccNum & strCustId
                    ElseIf strTxnCode.ToUpper = "MF-AMC" Then
                        strSegment = CStr(dtCuSTID.Rows(0)("ChannelBankAccCode"))
                        strCustId = CStr(dtCuSTID.Rows(0)("AmcSchemeBankAccCode"))
                        ' Unlike the other branches, this layout starts with two spaces before the
                        ' prefix.
                        strAccNum = New String(" "c, 2) & xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                        strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                        If strCustId <> "" Then
                            strAccNum = strAccNum & strCustId.Substring(0, 4)
                        End If
                        strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                        strAccNum = strAccNum & strCustId
                    End If
                Else
                    ' No order rows means the same layout as MF built from AccountNo; TxnCode
                    ' still decides below whether ProcCode and AccNum are written.
                    strCustId = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                    strAccNum = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                    strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                    If strCustId <> "" Then
                        strAccNum = strAccNum & strCustId.Substring(0, 4)
                    End If
                    strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                    strAccNum = strAccNum & strCustId
                End If
            Else
                ' Same fallback when the query returns no table at all.
                strCustId = xmlComeFromIntegra.GetElementsByTagName("AccountNo")(0).InnerText
                strAccNum = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdPrefix")(0).InnerText
                strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdFirstSpaceLen")(0).InnerText))
                If strCustId <> "" Then
                    strAccNum = strAccNum & strCustId.Substring(0, 4)
                End If
                strAccNum = strAccNum & New String(" "c, CInt(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdSecondSpaceLen")(0).InnerText))
                strAccNum = strAccNum & strCustId
            End If
            clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & strAccNum, "1", "Step1", "", "", "")
            ' Amount
            Dim iAmount As Double = 0
            ' An unparseable or empty amount leaves iAmount at 0 rather than failing.
            Double.TryParse(xmlComeFromIntegra.GetElementsByTagName("TxnAmount").Item(0).InnerText, iAmount)
            boolIsPositive = iAmount > 0
            ' Positive amounts are scaled by 100, so 250.5 becomes 25050; zero and negative
            ' amounts are sent unscaled.
            If boolIsPositive Then iAmount = iAmount * 100
            Dim sFinacleXML As New Text.StringBuilder
            Try
                ' Each field element repeats a fixed attribute set copied verbatim; only the
                ' element text varies per request, and values are escaped so the fragment parses.
                sFinacleXML.Append("<MessageType DEFAULT=""1200"" DT=""numeric"" LSP=""0"" MNL=""4"" MXL=""4"" PL=""4"" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(xmlFinacleDefaultParam.GetElementsByTagName("MessageType")(0).InnerText) & "</MessageType>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "2", "Step 2", "", "", "")

                sFinacleXML.Append("<CustID DT=""numeric"" IND=""2"" LSP=""2"" MNL=""12"" MXL=""19"" PL=""19"" PRE=""optional"">" & System.Security.SecurityElement.Escape(strCustId) & "</CustID>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "3", "Step 3", "", "", "")
                ' MF takes its processing code from the interface parameters, while MF-AMC always
                ' sends the literal 490000.
                If strTxnCode.ToUpper = "MF" Then
                    sFinacleXML.Append("<ProcCode DEFAULT=""480000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(xmlFinacleDefaultParam.GetElementsByTagName("ProcCode")(0).InnerText) & "</ProcCode>")
                ElseIf strTxnCode.ToUpper = "MF-AMC" Then
                    sFinacleXML.Append("<ProcCode DEFAULT=""490000"" DT=""numeric"" IND=""3"" LSP=""0"" MNL=""6"" MXL=""6"" PL=""6"" PRE=""mandatory"">490000</ProcCode>")
                End If
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "4", "Step 4", "", "", "")
                ' The amount is written with Double.ToString, so any fraction left after scaling
                ' appears with a decimal separator in the field.
                sFinacleXML.Append("<TRANAMT DT=""numeric"" IND=""4"" LSP=""0"" MNL=""16"" MXL=""16"" PL=""16"" PRE=""mandatory"">" & iAmount.ToString & "</TRANAMT>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "5", "Step 5", "", "", "")
                'For PDC Scenario
                sFinacleXML.Append("<AuthNum DT=""alphabetnumericspaces"" IND=""11"" LSP=""0"" MNL=""12"" MXL=""12"" PL=""12"" PRE=""mandatory"">" & iRequest_Id.ToString.PadLeft(12, "0"c) & "</AuthNum>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "6", "Step 6", "", "", "")
                ' HH is the 24-hour hour, so 15:30:45 is written as 153045 after the date digits.
                sFinacleXML.Append("<LocalTxnDtTime DT=""numeric"" IND=""12"" LSP=""0"" MNL=""14"" MXL=""14"" PL=""14"" PRE=""mandatory"">" & DateTime.Now.ToString("yyyyMMddHHmmss") & "</LocalTxnDtTime>") ' for PDC, 
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "7", "Step 7", "", "", "")
                sFinacleXML.Append("<CaptureDt DT=""date"" IND=""17"" LSP=""0"" MNL=""8"" MXL=""8"" PL=""8"" PRE=""mandatory"">" & DateTime.Now.ToString("yyyyMMdd") & "</CaptureDt>") ' for PDC, 
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "8", "Step 8", "", "", "")

                sFinacleXML.Append("<FuncCode DT=""numeric"" IND=""24"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(xmlFinacleDefaultParam.GetElementsByTagName("FuncCode").Item(0).InnerText) & "</FuncCode>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "9", "Step 9", "", "", "")

                sFinacleXML.Append("<AcqInstIdenCode DT=""numeric"" IND=""32"" LSP=""2"" MNL=""1"" MXL=""11"" PL=""6"" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(xmlFinacleDefaultParam.GetElementsByTagName("AcqInstIdenCode").Item(0).InnerText) & "</AcqInstIdenCode>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "10", "Step 10", "", "", "")

                sFinacleXML.Append("<INR DT=""alphabet"" IND=""49"" LSP=""0"" MNL=""3"" MXL=""3"" PL=""3"" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(xmlFinacleDefaultParam.GetElementsByTagName("CurDef").Item(0).InnerText) & "</INR>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "11", "Step 11", "", "", "")
                'Changes
                If strTxnCode.ToUpper = "MF" Then
                    ' MF and MF-AMC send the same account-number value under different IND
                    ' attributes, 102 and 103.
                    sFinacleXML.Append("<AccNum DT=""alphabetnumericspaces"" IND=""102"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(strAccNum) & "</AccNum>")
                ElseIf strTxnCode.ToUpper = "MF-AMC" Then
                    sFinacleXML.Append("<AccNum DT=""alphabetnumericspaces"" IND=""103"" LSP=""2"" MNL=""1"" MXL=""38"" PL="""" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(strAccNum) & "</AccNum>")
                End If
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "12", "Step 12", "", "", "")

                sFinacleXML.Append("<DeliveryChannelCtrlID DT=""alphabetnumericspecial"" IND=""123"" LSP=""3"" MNL=""1"" MXL=""999"" PL=""3"" PRE=""mandatory"">" & System.Security.SecurityElement.Escape(xmlFinacleDefaultParam.GetElementsByTagName("DeliveryChannelCtrlID")(0).InnerText) & "</DeliveryChannelCtrlID>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "13", "Step 13", "", "", "")

                ' Narration is required in the inbound document; a missing element makes Item(0)
                ' fail and the inner catch logs the partial fragment.
                sFinacleXML.Append("<AddnDataPvt125 MXL=""999"" MNL=""1"" DT=""alphabetnumericspecialspaces"" PL=""720"" LSP=""3"" IND=""125"" PRE=""optional"">" & System.Security.SecurityElement.Escape(xmlComeFromIntegra.GetElementsByTagName("Narration")(0).InnerText) & "</AddnDataPvt125>")
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "14", "Step 14", "", "", "")
                ' Setting InnerXml parses the concatenated fragment under the XML root, which is
                ' why every variable value above is escaped first.
                xmlElemRoot.InnerXml = sFinacleXML.ToString
                clsWriteErrorLog.WriteLogFilethrd("Msg-CreateRequestDataBlockAccountBalanceTransferXml: ", "StackTrace : " & sFinacleXML.ToString, "15", "Step 15", "", "", "")
            Catch ex As Exception
                clsWriteErrorLog.WriteLogFilethrd("Error - CreateRequestDataBlockAccountBalanceTransferXml: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, sFinacleXML.ToString, "", "")
                Throw ex
            End Try
            Return xmlDocFinacleRequest
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Response Recievd From finacle"
    ''' <summary>
    ''' To Branch by Interface request Name
    ''' </summary>
    Private Function GetResponseFromFinacleByInterfaceName(ByVal xmlDocFinacleRequest As System.Xml.XmlDocument, _
                                              ByVal xmlComeFromIntegra As System.Xml.XmlDocument, _
                                              ByVal iInterface_Mode As Integer, _
                                              ByVal iRequest_Id As Integer, _
                                              ByVal type As Integer, _
                                              ByVal requestxmltype As Integer) _
                                                                             As System.Xml.XmlDocument
        ' Sends a built envelope through a new connector instance, passing the shared interface
        ' parameters, and returns the connector's response document. Type decides the stage; an
        ' unknown type returns an empty document. Any exception becomes an error document with the
        ' communication-failure code instead of being rethrown.
        Dim xmlDocFinacleResponse As New System.Xml.XmlDocument

        '/Initialize the Instance for Connector
        Dim objFinacleConnector As New clsFinacleConnector
        Try

            clsWriteErrorLog.WriteLogFilethrd("Inside - GetResponseFromFinacleByInterfaceName-RequesXmlTransformation: requestid " & iRequest_Id.ToString & " type=" & type.ToString, "", 0, xmlDocFinacleRequest.InnerXml, "", "", "")
            ' Compared against the Stage_Name values that the callers pass.
            Select Case type

                Case Stage_Name.ToGetCustID

                    ' The account-inquiry stage always sends request XML type 3, whatever the
                    ' caller passed, so its response lands in the slot that consolidation wraps as
                    ' AccountInfo.
                    xmlDocFinacleResponse = objFinacleConnector.GetFinacleResponseClientInfo(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id, type, 3)

                Case Stage_Name.CustomerRequestResponse
                    xmlDocFinacleResponse = objFinacleConnector.GetFinacleResponseClientInfo(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id, type, requestxmltype)
                Case Stage_Name.CountryCodeForNRI
                    xmlDocFinacleResponse = objFinacleConnector.GetFinacleResponseClientInfo(xmlDocFinacleRequest, xmlComeFromIntegra, xmlFinacleDefaultParam, iInterface_Mode, iRequest_Id, type, requestxmltype)
            End Select


            ' Returned as is; whether the call succeeded is read later from the database, not from
            ' this document.
            Return xmlDocFinacleResponse
        Catch ex As Exception
            ' Only the code is passed, so GenerateErrorXml looks up the description in the
            ' database and prefixes it when the code reads COMMUNICATIONFAILED.
            Dim strstatus As String = clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, strstatus)
        End Try
    End Function

    ''' <summary>
    ''' To convert Finacle Response to Integra response and creating Integra Response XML
    ''' </summary>
    Private Function FinacleRespToIntegraResAccountBalance(ByVal xmlDocFinacleResponse As System.Xml.XmlDocument, _
                                                    ByVal xmlComeFromIntegra As System.Xml.XmlDocument, _
                                                          ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument

        ' Builds a balance reply: Status S with customer, account, currency and free balance when
        ' ActCode is 000, otherwise Status F with the looked-up error text. Any parsing or lookup
        ' error returns a transformation-error document instead.
        Dim xmlDocIntegraResponse As New System.Xml.XmlDocument

        Try
            Dim xmlElemRoot, xmlElemData, xmlElemParent As System.Xml.XmlElement
            Dim strErrorDesc, strRootElementName As String
            Dim strRespCode As Char

            '//Create & Append Root Nodes
            strRootElementName = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)
            ' The root name depends on the interface id, for example
            ' INT_Response_GetAccountBalance for id 3.
            xmlElemRoot = xmlDocIntegraResponse.CreateElement(strRootElementName)
            xmlDocIntegraResponse.AppendChild(xmlElemRoot)

            '//Create & Append Header Elements
            xmlElemParent = AddXMLNode(xmlDocIntegraResponse, xmlElemRoot, "Header", "")
            AddXMLNode(xmlDocIntegraResponse, xmlElemParent, "ExtendedData", "No")
            xmlElemData = AddXMLNode(xmlDocIntegraResponse, xmlElemRoot, "Data", "")
            strErrorDesc = ""

            ' The error description is looked up even on success, so a success code's database
            ' text also appears in ErrorDesc.
            If xmlDocFinacleResponse.GetElementsByTagName("ActCode").Count > 0 Then
                strErrorDesc = GetErrorDescByRespCode(xmlDocFinacleResponse.GetElementsByTagName("ActCode").Item(0).InnerXml)
            End If

            ' Only ActCode 000 counts as success; a missing ActCode means failure.
            strRespCode = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)
            If strRespCode = "S" Then
                Dim customerID, accountno, currency, freebalance, AccountUsable As String

                ' Customer and account come from the inbound request, not from the response, so
                ' both tags must exist there.
                customerID = xmlComeFromIntegra.GetElementsByTagName("CustId").Item(0).InnerText
                accountno = xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText
                currency = xmlDocFinacleResponse.GetElementsByTagName("Currency").Item(0).InnerText
                freebalance = xmlDocFinacleResponse.GetElementsByTagName("AvailableBalance").Item(0).InnerText
                Dim overdraftlimit As String = xmlDocFinacleResponse.GetElementsByTagName("FFDBalance").Item(0).InnerText
                AccountUsable = "Y"

                freebalance = freebalance.Replace("+", "")
                overdraftlimit = overdraftlimit.Replace("+", "")
                ' The sum is converted to text without a decimal part when the total is whole, for
                ' example 12345 plus 500 gives 12845.
                Dim finalfreebalance As String = (Convert.ToDouble(freebalance) + Convert.ToDouble(overdraftlimit))


                ' A decimal point is placed before the last two digits, so 12845 becomes 128.45; a
                ' one-character total makes Insert throw, which the catch turns into an error
                ' document.
                finalfreebalance = finalfreebalance.Insert(finalfreebalance.Trim.Length - 2, ".")


                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "Status", "S")
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "ErrorDesc", strErrorDesc.Trim)
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "CustID", customerID.Trim)
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "AccountNo", accountno.Trim)
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "Currency", currency.Trim)
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "FreeBalance", finalfreebalance)
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "AccountUsable", AccountUsable.Trim)
            Else
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "Status", "F")
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "ErrorDesc", strErrorDesc)
            End If



        Catch ex As Exception
            ' Any missing tag or conversion failure above ends here with the transformation-error
            ' code rather than a partial reply.
            Dim strstatus As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strstatus)
        End Try

        Return xmlDocIntegraResponse
    End Function

    ''' <summary>
    ''' To convert Finacle Response to Integra response and creating Integra Response XML
    ''' </summary>
    Private Function FinacleRespToIntegraResClientInfo(ByVal xmlDocFinacleResponse As System.Xml.XmlDocument, _
                                                    ByVal xmlComeFromIntegra As System.Xml.XmlDocument, _
                                                    ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument

        ' Builds a posting reply: Status S with the error text and the AuthNum reference when
        ' ActCode is 000, otherwise Status F with the looked-up error text. For ids 75 and 80 the
        ' root name has no suffix and is just INT_Response_.
        Dim xmlDocIntegraResponse As New System.Xml.XmlDocument

        Try
            Dim xmlElemRoot, xmlElemData, xmlElemParent As System.Xml.XmlElement
            Dim strErrorDesc, strRootElementName As String
            Dim strRespCode As Char

            '//Create & Append Root Node Key
            strRootElementName = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)
            xmlElemRoot = xmlDocIntegraResponse.CreateElement(strRootElementName)
            xmlDocIntegraResponse.AppendChild(xmlElemRoot)

            '//Create & Append New Node Parent(s)
            xmlElemParent = AddXMLNode(xmlDocIntegraResponse, xmlElemRoot, "Header", "")
            AddXMLNode(xmlDocIntegraResponse, xmlElemParent, "ExtendedData", "No")
            xmlElemData = AddXMLNode(xmlDocIntegraResponse, xmlElemRoot, "Data", "")

            strErrorDesc = ""
            If xmlDocFinacleResponse.GetElementsByTagName("ActCode").Count > 0 Then
                'XML Node Found
                strErrorDesc = GetErrorDescByRespCode(xmlDocFinacleResponse.GetElementsByTagName("ActCode").Item(0).InnerXml)
            End If


            strRespCode = GetStatusFinacleResponse(iInterface_Mode, xmlDocFinacleResponse)
            If strRespCode = "S" Then

                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "Status", "S")
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "ErrorDesc", strErrorDesc.Trim)
                ' A success response must contain AuthNum; if it is missing, Item(0) fails and the
                ' catch returns the transformation-error document.
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "RefNo", xmlDocFinacleResponse.GetElementsByTagName("AuthNum").Item(0).InnerText)
            Else
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "Status", "F")
                AddXMLNode(xmlDocIntegraResponse, xmlElemData, "ErrorDesc", strErrorDesc)
            End If


        Catch ex As Exception
            Dim strstatus As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strstatus)
        End Try

        Return xmlDocIntegraResponse
    End Function

    ''' <summary>
    ''' To Generate Error XML
    ''' </summary>
    Private Function GenerateErrorXml(ByVal iInterface_Mode As Integer, _
                                      ByVal ErrorRespCode As String, _
                                      Optional ByVal strCustomErrorMsg As String = "") As System.Xml.XmlDocument

        ' Builds a failure document with an empty Header and Data holding Status F and an error
        ' text. ErrorRespCode is a string, so callers passing 0 send "0".
        Dim xmlDocIntegraResponse As New System.Xml.XmlDocument
        Dim xmlElemRoot, xmlElemData, xmlElemParent As System.Xml.XmlElement
        Dim strRootName, strErrorDesc As String

        '//Create & Append Root Nodes
        strRootName = CreateRootElementForIntegraResponse(xmlDocIntegraResponse, iInterface_Mode)
        xmlElemRoot = xmlDocIntegraResponse.CreateElement(strRootName)
        xmlDocIntegraResponse.AppendChild(xmlElemRoot)

        '//Create & Append Header Elements
        xmlElemParent = AddXMLNode(xmlDocIntegraResponse, xmlElemRoot, "Header", "")
        ' Unlike the success replies, no ExtendedData element is added to the header.
        xmlElemData = AddXMLNode(xmlDocIntegraResponse, xmlElemRoot, "Data", "")

        strErrorDesc = ""
        ' A custom message longer than two characters always wins; shorter or empty ones fall back
        ' to the database description for the code.
        If strCustomErrorMsg.Length > 2 Then
            strErrorDesc = strCustomErrorMsg
        Else
            strErrorDesc = GetErrorDescByRespCode(ErrorRespCode)
            ' The comparison ignores case, so communicationfailed also gets the prefix added.
            If ErrorRespCode.ToUpper = "COMMUNICATIONFAILED" Then strErrorDesc = "Finacle " & strErrorDesc
        End If

        AddXMLNode(xmlDocIntegraResponse, xmlElemData, "Status", "F")
        AddXMLNode(xmlDocIntegraResponse, xmlElemData, "ErrorDesc", strErrorDesc)

        Return xmlDocIntegraResponse

    End Function

    ''' <summary>
    ''' To Get Status of Finacle Response
    ''' </summary>
    Private Function GetStatusFinacleResponse(ByVal iInterface_Mode As Integer, _
                                              ByVal xmlDocFinacleResponse As System.Xml.XmlDocument) As Char
        ' Returns S only when the first ActCode element, trimmed, is exactly 000; the result
        ' depends on the response document alone.
        Dim chrStatus As Char = "F"c


        Dim xmlNodeList As System.Xml.XmlNodeList = xmlDocFinacleResponse.GetElementsByTagName("ActCode")
        ' AndAlso stops the Item(0) read when no ActCode exists, so an empty document yields F
        ' instead of an exception.
        If xmlNodeList.Count > 0 AndAlso xmlNodeList.Item(0).InnerText.Trim = "000" Then
            chrStatus = "S"c
        End If

        Return chrStatus
    End Function

    ''' <summary>
    ''' To Get Value from XML Node using Node Value
    ''' </summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDocfromIntegra As System.Xml.XmlDocument, _
                                                 ByVal strNodePath As String) As String

        ' Builds a path relative to the document by prefixing the first child's local name, so
        ' strNodePath must start with a slash: /Data/Status becomes Root/Data/Status. If the
        ' document starts with an XML declaration, the first child is that declaration and the
        ' prefix is xml.
        strNodePath = xmlDocfromIntegra.FirstChild.LocalName & strNodePath
        Dim objXmlNode As System.Xml.XmlNode = xmlDocfromIntegra.SelectSingleNode(strNodePath)
        ' A path that matches nothing leaves objXmlNode as Nothing and throws here; the inner
        ' markup, not plain text, is returned.
        Return objXmlNode.InnerXml

    End Function

    ''' <summary>
    ''' To Add Node in XML 
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As System.Xml.XmlDocument, _
                                ByVal parentNode As System.Xml.XmlElement, _
                                ByVal strNode As String, _
                                ByVal strNodeText As String) As System.Xml.XmlElement


        ' Creates a named child with a text node and returns the element so callers can nest
        ' further nodes under it; an empty text still adds an empty text node.
        Dim objXmlNode As System.Xml.XmlElement
        Dim newtextNode As System.Xml.XmlText

        objXmlNode = xmlDoc.CreateElement(strNode)
        ' The text goes into a text node, so characters such as < and & are escaped on output
        ' rather than parsed as markup.
        newtextNode = xmlDoc.CreateTextNode(strNodeText)

        parentNode.AppendChild(objXmlNode)
        objXmlNode.AppendChild(newtextNode)

        Return objXmlNode

    End Function
    Private Function AddXMLNode(ByVal xmlDoc As System.Xml.XmlDocument, _
                                ByVal parentNode As System.Xml.XmlElement, _
                                ByVal strNode As String) As System.Xml.XmlElement


        ' Overload that appends an element with no children, for containers filled later.
        Dim objXmlNode As System.Xml.XmlElement


        objXmlNode = xmlDoc.CreateElement(strNode)


        parentNode.AppendChild(objXmlNode)


        Return objXmlNode

    End Function


    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As System.Xml.XmlDocument, _
                                ByVal parentNode As System.Xml.XmlElement, _
                                ByVal strNode As String, _
                                ByVal strAttributeName As String, _
                                ByVal strAttributeValue As String) As System.Xml.XmlElement

        ' Appends an element carrying a single attribute and no text; SetAttribute escapes the
        ' value on output.
        Dim objXmlNode As System.Xml.XmlElement

        objXmlNode = xmlDoc.CreateElement(strNode)
        objXmlNode.SetAttribute(strAttributeName, strAttributeValue)

        parentNode.AppendChild(objXmlNode)


        Return objXmlNode

    End Function

    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As System.Xml.XmlDocument, _
                                ByVal parentNode As System.Xml.XmlElement, _
                                ByVal strNode As String, _
                                ByVal strNodeText As String, _
                                ByVal strAttributeName As String, _
                                ByVal strAttributeValue As String) As System.Xml.XmlElement


        ' Same as the text overload of AddXMLNode with one attribute added before the element is
        ' attached.
        Dim objXmlNode As System.Xml.XmlElement
        Dim newtextNode As System.Xml.XmlText

        objXmlNode = xmlDoc.CreateElement(strNode)
        newtextNode = xmlDoc.CreateTextNode(strNodeText)
        objXmlNode.SetAttribute(strAttributeName, strAttributeValue)

        parentNode.AppendChild(objXmlNode)
        objXmlNode.AppendChild(newtextNode)

        Return objXmlNode

    End Function

    Private Function AddXMLSiblingsNode(ByVal xmlDoc As System.Xml.XmlDocument, _
                                        ByVal parentNode As System.Xml.XmlElement, _
                                        ByVal strNode As String, _
                                        ByVal strNodeText As String) As System.Xml.XmlElement

        Dim objXmlNode As System.Xml.XmlElement
        Dim newtextNode As System.Xml.XmlText

        objXmlNode = xmlDoc.CreateElement(strNode)
        newtextNode = xmlDoc.CreateTextNode(strNodeText)

        parentNode.ParentNode.InsertAfter(objXmlNode, parentNode)
        objXmlNode.AppendChild(newtextNode)


        Return objXmlNode

    End Function

    ''' <summary>
    ''' To Create Root Element For Integra Response
    ''' </summary>
    Private Function CreateRootElementForIntegraResponse(ByVal xmlDocFinacleRespToIntegraRes As System.Xml.XmlDocument, _
                                                         ByVal iInterface_Mode As Integer) As String

        ' Maps the interface id to a root name; ids without a case, such as 75 and 80, leave the
        ' type empty. The document argument is not changed.
        Dim strRequestType As String = ""
        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance
                strRequestType = "GetAccountBalance"

            Case Interface_Name.AccountBalanceTransfer
                strRequestType = "AccountBalanceTransfer"

        End Select

        ' Example: interface 6 gives INT_Response_AccountBalanceTransfer, while any unmapped id
        ' gives INT_Response_.
        Dim strRootElementName As String = "INT_Response_" & strRequestType
        Return strRootElementName

    End Function

#End Region

#Region "Get Data from DB"
    ''' <summary>
    ''' To Get ErrorDesc Based on ResponseCode from DB
    ''' </summary>
    Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
        ' Looks up the description for a response code with a scalar query; what comes back for an
        ' unknown code depends on the stored procedure.
        Dim strRtnValue As String = ""

        ' Nothing becomes an empty string, and each single quote is doubled so the code stays
        ' inside the SQL string literal.
        sql = "UspGetErrorDesc @RespCode = '" & If(strRespCode, "").Replace("'", "''") & "'"
        ' Replaces the shared objDal as a side effect, so later queries in the entry points run on
        ' this instance.
        objDal = New NewDal
        strRtnValue = objDal.ExecScalerQuiery(sql)

        Return strRtnValue

    End Function

    ''' <summary>
    ''' To Get Interface wise Parameters from DB
    ''' </summary>
    Private Function GetDefaultParametersXML(ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument

        ' Loads the interface parameter XML for the given interface id with Integration_Type 6 and
        ' parses it into a new document, which callers store in xmlFinacleDefaultParam.
        Dim strRtnValue As String = ""


        ' The interface id is an Integer, so it is concatenated as digits into the command text.
        sql = "UspGetInterfaceParametersXML @InterfaceID = " & iInterface_Mode & ", @Integration_Type = 6"
        objDal = New NewDal
        strRtnValue = objDal.ExecScalerQuiery(sql)


        Dim xmlDocDefaultParam As New System.Xml.XmlDocument
        ' An empty or malformed result makes LoadXml throw, and the entry point's catch turns that
        ' into an error document.
        xmlDocDefaultParam.LoadXml(strRtnValue)
        Return xmlDocDefaultParam
    End Function

#End Region

End Class
