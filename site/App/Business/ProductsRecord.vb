Imports BaseClasses.Data

Namespace BackEndExample.Business

    ''' <summary>
    ''' A row of the Products table.
    ''' </summary>
    <Serializable()>
    Public Class ProductsRecord
        Inherits PrimaryKeyRecord

        Public Const TypeName As String = "BackEndExample.Business.ProductsRecord, App.Site"

        Public Sub New()
            MyBase.New(ProductsTable.Instance)
        End Sub

    End Class

End Namespace
