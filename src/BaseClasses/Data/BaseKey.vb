Option Strict On

Imports System.text

Imports BaseClasses
Imports BaseClasses.Data

Namespace BaseClasses.Data
''' <summary>
''' This is the abstract base class for all keys
''' </summary>
<Serializable()> _
Public MustInherit Class BaseKey

    Protected Sub New(ByVal name As String, ByVal tableDef As TableDefinition)
        _name = name
        _tabledefinition = tableDef
        _Columns = New ColumnList
    End Sub

    Protected Sub AddColumn(ByVal column As BaseColumn)
        _Columns.Add(column)
        ' The display label is rebuilt on every add, so it always reflects the full column list.
        UpdateDisplayName()
    End Sub

    ''' <summary>
    ''' Always called after a column is added, so the loop runs at least once and col ends on the
    ''' last column; an empty list would leave col as Nothing.
    ''' </summary>
    Private Sub UpdateDisplayName()
        Dim sb As New StringBuilder
        Dim col As BaseColumn = Nothing
        For Each col In _Columns
            If sb.Length > 0 Then sb.Append(",")
            sb.Append(col.InternalName)
        Next
        sb.Insert(0, " ")
        ' The prefix is the last column's table alias minus its final character. Columns "Id" and
        ' "Code" with alias "Tx" give "T Id,Code".
        sb.Insert(0, col.PhysicalTableAlias.Substring(0, col.PhysicalTableAlias.Length - 1))
        Me.DisplayName = sb.ToString
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Set this to TRUE to make this class instance readonly.
    ''' </summary>
    ''' <remarks>This is used for the singleton instances in each Definition class.</remarks>
    Public Property IsReadOnly() As Boolean
        Get
            Return _IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            _IsReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' This does the work of changing the object to readonly and should be called by the derived class.
    ''' </summary>
    Protected Sub SetReadOnly(ByVal b As Boolean)
        _isreadonly = b
    End Sub


    ''' <summary>
    ''' The name of the key
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If Me.IsReadOnly Then
                Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
            End If
            _name = value
        End Set
    End Property
    Private _IsReadOnly As Boolean = False
    Private _Name As String

    ''' <summary>
    ''' The Display Name is a string consisting of the table alias followed by a ' ' and the
    ''' column internal names appended by a ','
    ''' </summary>
    Public Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            _displayName = value
        End Set
    End Property
    Private _DisplayName As String

    ''' <summary>
    ''' The table definition instance this key belongs to
    ''' </summary>
    Public Property TableDefinition() As TableDefinition
        Get
            Return _tableDefinition
        End Get
        Set(ByVal value As TableDefinition)
            If Me.IsReadOnly Then
                Throw New InvalidOperationException("This object's properties cannot be modified because it is ReadOnly.")
            End If
            _tableDefinition = value
        End Set
    End Property
    Private _TableDefinition As TableDefinition

    ''' <summary>
    ''' The column definitions for this key
    ''' </summary>
    Public ReadOnly Property Columns() As ColumnList
        Get
            Return _columns
        End Get
    End Property
    Private _Columns As ColumnList

    ''' <summary>
    ''' Whether or not this key has more than one column in it
    ''' </summary>
    Public Overridable ReadOnly Property IsCompositeKey() As Boolean
        Get
            ' A single-column key is not composite; zero columns also gives False.
            Return Columns.Count > 1
        End Get
    End Property

#End Region


    ''' <summary>
    ''' ToDisplayString is called by ToString and gives subclasses opportunity to return
    ''' a different string. This should *only* be used for display purposes as the parser
    ''' does not know how to process it and numbers will fail on databases which use commas
    ''' and other numeric separators.
    ''' </summary>
    Public Overridable Function ToDisplayString(ByVal val As KeyValue) As String
        Return val.ToDisplayString
    End Function

    ''' <summary>
    ''' Returns TRUE if both objects are nothing, or if the first object is not nothing and equals the second
    ''' </summary>
    Public Shared Overloads Function Equals(ByVal obj1 As BaseKey, ByVal obj2 As BaseKey) As Boolean
        ' If both are nothing, return true
        If IsNothing(obj1) AndAlso IsNothing(obj2) Then
            Return True
        End If

        ' If the first is nothing, none is equal
        If IsNothing(obj1) Then
            Return False
        End If

        ' Reached only with a non-Nothing obj1; the instance Equals returns False when obj2 is
        ' Nothing.
        Return obj1.Equals(obj2)
    End Function

    ''' <summary>
    ''' This should return true if the name and tabledefinition are equal
    ''' and the obj is not nothing and of the same type
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Try
            If IsNothing(obj) Then
                Return False
            End If

            ' Accepts obj only if it is this instance's type or derived from it.
            If Not Me.GetType.IsInstanceOfType(obj) Then
                Return False
            End If

            Dim t As BaseKey = CType(obj, BaseKey)

            If Not String.Equals(Me.Name, t.Name) Then
                Return False
            End If

            ' Uses the shared TableDefinition.Equals, so two keys without a table definition still
            ' compare equal.
            If Not TableDefinition.Equals(Me.TableDefinition, t.TableDefinition) Then
                Return False
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the hashcode for the name of this key
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Try
            ' Only the name is hashed, so keys that are equal by name and table share a hash code.
            ' A Nothing name throws here and gives -1.
            Return Me.Name.GetHashCode
        Catch
            Return -1
        End Try
    End Function

    <Serializable()> _
    Public Enum KeyTypes
        PrimaryKey = 0
        ForeignKey = 1
    End Enum


    ''' <summary>
    ''' Returns whether the value is valid for the column or for the set of columns for
    ''' composite keys
    ''' </summary>
    Public MustOverride Function IsValidValue(ByVal val As KeyValue) As Boolean

    Public Function Contains(ByVal columnName As String) As Boolean
        For Each col As BaseColumn In Columns
            ' Matches either the column name or its internal name; Or evaluates both comparisons.
            If col.Name = columnName Or col.InternalName = columnName Then
                Return True
            End If
        Next
        Return False
    End Function

End Class ' Class BaseKey
End Namespace ' namespace
