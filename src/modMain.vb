' Starts one channel request from the command line:
'   FinacleIntegration <interface id> <request id> <request xml file> [primary identifier nodes]
' and prints the INT_Response_ document that clsFinacleXMLtransformation returns.
Module modMain

    Function Main(ByVal args As String()) As Integer
        Dim iInterface_Mode As Integer
        Dim iRequest_Id As Integer
        If args.Length < 3 OrElse args.Length > 4 OrElse Not Integer.TryParse(args(0), iInterface_Mode) OrElse Not Integer.TryParse(args(1), iRequest_Id) Then
            Console.Error.WriteLine("usage: FinacleIntegration <interface id> <request id> <request xml file> [primary identifier nodes]")
            Return 1
        End If
        Dim xmlDocIntegraRequest As New XmlDocument
        Try
            xmlDocIntegraRequest.Load(args(2))
        Catch ex As Exception
            Console.Error.WriteLine("error: cannot read request xml file " & args(2) & ": " & ex.Message)
            Return 1
        End Try
        Dim strPrimaryIdentifierNodes As String = If(args.Length = 4, args(3), "")
        Dim objTransformation As New clsFinacleXMLtransformation
        Console.WriteLine(objTransformation.RequesXmlTransformation(xmlDocIntegraRequest, iInterface_Mode, iRequest_Id, strPrimaryIdentifierNodes).OuterXml)
        Return 0
    End Function

End Module
