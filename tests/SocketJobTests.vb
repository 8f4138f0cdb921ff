' Socket jobs through RequesXmlTransformation against the database and the core-banking stand-in.
Imports Npgsql

''' <summary>
''' Runs the socket interfaces end to end: each test makes a request row with NewRequest, passes its
''' id and an XML body to Run, and checks the returned XmlDocument, the database rows and the XML
''' stored for that request. SentField reads back what was sent, and FreeBalance reads a balance
''' through interface 3. Transfer seeds an AMC_Orders row before running interface 6, and the
''' transfer tests compare balances before and after. All tests share one database and host, so
''' balances carry from one test to the next.
''' </summary>
Public Class SocketJobTests

    ''' <summary>
    ''' The shared constructor runs UseStandIn once, before the class is first used.
    ''' </summary>
    Shared Sub New()
        UseStandIn()
    End Sub

    ''' <summary>The field of the stored request (type 2); its LocalTxnDtTime is now, to the second, on a 24-hour clock.</summary>
    Private Function SentField(ByVal iRequest_Id As Integer, ByVal strName As String) As String
        Dim xmlSent As New XmlDocument
        ' Type 2 is the XML stored for the sent request, so this fails when nothing was sent or it
        ' is not valid XML.
        xmlSent.LoadXml(StoredXml(iRequest_Id, 2))
        Dim dtSent As Date = Date.ParseExact(xmlSent.GetElementsByTagName("LocalTxnDtTime")(0).InnerText, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        ' The window of -1 to 5 minutes allows a little clock skew and a slow run; a request sent
        ' 2 minutes ago gives 2, inside the range.
        Assert.InRange((Date.Now - dtSent).TotalMinutes, -1, 5)
        Return xmlSent.GetElementsByTagName(strName)(0).InnerText
    End Function

    <Fact>
    Public Sub BalanceAddsTheTwoBalances()
        Dim iRequest_Id As Integer = NewRequest(3)
        Dim xmlAnswer As XmlDocument = Run(3, iRequest_Id, Example("3_AccountBalance.xml"))
        Assert.Equal("S", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("13000.00", xmlAnswer.SelectSingleNode("/*/Data/FreeBalance").InnerText)
        ' STAN is the request id padded with zeros to 12 digits, so id 42 gives "000000000042".
        Assert.Equal(iRequest_Id.ToString().PadLeft(12, "0"c), SentField(iRequest_Id, "STAN"))
    End Sub

    <Fact>
    Public Sub PanLookupAnswersThePanAlone()
        Dim iRequest_Id As Integer = NewRequest(76)
        Dim xmlAnswer As XmlDocument = Run(76, iRequest_Id, Example("76_CheckPanNoByBankAcc.xml"))
        Assert.Equal("ABCDE1234F", xmlAnswer.SelectSingleNode("/*/Data/PanNo").InnerText)
        ' The result is unused; the call only asserts that a request with a current timestamp was
        ' stored.
        SentField(iRequest_Id, "STAN")
    End Sub

    Private Function FreeBalance(ByVal strAccountNo As String) As Decimal
        ' A fresh interface-3 request with a minimal body reads the balance of any account without
        ' needing an example file.
        Dim xmlAnswer As XmlDocument = Run(3, NewRequest(3), "<Request><Data><CustId>C</CustId><AccountNo>" & strAccountNo & "</AccountNo></Data></Request>")
        Return Decimal.Parse(xmlAnswer.SelectSingleNode("/*/Data/FreeBalance").InnerText, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Transfer(ByVal iOrderno As Integer, ByVal strChannelAccount As String, ByVal strAmcAccount As String, ByVal strRequest As String) As XmlDocument
        Dim iRequest_Id As Integer = NewRequest(6)
        ' Deleting first lets a rerun with the same Orderno start from a single row, which links
        ' the order to this request id.
        Scalar("DELETE FROM AMC_Orders WHERE Orderno = @o; INSERT INTO AMC_Orders VALUES (@o, @c, @a, @r, NULL)",
               New NpgsqlParameter("o", iOrderno), New NpgsqlParameter("c", strChannelAccount), New NpgsqlParameter("a", strAmcAccount), New NpgsqlParameter("r", iRequest_Id))
        Dim xmlAnswer As XmlDocument = Run(6, iRequest_Id, strRequest)
        ' The job must write the answered status into Payment_Status of the seeded order.
        Assert.Equal(xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText, CStr(Scalar("SELECT Payment_Status FROM AMC_Orders WHERE Orderno = @o", New NpgsqlParameter("o", iOrderno))))
        If xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText = "S" Then
            ' On success RefNo must equal both the AuthNum sent to the host and the zero-padded
            ' request id, so those two agree.
            Assert.Equal(SentField(iRequest_Id, "AuthNum"), xmlAnswer.SelectSingleNode("/*/Data/RefNo").InnerText)
            Assert.Equal(iRequest_Id.ToString().PadLeft(12, "0"c), xmlAnswer.SelectSingleNode("/*/Data/RefNo").InnerText)
        End If
        Return xmlAnswer
    End Function

    <Theory>
    <InlineData(5001, "", "6_Transfer_MF.xml", 250.5)>
    <InlineData(5002, "000107654321", "6_Transfer_MF-AMC.xml", 100.0)>
    Public Sub TransferDebitsTheTargetAccount(ByVal iOrderno As Integer, ByVal strAmcAccount As String, ByVal strExample As String, ByVal dblAmount As Double)
        ' The debit is checked only through the balance of account 000107654321, read before and
        ' after the transfer.
        Dim decBefore As Decimal = FreeBalance("000107654321")
        Assert.Equal("S", Transfer(iOrderno, "000101234567", strAmcAccount, Example(strExample)).SelectSingleNode("/*/Data/Status").InnerText)
        ' CDec turns 250.5 into 250.5D, so a balance of 13000.00 before must read 12749.50 after.
        Assert.Equal(decBefore - CDec(dblAmount), FreeBalance("000107654321"))
    End Sub

    <Fact>
    Public Sub TransferAboveTheBalanceAnswersInsufficientFunds()
        ' Replace depends on the example containing the exact text "250.50"; the new amount must
        ' exceed the balance for the answer to be F.
        Dim xmlAnswer As XmlDocument = Transfer(5003, "000101234567", "", Example("6_Transfer_MF.xml").Replace("250.50", "99999.00"))
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("Insufficient funds", xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
    End Sub

    <Theory>
    <InlineData(78, "78_NomineeInfo.xml", "NomineeName", "Asha Rao")>
    <InlineData(81, "81_FetchMobileNoforOTP.xml", "MobileNo", "9800000001")>
    Public Sub NomineeAndMobileNumberAnswerTheHostsReply(ByVal iInterface As Integer, ByVal strExample As String, ByVal strField As String, ByVal strExpected As String)
        Dim iRequest_Id As Integer = NewRequest(iInterface)
        Assert.Equal(strExpected, Run(iInterface, iRequest_Id, Example(strExample)).SelectSingleNode("/XML/" & strField).InnerText)
        Assert.Equal(iRequest_Id.ToString().PadLeft(12, "0"c), SentField(iRequest_Id, "STAN"))
    End Sub

    <Fact>
    Public Sub StubModeAnswersFromTheRequestsResponseFile()
        InStubMode(Sub()
                       ' Inside InStubMode the request is given a response file name, so the
                       ' answer comes from that file.
                       Dim iRequest_Id As Integer = NewRequest(3, "AccountBalance_Response.xml")
                       Assert.Equal("5250.00", Run(3, iRequest_Id, Example("3_AccountBalance.xml")).SelectSingleNode("/*/Data/FreeBalance").InnerText)
                       ' The XML stored as type 3 must contain this literal taken from the
                       ' response file.
                       Assert.Contains("+000000500000", StoredXml(iRequest_Id, 3))
                   End Sub)
    End Sub

    <Fact>
    Public Sub UnknownAccountAnswersItsSeededDescription()
        ' An account number outside the seeded data must answer F with its seeded description.
        Dim xmlAnswer As XmlDocument = Run(3, NewRequest(3), "<Request><Data><CustId>X</CustId><AccountNo>999999999999</AccountNo></Data></Request>")
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("Invalid account number", xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
    End Sub

    <Fact>
    Public Sub HostNotListeningAnswersCommunicationFailed()
        WithStandInStopped(Sub()
                               Dim xmlAnswer As XmlDocument = Run(3, NewRequest(3), Example("3_AccountBalance.xml"))
                               Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
                               ' The expected text is the seeded CommunicationFailed description
                               ' after a fixed word and a space.
                               Assert.Equal("Finacle " & CStr(Scalar("SELECT ErrorDesc FROM Error_Codes WHERE RespCode = 'CommunicationFailed'")), xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
                           End Sub)
    End Sub

End Class

''' <summary>
''' Runs interface 73, where Run's fourth argument is a comma-separated list of node names for the
''' PAN; when no listed node gives one, nothing is sent.
''' </summary>
Public Class KycJobTests

    Shared Sub New()
        UseStandIn()
    End Sub

    <Fact>
    Public Sub RegisteredPanUnderTheSecondNodeAnswersItsKycStatus()
        Dim iRequest_Id As Integer = NewRequest(73)
        ' With ClientPAN and PAN listed, the value is found under the second node, and both the
        ' sent XML and the type-3 XML must be stored.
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
        ' The description is read from Error_Codes, so the test follows whatever KYC404 text is
        ' seeded.
        Assert.Equal(CStr(Scalar("SELECT ErrorDesc FROM Error_Codes WHERE RespCode = 'KYC404'")), xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
    End Sub

    <Fact>
    Public Sub NoPanAnswersStatusFAndSendsNothing()
        Dim iRequest_Id As Integer = NewRequest(73)
        ' With only ClientPAN listed, no PAN is found: the answer is F, its description names the
        ' node, and no type-2 XML is stored.
        Dim xmlAnswer As XmlDocument = Run(73, iRequest_Id, Example("73_KYCStatusCheck.xml"), "ClientPAN")
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Contains("ClientPAN", xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
        Assert.Null(StoredXml(iRequest_Id, 2))
    End Sub

End Class
