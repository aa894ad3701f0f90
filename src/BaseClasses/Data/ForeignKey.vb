Imports BaseClasses
Imports BaseClasses.Data


Namespace BaseClasses.Data

	''' <summary>
	''' Represents a Foreign Key in the database.
	''' </summary>
	<Serializable()> _
	Public Class ForeignKey
        Inherits BaseKey


#Region "ForeignKey Constructors and Destructors"

#Region "Constructors"

		''' <summary>
		''' Constructor for setting up a ForeignKey
		''' </summary>
		''' <param name="name">Name of the Foreign Key</param>
		''' <param name="tableDef">Name of the Foreign Key table</param>
		''' <param name="primaryKeyTableDefinition">Table that Foreign key references</param>
		Public Sub New(ByVal name As String, ByVal tableDef As TableDefinition, ByVal primaryKeyTableDefinition As TableDefinition)
			MyBase.New(name, tableDef)

			' This goes through the property, so the ReadOnly check runs during construction too.
			Me.PrimaryKeyTableDefinition = primaryKeyTableDefinition

			Me._PrimaryKeyColumnMap = New ArrayList

			Me._PrimaryKeyDisplayColumns = Nothing
			' This stays True until the first AddRelationship copies the column's own flag.
			Me._ApplyDisplayAs = True
		End Sub

#End Region
#End Region

#Region "ForeignKey Properties"

		Private _PrimaryKeyColumnMap As ArrayList


		Private _PrimaryKeyDisplayColumns As String

		Private _ApplyDisplayAs As Boolean


		Private _PrimaryKeyDisplayFormat As String = Nothing


		''' <summary>
		''' Get/set the Table Definition for the Primary Key
		''' </summary>
		Private _PrimaryKeyTableDefinition As TableDefinition
        Public Property PrimaryKeyTableDefinition() As TableDefinition
            Get
                Return _PrimaryKeyTableDefinition
            End Get
            Set(ByVal value As TableDefinition)
                If Me.IsReadOnly Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
                End If

                _PrimaryKeyTableDefinition = value
            End Set
        End Property


		''' <summary>
		''' Get/set the columns that map all the Foreign Key columns to the primary key columns.
		''' This is typically a list of columns, e.g. Name,Alias
		''' 
		''' If not set, it will default to the first non-image and non-unique identifier columns 
		''' of the primary key table.
		''' </summary>
		Public Property PrimaryKeyDisplayColumns() As String
			Get
				Return Me._PrimaryKeyDisplayColumns
			End Get
			Set(ByVal Value As String)
				If (Me.IsReadOnly) Then
                    Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
				End If

                ' A null or empty value is ignored, so display columns once set cannot be cleared
                ' through this setter.
                If (Not Value Is Nothing AndAlso Value.Length > 0) Then
                    Me._PrimaryKeyDisplayColumns = Value
                End If
            End Set
		End Property

		Public ReadOnly Property IsApplyDisplayAs() As Boolean
			Get
				Return Me._ApplyDisplayAs
			End Get
		End Property

		Public Property PrimaryKeyDisplayFormat() As String
			Get
				Return _PrimaryKeyDisplayFormat
			End Get
			Set(ByVal value As String)
				_PrimaryKeyDisplayFormat = value
			End Set
		End Property

        Public Overridable ReadOnly Property IsExpandsValues() As Boolean
            Get
                ' VB's Trim and Len treat Nothing as empty, so unset display columns give False.
                Return Len(Trim(Me.PrimaryKeyDisplayColumns)) > 0
            End Get
        End Property


#Region "ForeignKey Base Class Implementation"

#End Region

#End Region

#Region "ForeignKey Public Methods"

		''' <summary>
		''' Add a column as part of the relationship
		''' </summary>
		''' <param name="column">The column that represents the foreign key column.</param>
		''' <param name="primayKeyColumn">the primary key column that 
		''' <c>column</c> maps to.</param>
		''' <param name="primaryKeyDisplayColumns">Set if the display columns are different
		''' from those defined in the primary key.</param>
		''' <remarks>Should only be used to create a definition, not though the UI.</remarks>
		Public Sub AddRelationship(ByVal column As BaseColumn, ByVal primayKeyColumn As String, ByVal primaryKeyDisplayColumns As String)
			Me.AddColumn(column)

			Me._PrimaryKeyColumnMap.Add(primayKeyColumn)
			' Each call overwrites the display columns and the ApplyDisplayAs flag, so the last
			' relationship added decides both, even Nothing.
			Me._PrimaryKeyDisplayColumns = primaryKeyDisplayColumns

			Me._ApplyDisplayAs = column.IsApplyDisplayAs

		End Sub


		Public Function GetPrimaryKeyColumnName(ByVal column As BaseColumn) As String

			If (Me.Columns.Contains(column) = True) Then
                ' This relies on _PrimaryKeyColumnMap holding the parent column name at the same
                ' index as its column in Columns. Each AddRelationship call adds one entry to
                ' each.
                Return CType(Me._PrimaryKeyColumnMap(Me.Columns.IndexOf(column)), String)
			Else
                Return Nothing
			End If

		End Function


		''' <summary>
		''' Given a Foreign Key column, retrieve its corresponding parent (primary key) column
		''' </summary>
		''' <param name="childColumn">The Foreign key column</param>
		''' <returns>Parent column (primary key column)</returns>
		Public Function GetParentColumn(ByVal childColumn As BaseColumn) As BaseColumn

			' Given a child (FK column), retrieve the name of the parent column
			Dim parentColumnName As String = Me.GetPrimaryKeyColumnName(childColumn)

            Return Me.PrimaryKeyTableDefinition.ColumnList.GetByAnyName(parentColumnName)
		End Function

		''' <summary>
		''' Given a ColumnList panel and a DFKA formula, figure out the columns used in the formula.
		''' E.g. =Project.Name+" "+Project.Title
		''' returns the Name, and Title columns 
		''' </summary>
        Public Shared Function GetColumnListForDFKAFormula(colList As BaseClasses.Data.ColumnList, dfka As String) As ArrayList
            ' The formula is lowercased here and each name is lowercased before the search, so
            ' matching ignores case.
            dfka = dfka.Trim().ToLowerInvariant()
            Dim returnVal As ArrayList = New ArrayList()
            If (colList Is Nothing OrElse colList.Count = 0) Then Return returnVal
            If (String.IsNullOrEmpty(dfka)) Then Return returnVal

            ' Order the column list descendingly, based upon the length of the column names
            Dim orderedCols = New ColumnList()
            For Each col As BaseColumn In colList
                If (orderedCols.Count = 0) Then
                    orderedCols.Add(col)
                    Continue For
                End If
                Dim added As Boolean = False
                For i As Integer = 0 To orderedCols.Count - 1
                    ' Inserting before the first column whose name is no longer keeps the list
                    ' sorted longest name first, so "ProjectName" is tested before "Name" and
                    ' "name" inside "projectname" is not taken as a separate column. Of two
                    ' equal-length names, the later one comes first.
                    If (DirectCast(orderedCols(i), BaseColumn).InternalName.Length <= col.InternalName.Length) Then
                        orderedCols.Insert(i, col)
                        added = True
                        Exit For ' break
                    End If
                Next
                If (Not added) Then
                    orderedCols.Add(col)
                End If
            Next

            ' possibly strip tablename from  formula,  e.g. if name is ProjName.projtitle,  tablename would be projTabl.projTitle
            Dim projectTableName As String = DirectCast(colList(0), BaseColumn).TableDefinition.TableCodeName.ToLowerInvariant()
            ' The table prefix is removed only after a space, "=", "(" or "+", together with that
            ' character. With table code name "project", =project.name+" "+project.title becomes
            ' name+" "title. This is harmless because the string is only searched afterwards.
            dfka = dfka.Replace(" " + projectTableName + ".", "").Replace("=" + projectTableName + ".", "").Replace("(" + projectTableName + ".", "").Replace("+" + projectTableName + ".", "")

            For Each col As BaseColumn In orderedCols
                ' Contains is a plain substring test on the lowercased formula, not a whole-word
                ' match.
                If (Not String.IsNullOrEmpty(col.InternalName) AndAlso dfka.Contains(col.InternalName.ToLowerInvariant())) OrElse (Not String.IsNullOrEmpty(col.CodeName) AndAlso dfka.Contains(col.CodeName.ToLowerInvariant())) Then
                    returnVal.Add(col)

                    ' Removing the matched name stops a shorter name contained in it from matching
                    ' again. Both the internal name and the code name are removed.
                    dfka = dfka.Replace(col.InternalName.ToLowerInvariant(), "")
                    If Not String.IsNullOrEmpty(col.CodeName) Then dfka = dfka.Replace(col.CodeName.ToLowerInvariant(), "")
                End If
            Next
            Return returnVal
        End Function

        ''' <summary>
        ''' Get the primary key display columns, which is derived from following information in priority
        '''     * The PrimaryKeyDisplayColumns definition, in Foreign Key level
        '''     * The first non-Image column in the primary key
        ''' The that information found can be in 1) a list or column name DFKA formula 
        ''' </summary>
        ''' <remarks>This member should be used everywhere instead of retrieving the value of PrimaryKeyDisplayColumns 
        ''' because the primary key display columns defined by a foreign key does not always coincide with the primary key 
        ''' of the primary key table.</remarks>
        Public Function GetPrimaryKeyDisplayColumns() As BaseColumn()
            ' Returns Nothing rather than an empty array when no display columns are set, so
            ' callers must check for it.
            If (IsNothing(PrimaryKeyDisplayColumns) OrElse PrimaryKeyDisplayColumns.Trim().Length = 0) Then Return Nothing

            Dim primaryTableDef As TableDefinition = PrimaryKeyTableDefinition

            Dim columns As ArrayList = New ArrayList()
            Dim column As BaseColumn = Nothing
            ' A leading "=" marks a DFKA formula. Otherwise the value is a comma-separated list of
            ' column names.
            If (PrimaryKeyDisplayColumns.Trim().StartsWith("=")) Then
                columns = GetColumnListForDFKAFormula(primaryTableDef.ColumnList, PrimaryKeyDisplayColumns.Trim())
            Else
                Dim names As String() = PrimaryKeyDisplayColumns.Split(",".ToCharArray())
                For Each name As String In names
                    ' Names not found are skipped silently, so "Name,Bogus" yields one column.
                    column = primaryTableDef.ColumnList.GetByAnyName(name)
                    If (Not IsNothing(column)) Then columns.Add(column)
                Next
            End If
			Return CType(columns.ToArray(GetType(BaseColumn)), BaseColumn())
		End Function

		Public Overrides Function IsValidValue(ByVal val As KeyValue) As Boolean
			If IsNothing(val) Then Return False

			' The count must match and every column name must be a mapped parent column. Order is
			' not checked.
			If (val.Count <> Me.Columns.Count) Then Return False

			For i As Integer = 0 To val.Count - 1
				If (Me._PrimaryKeyColumnMap.Contains(val.ColumnName(i)) = False) Then
					Return False
				End If
			Next
			Return True
		End Function


		Public Overloads Function ToDisplayString(ByVal record As IPrimaryKeyRecord) As String

			If IsNothing(record) Then
				Throw New ArgumentNullException()
			End If
			' The record must belong to the table this key references.
			If (record.TableAccess.TableDefinition.Equals(Me.PrimaryKeyTableDefinition) = False) Then
				Throw New ArgumentOutOfRangeException("record", record, "object is not a record in this Column's associated table")
			End If

            ' With no display columns, the text falls back to the record ID.
            If (IsNothing(PrimaryKeyDisplayColumns) OrElse PrimaryKeyDisplayColumns.Trim().Length = 0) Then
                Return record.GetID().ToDisplayString()
            End If

            Dim columns As BaseColumn() = Me.GetPrimaryKeyDisplayColumns()

            Dim returnVal As ArrayList = New ArrayList()
            For Each column As BaseColumn In columns
                returnVal.Add(column.ToDisplayString(record.GetValue(column)))
            Next
            Dim strValues As String() = CType(returnVal.ToArray(GetType(String)), String())

            If IsNothing(PrimaryKeyDisplayFormat) Then
                ' The values are joined with a bare comma and no space.
                Return Join(strValues, ",")
            Else
                ' The placeholders index the display values in display-column order. With
                ' Name,Title, "{1} ({0})" gives "Title (Name)".
                Return String.Format(PrimaryKeyDisplayFormat, strValues)
            End If
        End Function

        ''' <summary>
        ''' Check if a primary key corresponds to the target item of this foreign key
        ''' </summary>
        ''' <returns>True if the primary key is equals to the target.</returns>
        Public Function IsParentKey(pk As PrimaryKey) As Boolean
            If IsNothing(pk) Then Return False
            ' The key must have the same column count and the same table, and it must contain
            ' every mapped parent column.
            If (Me.Columns.Count <> pk.Columns.Count) Then Return False
            If (Not PrimaryKeyTableDefinition.Equals(pk.TableDefinition)) Then Return False

            For Each col As BaseColumn In Me.Columns
                Dim parentCol As BaseColumn = GetParentColumn(col)
                If (Not pk.Columns.Contains(parentCol)) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Check whether the primary key of the table is a reference of this foreign key's values.
        ''' </summary>
        Friend ReadOnly Property IsReferenceToInnerTablePrimaryKey As Boolean
            Get
                Dim primaryKey As PrimaryKey = PrimaryKeyTableDefinition.PrimaryKey
                If Not IsParentKey(primaryKey) Then Return False

                For Each col As BaseColumn In Columns
                    Dim parentCol As BaseColumn = col.InnerColumn
                    ' Beyond IsParentKey, each column's InnerColumn must be a primary key column
                    ' whose physical table has the referenced table's name.
                    If IsNothing(parentCol) OrElse Not primaryKey.Columns.Contains(parentCol) OrElse PrimaryKeyTableDefinition.Name <> parentCol.PhysicalTableDefinition.Name Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

#End Region

    End Class
End Namespace
