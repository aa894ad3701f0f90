' Bundles an encoder, an adapter and two flags for SQL generation; both flags default to False.
Namespace BaseClasses.Data.SqlProvider
    Public Class SqlGenerationArgs
        Public Property Encoder As IAdapterSqlFragmentEncoder
        Public Property Adapter As IRelationalDataAdapter
        Public Property GenerateCheckSum As Boolean = False
        Public Property [Internal] As Boolean = False
    End Class
End Namespace
