' Socket jobs through RequesXmlTransformation against the database and the core-banking stand-in.
Imports Npgsql

Public Class SocketJobTests

    Shared Sub New()
        UseStandIn()
    End Sub

    <Fact>
    Public Sub BalanceAddsTheTwoBalances()
        Dim xmlAnswer As XmlDocument = Run(3, NewRequest(3), Example("3_AccountBalance.xml"))
        Assert.Equal("S", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("13000.00", xmlAnswer.SelectSingleNode("/*/Data/FreeBalance").InnerText)
    End Sub

    <Fact>
    Public Sub PanLookupAnswersThePanAlone()
        Dim xmlAnswer As XmlDocument = Run(76, NewRequest(76), Example("76_CheckPanNoByBankAcc.xml"))
        Assert.Equal("ABCDE1234F", xmlAnswer.SelectSingleNode("/*/Data/PanNo").InnerText)
    End Sub

    <Fact>
    Public Sub TransferDebitsAndSetsThePaymentStatus()
        Dim iRequest_Id As Integer = NewRequest(6)
        Scalar("DELETE FROM AMC_Orders WHERE Orderno = 5001; INSERT INTO AMC_Orders VALUES (5001, '000107654321', '', @r, NULL)", New NpgsqlParameter("r", iRequest_Id))
        Dim xmlAnswer As XmlDocument = Run(6, iRequest_Id, Example("6_Transfer_MF.xml"))
        Assert.Equal("S", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal(iRequest_Id.ToString().PadLeft(12, "0"c), xmlAnswer.SelectSingleNode("/*/Data/RefNo").InnerText)
        Assert.Equal("S", CStr(Scalar("SELECT Payment_Status FROM AMC_Orders WHERE Orderno = 5001")))
    End Sub

    <Fact>
    Public Sub UnknownAccountAnswersItsSeededDescription()
        Dim xmlAnswer As XmlDocument = Run(3, NewRequest(3), "<Request><Data><CustId>X</CustId><AccountNo>999999999999</AccountNo></Data></Request>")
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("Invalid account number", xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
    End Sub

    <Fact>
    Public Sub HostNotListeningAnswersCommunicationFailed()
        StandInHosts.StandIn.Stop()
        Try
            Dim xmlAnswer As XmlDocument = Run(3, NewRequest(3), Example("3_AccountBalance.xml"))
            Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
            Assert.Equal("Finacle " & CStr(Scalar("SELECT ErrorDesc FROM Error_Codes WHERE RespCode = 'CommunicationFailed'")), xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
        Finally
            StandInHosts.StandIn.Start()
        End Try
    End Sub

End Class

Public Class KycJobTests

    Shared Sub New()
        UseStandIn()
    End Sub

    <Fact>
    Public Sub RegisteredPanUnderTheSecondNodeAnswersItsKycStatus()
        Dim iRequest_Id As Integer = NewRequest(73)
        Dim xmlAnswer As XmlDocument = Run(73, iRequest_Id, Example("73_KYCStatusCheck.xml"), "ClientPAN,PAN")
        Assert.Equal("S", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("KYC01", xmlAnswer.SelectSingleNode("/*/Data/KYCStatusCode").InnerText)
        Assert.NotNull(StoredXml(iRequest_Id, 2))
        Assert.NotNull(StoredXml(iRequest_Id, 3))
    End Sub

    <Fact>
    Public Sub UnknownPanAnswersTheSeededNotFoundDescription()
        Dim xmlAnswer As XmlDocument = Run(73, NewRequest(73), "<Request><Data><PAN>ZZZZZ0000Z</PAN></Data></Request>", "PAN")
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal(CStr(Scalar("SELECT ErrorDesc FROM Error_Codes WHERE RespCode = 'KYC404'")), xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
    End Sub

    <Fact>
    Public Sub NoPanAnswersStatusFAndSendsNothing()
        Dim iRequest_Id As Integer = NewRequest(73)
        Dim xmlAnswer As XmlDocument = Run(73, iRequest_Id, Example("73_KYCStatusCheck.xml"), "ClientPAN")
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Contains("ClientPAN", xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
        Assert.Null(StoredXml(iRequest_Id, 2))
    End Sub

End Class
