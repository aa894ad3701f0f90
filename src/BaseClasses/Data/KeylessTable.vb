' Table wrapper for definitions without a primary key. The public constructor runs the protected
' base setup and then stores the definition and the data adapter.
Imports System

Namespace BaseClasses.Data

    <Serializable()> _
    Public Class KeylessTable
        Inherits BaseTable

        Protected Sub New()
			MyBase.New()
		End Sub
		
        Public Sub New(ByVal definition As TableDefinition, ByVal adapter As IRelationalDataAdapter)
            Me.New()
            Me.TableDefinition = definition
            Me.DataAdapter = adapter
        End Sub

    End Class

End Namespace
