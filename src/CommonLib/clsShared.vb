' Created by the transformation classes at the start of each request; it holds nothing.
Namespace Global.CommonLib

    Public Class clsShared
    End Class

End Namespace
