Imports System

Namespace BaseClasses.Data

    <Serializable()> _
    Public Class KeylessVirtualTable
        Inherits BaseTable

        Protected Sub New()
			MyBase.New()
		End Sub
		
        ''' <summary>
        ''' Sets the definition and adapter after the protected constructor runs the base setup.
        ''' </summary>
        Public Sub New(ByVal definition As TableDefinition, ByVal adapter As IRelationalDataAdapter)
            Me.New()
            Me.TableDefinition = definition
            Me.DataAdapter = adapter
        End Sub

        ''' <summary>
        ''' A table built without a record class (the tables DataSource queries through) gives
        ''' KeylessVirtualRecords.
        ''' </summary>
        Public Overrides Function CreateRecord() As IRecord
            If IsNothing(Me.RecordClassName) Then Return New KeylessVirtualRecord(Me)
            Return MyBase.CreateRecord()
        End Function

    End Class

End Namespace
