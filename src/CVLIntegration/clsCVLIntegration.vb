' KYC status check (interface 73): takes the PAN from the first of the named request nodes that
' holds one, posts an inquiry to the KYC agency named in the interface-73 parameters and maps its
' reply to an INT_Response_KYCStatusCheck document. Every step is recorded as for the other
' interfaces: the inquiry as XML type 2, the agency's reply as type 3 and the answer as type 1.
Imports CommonLib

Namespace Global.CVLIntegration

    Public Class clsCVLIntegration

        Public Function RequestXmlTransformation(ByVal xmlDocIntegraRequest As XmlDocument, ByVal strPrimaryIdentifierNodes As String, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
            Try
                Dim objclsDBUpdate As New CommonLib.clsDBUpdate
                ' Status 2 is set here and status 3 only at the end of the Try, each with its own
                ' time column stamped by now(). If anything escapes to the outer Catch, the row
                ' stays at status 2 and no type-1 document is saved.
                objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")

                Dim xmlDocIntegraResponse As New XmlDocument
                Dim elementRoot As XmlElement = xmlDocIntegraResponse.CreateElement("INT_Response_KYCStatusCheck")
                xmlDocIntegraResponse.AppendChild(elementRoot)
                ' The Header holds a single ExtendedData element whose value is "No". All the
                ' answer's fields go under Data.
                AddXMLNode(xmlDocIntegraResponse, AddXMLNode(xmlDocIntegraResponse, elementRoot, "Header", ""), "ExtendedData", "No")
                Dim elementRootData As XmlElement = AddXMLNode(xmlDocIntegraResponse, elementRoot, "Data", "")

                ' The PAN is the text of the first listed node that is present and not empty.
                Dim strPan As String = ""
                ' The node list is split on commas, and each name is trimmed before lookup. Blank
                ' entries, including the single blank entry from an empty list, fail the Trim
                ' check and are skipped. For "PAN, PanNo", a request with no PAN text falls
                ' through to the first PanNo element.
                For Each strNode As String In strPrimaryIdentifierNodes.Split(","c)
                    Dim nodeList As XmlNodeList = xmlDocIntegraRequest.GetElementsByTagName(strNode.Trim())
                    If strNode.Trim() <> "" AndAlso nodeList.Count > 0 AndAlso nodeList(0).InnerText.Trim() <> "" Then
                        strPan = nodeList(0).InnerText.Trim()
                        Exit For
                    End If
                Next

                If strPan = "" Then
                    AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
                    AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", "No PAN found in the request nodes: " & strPrimaryIdentifierNodes)
                Else
                    Dim xmlDefaultParam As New XmlDocument
                    ' The parameters are looked up by this interface id with integration type 6.
                    ' If the procedure yields no row, ExecScalerQuiery returns "" and LoadXml
                    ' throws, which ends in the outer Catch.
                    xmlDefaultParam.LoadXml(New CommonLib.NewDal().ExecScalerQuiery("UspGetInterfaceParametersXML @InterfaceID = " & iInterface_Mode & ", @Integration_Type = 6"))

                    Dim xmlDocKYCRequest As New XmlDocument
                    ' Escape keeps characters such as & or < in the PAN from breaking the inquiry
                    ' XML.
                    xmlDocKYCRequest.LoadXml("<KYCStatusRequest><PAN>" & System.Security.SecurityElement.Escape(strPan) & "</PAN></KYCStatusRequest>")
                    ' The inquiry is saved before the call, so it is kept even when the agency
                    ' cannot be reached.
                    objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlDocKYCRequest.InnerXml)

                    Dim xmlDocKYCResponse As XmlDocument = Nothing
                    ' Any exception in the call is logged and leaves the reply Nothing. This
                    ' includes a missing KYC_URL, because the list indexer then gives Nothing. The
                    ' request then ends with a communication-failed answer instead of rethrowing.
                    Try
                        xmlDocKYCResponse = New FinacleIntegration.clsFinacleConnector().ServiceCall(xmlDefaultParam.GetElementsByTagName("KYC_URL")(0).InnerText, xmlDocKYCRequest.InnerXml, "")
                    Catch ex As Exception
                        clsWriteErrorLog.WriteLogFilethrd("Error - clsCVLIntegration.RequestXmlTransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
                    End Try

                    If xmlDocKYCResponse Is Nothing Then
                        AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
                        AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", GetErrorDescByRespCode(clsStaticParameter.ErrorRespCodeCommunicationFailed))
                    Else
                        ' The type-3 row exists only when a reply arrived.
                        objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocKYCResponse.InnerXml)
                        Dim statusList As XmlNodeList = xmlDocKYCResponse.GetElementsByTagName("StatusCode")
                        ' A StatusCode element alone makes the answer a success. Its absence makes
                        ' it a failure.
                        If statusList.Count > 0 Then
                            AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "S")
                            AddXMLNode(xmlDocIntegraResponse, elementRootData, "PAN", strPan)
                            AddXMLNode(xmlDocIntegraResponse, elementRootData, "KYCStatusCode", statusList(0).InnerText)
                            AddXMLNode(xmlDocIntegraResponse, elementRootData, "KYCStatusDesc", xmlDocKYCResponse.GetElementsByTagName("StatusDesc")(0).InnerText)
                        Else
                            Dim errorList As XmlNodeList = xmlDocKYCResponse.GetElementsByTagName("ErrorCode")
                            AddXMLNode(xmlDocIntegraResponse, elementRootData, "Status", "F")
                            ' The agency's ErrorCode is itself used as the response code to
                            ' describe. A reply without one falls back to the XMLTransformation
                            ' code. A code with no row in the table gives an empty ErrorDesc.
                            AddXMLNode(xmlDocIntegraResponse, elementRootData, "ErrorDesc", GetErrorDescByRespCode(If(errorList.Count > 0, errorList(0).InnerText, clsStaticParameter.ErrorRespCodeXMLTransformation)))
                        End If
                    End If
                End If

                ' The answer is saved for every path that reaches here, successful or not.
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocIntegraResponse.InnerXml)
                objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 3, "Request_CompleteTime")
                Return xmlDocIntegraResponse
            Catch ex As Exception
                clsWriteErrorLog.WriteLogFilethrd("Error - clsCVLIntegration.RequestXmlTransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source)
                ' Throw without an argument keeps the original stack trace for the caller.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' A text node is added even for an empty value. An empty element is therefore written with
        ''' a start and an end tag rather than as a self-closing tag.
        ''' </summary>
        Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement
            Dim newElement As XmlElement = xmlDoc.CreateElement(strNode)
            parentNode.AppendChild(newElement)
            newElement.AppendChild(xmlDoc.CreateTextNode(strNodeText))
            Return newElement
        End Function

        Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
            ' Apostrophes are doubled so the code stays one SQL literal, for example O'K becomes
            ' 'O''K'. NewDal skips quoted text, so an "@name=" inside the code is not rewritten.
            Return New CommonLib.NewDal().ExecScalerQuiery("UspGetErrorDesc @RespCode = '" & Replace(strRespCode, "'", "''") & "'")
        End Function

    End Class

End Namespace
