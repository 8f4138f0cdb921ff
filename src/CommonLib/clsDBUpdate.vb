' Records a request's progress: its status with the time of each step, the XML documents it
' sends and receives, and the stub reply file named for it.
Imports Npgsql

Namespace Global.CommonLib

    Public Class clsDBUpdate

        Private Shared ReadOnly strConnectionString As String = Configuration.ConfigurationManager.AppSettings("ConnectionString")

        ''' <summary>
        ''' Sets Request_Status and stamps the named time column (Request_ProcessTime or
        ''' Request_CompleteTime) with the current time.
        ''' </summary>
        Public Sub UpdateRequestStatusByReqId(ByVal Request_ID As Integer, ByVal Request_Status As Integer, ByVal strColumnName As String)
            Execute("UPDATE Request_Profile SET Request_Status = @status, " & New NpgsqlCommandBuilder().QuoteIdentifier(strColumnName.ToLowerInvariant()) & " = now() WHERE Request_ID = @id",
                    New NpgsqlParameter("status", Request_Status), New NpgsqlParameter("id", Request_ID))
        End Sub

        ''' <summary>
        ''' Keeps one row per request and XML type; saving the same pair again replaces the text.
        ''' </summary>
        Public Sub SaveRequestResponseXML(ByVal Request_ID As Integer, ByVal XMLType As Integer, ByVal XMLText As String)
            Execute("INSERT INTO Request_XML (Request_ID, Request_XML_Type, XMLText) VALUES (@id, @type, @text) ON CONFLICT (Request_ID, Request_XML_Type) DO UPDATE SET XMLText = EXCLUDED.XMLText",
                    New NpgsqlParameter("id", Request_ID), New NpgsqlParameter("type", XMLType), New NpgsqlParameter("text", XMLText))
        End Sub

        Public Function getBankingResponseFileNameByRequestID(ByVal Request_ID As Integer) As String
            Using conn As New NpgsqlConnection(strConnectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand("SELECT BankingResponseFileName FROM Request_Profile WHERE Request_ID = @id", conn)
                    cmd.Parameters.AddWithValue("id", Request_ID)
                    Dim objValue As Object = cmd.ExecuteScalar()
                    Return If(objValue Is Nothing OrElse IsDBNull(objValue), "", CStr(objValue))
                End Using
            End Using
        End Function

        Private Sub Execute(ByVal sql As String, ByVal ParamArray parameters As NpgsqlParameter())
            Using conn As New NpgsqlConnection(strConnectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand(sql, conn)
                    cmd.Parameters.AddRange(parameters)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
