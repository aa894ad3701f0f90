Imports System.Collections.Generic

Namespace GalvaVik.Base.Data

    ''' <summary>
    ''' Columns of a child table, each mapped to a named parent-table column. It also holds the
    ''' settings that turn a parent record into display text.
    ''' </summary>
    <Serializable()> _
    Public Class ForeignKey
        Inherits BaseKey

#Region " Member Variables "
        ''' <summary>
        ''' Entry i names the parent column for Columns(i). GetPrimaryKeyColumnName relies on this,
        ''' and AddRelationship adds to both in one call.
        ''' </summary>
        Private _PrimaryKeyColumnMap As ArrayList
        ''' <summary>
        ''' Comma-separated parent column names, each resolved with GetByAnyName.
        ''' </summary>
        Private _PrimaryKeyDisplayColumns As String
        Private _PrimaryKeyDisplayFormat As String = Nothing
        Private _PrimaryKeyTableDefinition As TableDefinition
#End Region

#Region " Properties "
        Public Property PrimaryKeyTableDefinition() As TableDefinition
            Get
                Return _PrimaryKeyTableDefinition
            End Get
            Set(ByVal Value As TableDefinition)
                ' Once the key is read-only, the parent table can no longer change.
                If IsReadOnly Then
                    Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                End If
                _PrimaryKeyTableDefinition = Value
            End Set
        End Property

        Public Property PrimaryKeyDisplayColumns() As String
            Get
                Return _PrimaryKeyDisplayColumns
            End Get
            Set(ByVal Value As String)
                If IsReadOnly Then
                    Throw New InvalidOperationException(NOT_WRITABLE_MSG)
                End If
                ' Nothing or "" is ignored and the previous value is kept. AddRelationship writes
                ' the field directly instead.
                If Not Value Is Nothing AndAlso Value.Length > 0 Then
                    _PrimaryKeyDisplayColumns = Value
                End If
            End Set
        End Property

        Public Property PrimaryKeyDisplayFormat() As String
            Get
                Return _PrimaryKeyDisplayFormat
            End Get
            Set(ByVal Value As String)
                ' String.Format pattern whose {0}, {1}, ... follow the order of the display
                ' columns. Nothing joins the values with "," instead.
                _PrimaryKeyDisplayFormat = Value
            End Set
        End Property

        Public Overridable ReadOnly Property IsExpandsValues() As Boolean
            Get
                ' Trim(Nothing) returns "" in VB, so Nothing gives False.
                Return Len(Trim(PrimaryKeyDisplayColumns)) > 0
            End Get
        End Property
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Initializes a new instance of the ForeignKey class.
        ''' </summary>
        ''' <param name="name">The name of the Foreign Key.</param>
        ''' <param name="tableDef">The TableDefinition of the table root of this
        ''' Foreign Key.</param>
        ''' <param name="primaryKeyTableDefinition">The TableDefinition of the
        ''' associated Primary Key table root for this Foreign Key.  This value
        ''' will be validated against AddRelationship calls.</param>
        Public Sub New(ByVal name As String, ByVal tableDef As TableDefinition, _
                ByVal primaryKeyTableDefinition As TableDefinition)
            MyBase.New(name, tableDef)
            Me.PrimaryKeyTableDefinition = primaryKeyTableDefinition

            Me._PrimaryKeyColumnMap = New ArrayList
            Me._PrimaryKeyDisplayColumns = Nothing
        End Sub
#End Region

#Region " AddRelationship Method "
        ''' <summary>
        ''' Adds a Column Relationship to this Foreign Key and adds the Column
        ''' to the list of Columns in this Key.
        ''' </summary>
        ''' <param name="column">The Column in this Key.</param>
        ''' <param name="primayKeyColumn">The Column name in the related Key's
        ''' Column list represented as the primary Key in this relationship.
        ''' </param>
        ''' <param name="primaryKeyDisplayColumns">Deprecated parameter to set
        ''' the value for the Column name in the related Key's Column list that
        ''' represents the text value for the primayKeyColumn.  This value should
        ''' be specified with the primaryKeyDisplayColumns parameter for all 
        ''' Column adapters in this key, or empty String for all Column adapters
        ''' in which it is not used.</param>
        Public Sub AddRelationship(ByVal column As BaseColumn, _
                ByVal primayKeyColumn As String, _
                ByVal primaryKeyDisplayColumns As String)
            ' Each call replaces the display columns, so the last call wins. That is why the same
            ' value is expected on every call.
            Me.AddColumn(column)
            Me._PrimaryKeyColumnMap.Add(primayKeyColumn)
            Me._PrimaryKeyDisplayColumns = primaryKeyDisplayColumns
        End Sub
#End Region

#Region " GetPrimaryKeyColumnName Method "
        ''' <summary>
        ''' Returns the name of the physical Column in the Primary Key table.
        ''' This method is needed by the Serializer to export the XML file.
        ''' </summary>
        ''' <param name="column">The Column to get the related Column from</param>
        ''' <returns>Returns the Column Adaptert value in the parallel Column 
        ''' Adapter List.</returns>
        Public Function GetPrimaryKeyColumnName(ByVal column As BaseColumn) As String
            If Me.Columns.Contains(column) Then
                Return CType(Me._PrimaryKeyColumnMap.Item(Me.Columns.IndexOf(column)), String)
            End If
            ' Columns outside this key have no parent mapping.
            Return Nothing
        End Function

        Public Function GetParentColumn(ByVal childColumn As BaseColumn) As BaseColumn
            Dim parentColumnName As String = Me.GetPrimaryKeyColumnName(childColumn)
            ' The mapped name is resolved by any of its names in the parent table's column list.
            Dim parentColumn As BaseColumn = Me.PrimaryKeyTableDefinition.ColumnList.GetByAnyName(parentColumnName)
            Return parentColumn
        End Function

#End Region

#Region " GetPrimaryKeyDisplayColumns Method "
        ''' <summary>
        ''' Returns the Column Adapters representing the display Columns from
        ''' the related table in the list of Columns to display.
        ''' </summary>
        ''' <returns>Returns a physical array of BaseColumn objects.</returns>
        Public Function GetPrimaryKeyDisplayColumns() As BaseColumn()
            If IsNothing(Me.PrimaryKeyDisplayColumns) OrElse Me.PrimaryKeyDisplayColumns.Trim().Length = 0 Then
                Return Nothing
            End If
            Dim primaryTableDef As TableDefinition = Me.PrimaryKeyTableDefinition
            Dim colArrayList As New ArrayList
            Dim c As String
            ' Entries are not trimmed, so "Name, City" passes " City", with its leading space, to
            ' GetByAnyName.
            For Each c In Me.PrimaryKeyDisplayColumns.Split(",".ToCharArray())
                colArrayList.Add(primaryTableDef.ColumnList.GetByAnyName(c))
            Next
            Return (CType(colArrayList.ToArray(GetType(BaseColumn)), BaseColumn()))
        End Function
#End Region

#Region " IsValidValue Method "

        ''' <summary>
        ''' Checks to see if the specified KeyValue object is a compliant
        ''' Value object.
        ''' </summary>
        ''' <param name="val">The KeyValue object to check</param>
        ''' <returns>True if the KeyValue is a valid values, otherwise False.</returns>
        Public Overrides Function IsValidValue(ByVal val As KeyValue) As Boolean
            If IsNothing(val) Then
                Return (False)
            End If
            ' A valid value has one entry per key column, and every name must appear among the
            ' mapped parent column names. Entry order is not checked.
            If val.Count <> Me.Columns.Count Then
                Return (False)
            End If
            Dim i As Integer
            For i = 0 To val.Count - 1
                If Not Me._PrimaryKeyColumnMap.Contains(val.ColumnName(i)) Then
                    Return (False)
                End If
            Next
            Return (True)
        End Function

#End Region

#Region " ToDisplayString Method "
        ''' <summary>
        ''' Takes the specified Record and creates a String to be displayed 
        ''' for the user which represents the "Display Value" of the specified
        ''' Record based on the PrimaryKeyDisplayColumns property's value.
        ''' </summary>
        ''' <param name="record">The Record that will have a new String object
        ''' created that represents the display value for the Record.</param>
        ''' ---------------------------------------------------------------
        Public Overloads Function ToDisplayString(ByVal record As IRecordWithPrimaryKey) _
                As String

            If IsNothing(record) Then
                Throw New ArgumentNullException()
            End If

            ' Display text is built from parent-table records only.
            If Not record.TableAccess.TableDefinition.Equals(Me.PrimaryKeyTableDefinition) Then
                Throw New ArgumentOutOfRangeException("record", record, _
                    "object is not a record in this Column's associated table")
            End If

            If IsNothing(Me.PrimaryKeyDisplayColumns) OrElse Me.PrimaryKeyDisplayColumns.Trim().Length = 0 Then
                ' With no display columns, the record's own ID supplies the text.
                Return record.GetID().ToDisplayString()
            End If

            Dim columns As BaseColumn() = Me.GetPrimaryKeyDisplayColumns()
            Dim c As BaseColumn
            Dim values As New ArrayList
            For Each c In columns
                values.Add(c.ToDisplayString(record.GetValue(c)))
            Next
            Dim valueStrings As String() = CType(values.ToArray(GetType(String)), String())

            If IsNothing(Me.PrimaryKeyDisplayFormat) Then
                ' The values are joined with "," and no space. For example, "Smith" and "John"
                ' give "Smith,John", while the format "{1} {0}" gives "John Smith". A placeholder
                ' beyond the number of display columns makes String.Format throw FormatException.
                Return (Join(valueStrings, ","))
            Else
                Return (String.Format(Me.PrimaryKeyDisplayFormat, valueStrings))
            End If
        End Function

#End Region

#Region " IsParentKey "

        ''' <summary>
        ''' Tests whether this Foreign Key is the counter part for the specified
        ''' Primary Key. This method checks to see if this Foreign Key's related
        ''' table's Primary Key has the same column specified by this Foreign Key's 
        ''' parent foreign key mapping and if the specified Primary Key passed is
        ''' a Primary Key in this Foreign Key's Primary Key table but not necessarily
        ''' that table's Primary Key.
        ''' </summary>
        ''' <param name="pk">The primary key to check if this foreign key 
        ''' corresponds to.</param>
        ''' <returns>Boolean indicating whether or not this foreign key corresponds
        ''' to the 'pk' parameter.</returns>
        Public Function IsParentKey(ByVal pk As PrimaryKey) As Boolean
            If IsNothing(pk) Then
                Return False
            End If

            ' the quickest check is to compare counts
            If Me.Columns.Count <> pk.Columns.Count Then
                Return False
            End If

            ' even though their table and column counts may match,
            ' it's possible these belong to different branches
            ' (besides the root) of the same table. So we have to 
            ' check that the tables are the same.
            If Not Me.PrimaryKeyTableDefinition.Equals(pk.TableDefinition) Then
                Return False
            End If

            Dim childColumn As BaseColumn
            For Each childColumn In Me.Columns
                Dim parentColumn As BaseColumn = Me.GetParentColumn(childColumn)
                ' Every mapped parent column has to be one of the key's columns.
                If Not pk.Columns.Contains(parentColumn) Then
                    Return False
                End If
            Next
            Return True
        End Function

#End Region

#Region " IsReferenceToInnerTablePrimaryKey "

        ''' <summary>
        ''' Tests if this Foreign Key is a reference to an Inner Table in a Detail Grid
        ''' and if the Parent Key Columns represent the same Column in the Primary Key
        ''' of the Inner Table (as opposed to being determined through a join of columns).
        ''' </summary>
        Friend ReadOnly Property IsReferenceToInnerTablePrimaryKey() As Boolean
            Get

                ' Checks against the parent table's own primary key, not against an arbitrary key
                ' on that table.
                Dim parentPK As PrimaryKey = Me.PrimaryKeyTableDefinition.PrimaryKey

                If Me.IsParentKey(parentPK) Then

                    Dim childColumn, parentColumn As BaseColumn
                    For Each childColumn In Me.Columns

                        ' cannot assume that child columns on a value in a child table
                        ' also exist in the parent table other than through a mapping
                        ' by relationship those are the parent columns
                        parentColumn = childColumn.InnerColumn

                        ' A child column with no inner column cannot point at the parent key
                        ' directly.
                        If IsNothing(parentColumn) OrElse Not parentPK.Columns.Contains(parentColumn) Then
                            Return False
                        End If

                    Next

                    Return True
                End If

                Return False
            End Get
        End Property


#End Region


    End Class

End Namespace
