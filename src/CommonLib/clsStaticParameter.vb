' Settings shared by every transformation class: the deployment mode and stub folder from
' App.config, and the response codes whose descriptions GenerateErrorXml looks up.
Namespace Global.CommonLib

    Public Class clsStaticParameter

        ''' <summary>
        ''' 2 = Production, 0 = Stub, as the DeploymentMode enums of the transformation classes.
        ''' </summary>
        Public Shared DeploymentMode As Integer = CInt(Configuration.ConfigurationManager.AppSettings("DeploymentMode"))

        ''' <summary>
        ''' Folder of the canned replies, ending with a separator; a relative setting is taken from
        ''' the program folder.
        ''' </summary>
        Public Shared PathReqRespFolder_Stub As String = IO.Path.Combine(AppContext.BaseDirectory, Configuration.ConfigurationManager.AppSettings("PathReqRespFolder_Stub"))

        Public Shared ErrorRespCodeCommunicationFailed As String = "CommunicationFailed"
        Public Shared ErrorRespCodeXMLTransformation As String = "XMLTransformation"

    End Class

End Namespace
