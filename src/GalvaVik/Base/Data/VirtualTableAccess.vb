Namespace GalvaVik.Base.Data
    ''' <summary>
    ''' Table access over a virtual table whose records are built from inner tables.
    ''' </summary>
    <Serializable()> _
    Public Class VirtualTableAccess
        Inherits TableAccessWithPrimaryKey

        ''' <summary>
        ''' This protected default constructor is meant for Serialization purposes.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
        End Sub

        Public Sub New(ByVal definition As TableDefinition, ByVal dataAdapter As IRelationalDataAdapter)
            MyClass.New()

            Me.TableDefinition = definition
            Me.DataAdapter = dataAdapter
        End Sub

        ''' <summary>
        ''' Deleting goes through the inner records. GetRecord must return a VirtualRecord for this
        ''' cast to succeed.
        ''' </summary>
        Protected Friend Overrides Sub DeleteRecordHelper(ByVal id As KeyValue)
            ' Delete the inner records.
            Dim r As VirtualRecord = CType(Me.GetRecord(id, True), VirtualRecord)
            r.DeleteInnerRecords()

        End Sub

        ''' <summary>
        ''' This method is actually meant to be called only once if we are doing
        ''' opaque connector.  Either way, it is not meant for calling from 
        ''' any Business Service.
        ''' </summary>
        ''' <param name="col">The column in outer table also physically present in
        ''' one of inner tables.</param>
        ''' <returns></returns>
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Overridable Function GetKeyToInnerTable(ByVal col As BaseColumn) As ForeignKey
            If IsNothing(col) Then
                Throw New ArgumentNullException("col")
            End If

            ' Get all links between inner table keys and outer table 
            ' which have one of its physical column matching with "col" supplied.
            Dim keys() As ForeignKey = Nothing
            Dim colFound As BaseColumn = Nothing
            Dim fk As ForeignKey = Nothing

            Dim innerDef As TableDefinition = col.InnerTableDefinition
            Dim pk As PrimaryKey = innerDef.PrimaryKey

            keys = GetKeysToInnerTables()
            For Each fk In keys
                ' Only the first column of each key is compared. A key matches when that column
                ' shares col's physical table alias and the key links to the primary key of col's
                ' inner table. The first match wins, and Nothing is returned when none matches.
                colFound = CType(fk.Columns(0), BaseColumn)
                If col.PhysicalTableAlias = colFound.PhysicalTableAlias _
                    AndAlso fk.IsParentKey(pk) _
                  Then
                    Return fk
                End If
            Next
            Return Nothing
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Overridable Function GetKeysToInnerTables() As ForeignKey()
            Dim tableKeys As New ArrayList(Me.TableDefinition.ForeignKeys.Count)
            Dim aFK As ForeignKey

            For Each aFK In Me.TableDefinition.ForeignKeys
                If aFK.IsReferenceToInnerTablePrimaryKey Then
                    tableKeys.Add(aFK)
                End If
            Next

            Dim keys() As ForeignKey = CType( _
                                   tableKeys.ToArray(GetType(ForeignKey)), _
                                   ForeignKey() _
                                   )
            Return keys
        End Function

    End Class
End Namespace
