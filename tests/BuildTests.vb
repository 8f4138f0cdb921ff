' Tests for the invalid-interface job and the CommonLib rules every job rests on, against the
' PostgreSQL database that db/setup.sh loads.
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Db

    Public ReadOnly ConnectionString As String = Configuration.ConfigurationManager.AppSettings("ConnectionString")

    ''' <summary>Makes the request row the channel inserts before it calls.</summary>
    Public Function NewRequest(ByVal iInterface As Integer, Optional ByVal strResponseFile As String = Nothing) As Integer
        ' The new id is the largest Request_ID plus one, or 1 on an empty table. Request_XML rows
        ' already holding that id are deleted first so stale documents cannot mix into the test. A
        ' missing file name is stored as NULL. Parallel tests are disabled for the assembly, so
        ' two of these tests do not compute the same id at once.
        Return CInt(Scalar("DELETE FROM Request_XML WHERE Request_ID = (SELECT coalesce(max(Request_ID), 0) + 1 FROM Request_Profile); " &
                           "INSERT INTO Request_Profile (Request_ID, Interface_ID, BankingResponseFileName) SELECT coalesce(max(Request_ID), 0) + 1, @i, @f FROM Request_Profile RETURNING Request_ID",
                           New NpgsqlParameter("i", iInterface), New NpgsqlParameter("f", If(CObj(strResponseFile), DBNull.Value))))
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, or Nothing when there is no row.
    ''' </summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray parameters As NpgsqlParameter()) As Object
        Using conn As New NpgsqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                cmd.Parameters.AddRange(parameters)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function StoredXml(ByVal iRequest_Id As Integer, ByVal iType As Integer) As String
        ' A missing row gives Nothing, since CStr(Nothing) is Nothing.
        Return CStr(Scalar("SELECT XMLText FROM Request_XML WHERE Request_ID = @r AND Request_XML_Type = @t", New NpgsqlParameter("r", iRequest_Id), New NpgsqlParameter("t", iType)))
    End Function

    Private bStandInStarted As Boolean

    ''' <summary>Starts the stand-in hosts once for every test class that needs them.</summary>
    Public Sub UseStandIn()
        If Not bStandInStarted Then
            StandInHosts.StandIn.Start()
            bStandInStarted = True
        End If
    End Sub

    ''' <summary>Runs the body in Stub mode (DeploymentMode 0), then back in Production.</summary>
    Public Sub InStubMode(ByVal body As Action)
        ' DeploymentMode is shared, so this changes it for every transformation in the process.
        CommonLib.clsStaticParameter.DeploymentMode = 0
        Try
            body()
        Finally
            ' Production is restored even if the body throws, whatever value the configuration
            ' held before.
            CommonLib.clsStaticParameter.DeploymentMode = 2
        End Try
    End Sub

    Public Sub WithStandInStopped(ByVal body As Action)
        StandInHosts.StandIn.Stop()
        Try
            body()
        Finally
            ' Start reloads Data.xml into a new document. Balance changes made by earlier requests
            ' are therefore lost after this.
            StandInHosts.StandIn.Start()
        End Try
    End Sub

    Public Function Example(ByVal strName As String) As String
        ' The path is relative to the working directory.
        Return IO.File.ReadAllText("../../../../examples/" & strName)
    End Function

    Public Function Run(ByVal iInterface As Integer, ByVal iRequest_Id As Integer, ByVal strRequest As String, Optional ByVal strNodes As String = "") As XmlDocument
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(strRequest)
        ' The transformation takes the interface id before the request id, the reverse of this
        ' helper's request-id-then-xml order.
        Return New FinacleIntegration.clsFinacleXMLtransformation().RequesXmlTransformation(xmlDoc, iInterface, iRequest_Id, strNodes)
    End Function

End Module

Public Class BuildTests

    <Fact>
    Public Sub InvalidInterfaceAnswersStatusFAndClosesTheRequest()
        Dim iRequest_Id As Integer = NewRequest(74)
        Dim xmlAnswer As XmlDocument = Run(74, iRequest_Id, Example("74_FetchInstruction.xml"))
        Assert.Equal("F", xmlAnswer.SelectSingleNode("/*/Data/Status").InnerText)
        Assert.Equal("You are calling invalid Interface.", xmlAnswer.SelectSingleNode("/*/Data/ErrorDesc").InnerText)
        Assert.Equal(xmlAnswer.InnerXml, StoredXml(iRequest_Id, 1))
        ' A missing CompleteTime makes the query return Nothing. CInt(Nothing) is 0, so the
        ' assertion fails instead of throwing.
        Assert.Equal(3, CInt(Scalar("SELECT Request_Status FROM Request_Profile WHERE Request_ID = @r AND Request_CompleteTime IS NOT NULL", New NpgsqlParameter("r", iRequest_Id))))
    End Sub

    <Fact>
    Public Sub NewDalRunsBothCallFormsAndQuotedApostrophes()
        ' ON CONFLICT DO NOTHING lets the test run again on the same database. The @X=1 inside the
        ' code checks that NewDal leaves quoted text alone.
        Scalar("INSERT INTO Error_Codes (RespCode, ErrorDesc) VALUES ('O''K @X=1', 'quoted') ON CONFLICT DO NOTHING")
        Dim objDal As New CommonLib.NewDal
        Assert.Equal("quoted", objDal.ExecScalerQuiery("UspGetErrorDesc @RespCode = 'O''K @X=1'"))
        Assert.Contains("<TRAN_PORT>9101</TRAN_PORT>", objDal.ExecScalerQuiery("UspGetInterfaceParametersXML @InterfaceID = 3, @Integration_Type = 6"))
        ' This is the positional form with no named arguments. A valid call with no matching rows
        ' gives an empty table.
        Assert.Equal(0, objDal.GetTableBySqlQuery("uspgetAMCSchemeDetails 987654321", "OrderDetails").Rows.Count)
        Assert.Equal("", objDal.ExecScalerQuiery("UspGetErrorDesc @RespCode = 'no such code'"))
    End Sub

    <Fact>
    Public Sub SecondSaveOfTheSameTypeReplacesTheText()
        Dim iRequest_Id As Integer = NewRequest(74)
        Dim objDBUpdate As New CommonLib.clsDBUpdate
        objDBUpdate.SaveRequestResponseXML(iRequest_Id, 5, "<first/>")
        objDBUpdate.SaveRequestResponseXML(iRequest_Id, 5, "<second/>")
        Assert.Equal("<second/>", StoredXml(iRequest_Id, 5))
        ' The second save replaced the first, so the request has a single row.
        Assert.Equal(1L, CLng(Scalar("SELECT count(*) FROM Request_XML WHERE Request_ID = @r", New NpgsqlParameter("r", iRequest_Id))))
    End Sub

End Class
