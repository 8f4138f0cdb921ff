' SOAP jobs (75, 77, 80) through RequesXmlTransformation against the database and the web-service stand-in.
Imports Npgsql

Public Class SoapJobTests

    Shared Sub New()
        UseStandIn()
    End Sub

    Private Function RequestStatus(ByVal iRequest_Id As Integer) As String
        ' Nothing is returned unless the request reached status 3. An unfinished request therefore
        ' fails the string assertions.
        Return CStr(Scalar("SELECT Status FROM Request_Profile WHERE Request_ID = @r AND Request_Status = 3", New NpgsqlParameter("r", iRequest_Id)))
    End Function

    ''' <summary>The text of the first element of that name in the stored type-1 document.</summary>
    Private Function Stored(ByVal iRequest_Id As Integer, ByVal strPath As String) As String
        ' The argument is an XPath run on the stored type-1 document, not a bare name.
        ' local-name() in the callers matches elements whatever namespace they carry.
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(StoredXml(iRequest_Id, 1))
        Dim node As XmlNode = xmlDoc.SelectSingleNode(strPath)
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    <Fact>
    Public Sub ClientInfoWithOneHolderStoresAccountAndClient()
        Dim iRequest_Id As Integer = NewRequest(75)
        Run(75, iRequest_Id, Example("75_ClientInfo.xml"))
        Assert.Equal("C1001", Stored(iRequest_Id, "/ClientRegistrationData/AccountInfo//*[local-name()='CustId']"))
        Assert.Equal("Meena Rao", Stored(iRequest_Id, "/ClientRegistrationData/ClientInfo//*[local-name()='Name']"))
        Assert.Null(Stored(iRequest_Id, "/ClientRegistrationData/JtHolder1"))
        Assert.Equal("Success", RequestStatus(iRequest_Id))
    End Sub

    <Fact>
    Public Sub ClientInfoWithAJointHolderStoresBoth()
        Dim iRequest_Id As Integer = NewRequest(75)
        ' Swapping the account number makes the answer come from another record, one whose
        ' asserted names include a joint holder.
        Run(75, iRequest_Id, Example("75_ClientInfo.xml").Replace("000101234567", "000107654321"))
        Assert.Equal("Suresh Iyer", Stored(iRequest_Id, "/ClientRegistrationData/ClientInfo//*[local-name()='Name']"))
        Assert.Equal("Lata Iyer", Stored(iRequest_Id, "/ClientRegistrationData/JtHolder1//*[local-name()='Name']"))
        Assert.Equal("Success", RequestStatus(iRequest_Id))
    End Sub

    <Fact>
    Public Sub ClientCreationStoresTheClient()
        Dim iRequest_Id As Integer = NewRequest(77)
        Run(77, iRequest_Id, Example("77_ClientCreation.xml"))
        Assert.Equal("ABCDE1234F", Stored(iRequest_Id, "/ClientCreation/ClientInfo//*[local-name()='PAN']"))
        Assert.Equal("Success", RequestStatus(iRequest_Id))
    End Sub

    <Fact>
    Public Sub CountryCodeForNriStoresTheCustomersCountry()
        Dim iRequest_Id As Integer = NewRequest(80)
        Run(80, iRequest_Id, Example("80_CountryCodeForNRI.xml"))
        Assert.Equal("AE", Stored(iRequest_Id, "/CustomerPacketResponse//*[local-name()='CountryCode']"))
        ' Only Request_Status is checked for interface 80, not the Status text.
        Assert.Equal(3, CInt(Scalar("SELECT Request_Status FROM Request_Profile WHERE Request_ID = @r", New NpgsqlParameter("r", iRequest_Id))))
    End Sub

    <Theory>
    <InlineData(75, "75_ClientInfo.xml")>
    <InlineData(77, "77_ClientCreation.xml")>
    Public Sub FailedFirstHolderEndsFailedThoughTheLastSucceeds(ByVal iInterface As Integer, ByVal strExample As String)
        Dim iRequest_Id As Integer = NewRequest(iInterface)
        Run(iInterface, iRequest_Id, Example(strExample).Replace("000101234567", "000109876543"))
        ' The type-7 document holds SUCCESS, yet the request ends Failed. A failure for the first
        ' holder is not undone by a later success.
        Assert.Contains("SUCCESS", StoredXml(iRequest_Id, 7))
        Assert.Equal("Failed", RequestStatus(iRequest_Id))
    End Sub

    <Fact>
    Public Sub UnknownAccountEndsFailed()
        Dim iRequest_Id As Integer = NewRequest(75)
        Run(75, iRequest_Id, "<Request><Data><AccountNo>999999999999</AccountNo></Data></Request>")
        Assert.Null(Stored(iRequest_Id, "/ClientRegistrationData/ClientInfo"))
        Assert.Equal("Failed", RequestStatus(iRequest_Id))
    End Sub

    <Fact>
    Public Sub StubModeConsolidatesTheResponseFiles()
        InStubMode(Sub()
                       Dim iRequest_Id As Integer = NewRequest(75, "ClientInfo_Response1.xml")
                       Run(75, iRequest_Id, "<Request><Data><AccountNo>X</AccountNo></Data></Request>")
                       Assert.Equal("C1001", Stored(iRequest_Id, "/ClientRegistrationData/AccountInfo//*[local-name()='CustId']"))
                       Assert.Equal("Meena Rao", Stored(iRequest_Id, "/ClientRegistrationData/ClientInfo//*[local-name()='Name']"))
                       Assert.Equal("Success", RequestStatus(iRequest_Id))
                   End Sub)
    End Sub

    <Fact>
    Public Sub WebServiceNotListeningAnswersCommunicationFailed()
        WithStandInStopped(Sub()
                               Dim iRequest_Id As Integer = NewRequest(75)
                               Dim xmlAnswer As XmlDocument = Run(75, iRequest_Id, Example("75_ClientInfo.xml"))
                               ' The expected text is "Finacle " followed by the stored
                               ' description of the CommunicationFailed code.
                               Assert.Equal("Finacle " & CStr(Scalar("SELECT ErrorDesc FROM Error_Codes WHERE RespCode = 'CommunicationFailed'")), xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
                               Assert.Equal("Failed", RequestStatus(iRequest_Id))
                           End Sub)
    End Sub

End Class
