Namespace BackEndExample.Business

    ''' <summary>
    ''' Names the example application shares: the connection string of site/Web.config its
    ''' tables use.
    ''' </summary>
    Public Module Schema
        Public Const ConnectionName As String = "DatabaseBackEnd"
    End Module

End Namespace
