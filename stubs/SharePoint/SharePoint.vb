' STAND-IN: a plain replacement for the few Microsoft.SharePoint types that
' BaseClasses.Utils.SharePointFunctions calls. SharePoint cannot run here. SPContext.Current is
' set by whoever plays the SharePoint host (the tests); it is Nothing otherwise, as outside a
' SharePoint site.
Namespace Microsoft.SharePoint

    Public Class SPContext
        Public Shared Property Current As SPContext
        Public Property Web As SPWeb
    End Class

    Public Class SPWeb
        Public Property ID As Guid
        Public Property Title As String
        Public Property CurrentUser As SPUser
    End Class

    Public Class SPUser
        Public Property LoginName As String
        Public Property Name As String
        Public Property Groups As New SPGroupCollection()
    End Class

    Public Class SPGroupCollection
        Inherits System.Collections.ObjectModel.Collection(Of SPGroup)
    End Class

    Public Class SPGroup
        Public Property Name As String
    End Class

End Namespace
