' Runs the callers' stored-procedure calls on PostgreSQL. A call is written as
' "Proc @A=1,@B='x'" or "Proc 42" and is run as "SELECT * FROM Proc(A => 1, B => 'x')" or
' "SELECT * FROM Proc(42)".
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Global.CommonLib

    Public Class NewDal

        Private Shared ReadOnly strConnectionString As String = Configuration.ConfigurationManager.AppSettings("ConnectionString")

        ''' <summary>
        ''' Quoted values are skipped whole, so an @ inside one is left alone.
        ''' </summary>
        Private Shared ReadOnly rxNamedArgument As New Regex("'(?:[^']|'')*'|@(\w+)\s*=")

        Public Function GetTableBySqlQuery(ByVal sql As String, ByVal strTableName As String, Optional ByVal mode As Short = 0) As DataTable
            Using conn As New NpgsqlConnection(strConnectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand(ToSelect(sql), conn)
                    Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                        Dim dt As New DataTable(strTableName)
                        dt.Load(rdr)
                        Return dt
                    End Using
                End Using
            End Using
        End Function

        Public Function ExecScalerQuiery(ByVal sql As String) As String
            Dim dt As DataTable = GetTableBySqlQuery(sql, "Scalar")
            If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return ""
            Return CStr(dt.Rows(0)(0))
        End Function

        Private Shared Function ToSelect(ByVal sql As String) As String
            Dim parts As String() = sql.Trim().Split(New Char() {" "c}, 2)
            Dim strArguments As String = If(parts.Length > 1, parts(1), "")
            strArguments = rxNamedArgument.Replace(strArguments, Function(m) If(m.Groups(1).Success, m.Groups(1).Value & " =>", m.Value))
            Return "SELECT * FROM " & parts(0) & "(" & strArguments & ")"
        End Function

    End Class

End Namespace
