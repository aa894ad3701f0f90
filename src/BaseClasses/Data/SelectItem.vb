Imports System.Collections.Generic
Imports System.Web

Namespace BaseClasses.Data

#Region " SelectItem "

''' <summary>
''' Describes one entry of a select list: a single column, all columns of a table, or an operation
''' over other select items. Operation items form a tree through LeftItem and RightItem, and unary
''' operations use only LeftItem.
''' </summary>
Public Class SelectItem

    Private _Type As ItemType
    Private _As As String
    Private _Operation As Operation
    Private _LeftItem As SelectItem
    Private _RightItem As SelectItem
    Private _Column As BaseColumn
    Private _TableInstance As BaseTable
    Private _Prefix As String
    Private _TableAlias As String = ""

    ' Type of select item
    Enum ItemType
        Operation
        Column
        Query
        AllColumns
    End Enum

    ''' <summary>
    ''' Type of select item
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Type() As ItemType
        Get
            Return _Type
        End Get
        Set(ByVal value As ItemType)
            _Type = Value
        End Set
    End Property

    ' SUM, AVG, MIN, MAX, and COUNT are unary operations as these operators act upon a single column.
    ' '*','/','-','+' are binary operations as these operators act upon two different columns.
    Enum Operation
        ' unary
        SUM
        AVG
        MIN
        MAX
        COUNT

        ' binary
        PRODUCT
        MINUS
        PLUS
        DIVIDE
    End Enum

    ''' <summary>
    ''' For select item of allcolums - getting table alias of table that is being referred to
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property TableAlias() As String
        Get
            Return _TableAlias
        End Get
    End Property
    ''' <summary>
    ''' Column this select item refers to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property [Column]() As BaseColumn
        Get
            Return _Column
        End Get
        Set(ByVal value As BaseColumn)
            _Column = value
        End Set
    End Property

    ''' <summary>
    ''' Table instance - applies in case of All Columns
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property TableInstance() As BaseTable
        Get
            Return _TableInstance
        End Get
    End Property

    ''' <summary>
    ''' Returns Operation this selectitem performs on Column
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property GetOperation() As Operation
        Get
            Return _Operation
        End Get
    End Property

    ''' <summary>
    ''' Returns left select item on which this selectitem performs its operation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property LeftItem() As SelectItem
        Get
            Return _LeftItem
        End Get
    End Property

    ''' <summary>
    ''' Returns right select item with which this selectItem shall interact
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property RightItem() As SelectItem
        Get
            Return _RightItem
        End Get
    End Property

    ''' <summary>
    ''' Returns string to which this item is aliased
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property GetAs() As String
        Get
            Return _As
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets prefix - this is used to add eitehr data table prefix or view prefix to an item
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Prefix() As String
        Get
            Return _Prefix
        End Get
        Set(ByVal value As String)
            _Prefix = value
        End Set
    End Property

    ''' <summary>
    ''' Select item of type operation does not apply here.
    ''' Use overloaded versions for operation select item
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="table"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal type As ItemType, ByVal table As BaseTable, ByVal asClause As String, ByVal tableAlias As String)
        ' Only AllColumns is accepted here. Column and Operation items need the overloads that
        ' take a column or an operation, and any other type throws.
        If type = ItemType.AllColumns Then
            _As = asClause
            _Column = Nothing
            _LeftItem = Nothing
            _Type = ItemType.AllColumns
            _RightItem = Nothing
            _TableInstance = table
            _TableAlias = tableAlias
        Else
            Throw New Exception("Invalid ItemType passed to SelectItem constructor.")
        End If
    End Sub

    ''' <summary>
    ''' Constructor to initialize select item when type = all columns.
    ''' A new overloaded version is being introduced with table alias parameter.
    ''' This signature is being reatined to maintain back compatiability.
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="table"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal type As ItemType, ByVal table As BaseTable, ByVal asClause As String)
        ' Same rule as the overload above, with TableAlias left empty.
        If type = ItemType.AllColumns Then
            _As = asClause
            _Column = Nothing
            _LeftItem = Nothing
            _Type = ItemType.AllColumns
            _RightItem = Nothing
            _TableInstance = table
            _TableAlias = ""
        Else
            Throw New Exception("Invalid ItemType passed to SelectItem constructor.")
        End If
    End Sub
    ''' <summary>
    ''' Constructor to initialize select item when type is All Columns. 
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="table"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal type As ItemType, ByVal table As BaseTable)
        ' AllColumns item with no AS clause and no table alias; any other type throws.
        If type = ItemType.AllColumns Then
            _As = ""
            _Column = Nothing
            _LeftItem = Nothing
            _Type = ItemType.AllColumns
            _RightItem = Nothing
            _TableInstance = table
            _TableAlias = ""
        Else
            Throw New Exception("Invalid ItemType passed to SelectItem constructor.")
        End If
    End Sub

    ''' <summary>
    ''' Constructor to initialize select items for columns
    ''' </summary>
    ''' <param name="col"></param>
    ''' <param name="table"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal col As BaseColumn, ByVal table As BaseTable, ByVal setDistinct As Boolean, Optional ByVal asClause As String = "", Optional ByVal tableAlias As String = "")
        _Type = ItemType.Column
        ' SetDistinct is set on the value returned by Clone, not on col, so this line leaves the
        ' caller's column as it was.
        _Column = col.Clone
        _Column.SetDistinct = setDistinct
        _TableAlias = tableAlias
        _As = asClause
        _TableInstance = table
    End Sub


    ''' <summary>
    ''' Constructor to initialize select item with only column - this applied in case to 
    ''' Unary Operations
    ''' </summary>
    ''' <param name="op"></param>
    ''' <param name="item"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal op As Operation, ByVal item As SelectItem, Optional ByVal asClause As String = "")
        Select Case op
            ' Only the five aggregates are handled here. Binary operations take the overload with
            ' two select items.
            Case Operation.AVG, Operation.COUNT, Operation.MAX, Operation.MIN, Operation.SUM
                ' create the initialization here
                _Type = ItemType.Operation
                _LeftItem = item
                _Operation = op
                _As = asClause
            Case Else
                Throw New Exception("Invalid operation passed to SelectItem constructor. Use overloaded constructor for Binary operation.")
        End Select
    End Sub

    ''' <summary>
    ''' Constructor to initialize select item with only column - this applied in case to 
    ''' Unary Operations
    ''' </summary>
    ''' <param name="op"></param>
    ''' <param name="item"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal op As String, ByVal item As SelectItem, Optional ByVal asClause As String = "")
        ' The name is matched case-insensitively, so "sum" and "SUM" both give Operation.SUM.
        Me.New(OperationDefinition.GetOperation(op), item, asClause)
    End Sub

    ''' <summary>
    ''' Constructor to initialize select item with the given operation and columns
    ''' </summary>
    ''' <param name="op"></param>
    ''' <param name="lItem"></param>
    ''' <param name="rItem"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal op As Operation, ByVal lItem As SelectItem, ByVal rItem As SelectItem, Optional ByVal asClause As String = "")
        Select Case op
            ' Operands are stored in the order passed. The unary aggregates throw here and must
            ' use the single-item overload.
            Case Operation.DIVIDE, Operation.MINUS, Operation.PLUS, Operation.PRODUCT
                ' binary operations
                _Type = ItemType.Operation
                _LeftItem = lItem
                _RightItem = rItem
                _Operation = op
                _As = asClause
            Case Else
                Throw New Exception("Invalid operation passed to SelectItem constructor. Use overloaded constructor for Unary operation.")
        End Select
    End Sub

    ''' <summary>
    ''' Constructor to initialize select item with the given operation and columns
    ''' </summary>
    ''' <param name="op"></param>
    ''' <param name="lItem"></param>
    ''' <param name="rItem"></param>
    ''' <param name="asClause"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal op As String, ByVal lItem As SelectItem, ByVal rItem As SelectItem, Optional ByVal asClause As String = "")
        Me.New(OperationDefinition.GetOperation(op), lItem, rItem, asClause)
    End Sub

    ''' <summary>
    ''' This function returns true if the type of operation is SUM, AVG, MIN, MAX or COUNT. 
    ''' </summary>
    ''' <param name="op"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsUnaryOperation(ByVal op As Operation) As Boolean
        ' Same five operations that the unary constructor accepts.
        Select Case op
            Case Operation.AVG, Operation.COUNT, Operation.MAX, Operation.MIN, Operation.SUM
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Takes an object of the type Operation 
    ''' and returns the matching value of the type SqlBuilderColumnOperation.OperationType
    ''' </summary>
    ''' <param name="op"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlBuilderOperationType(ByVal op As SelectItem.Operation) As SqlBuilderColumnOperation.OperationType
        ' Only the five aggregates have SqlBuilder counterparts; PRODUCT, MINUS, PLUS and DIVIDE
        ' map to None.
        Select Case op
            Case SelectItem.Operation.AVG

                Return SqlBuilderColumnOperation.OperationType.Average
            Case SelectItem.Operation.COUNT

                Return SqlBuilderColumnOperation.OperationType.Count
            Case SelectItem.Operation.MAX

                Return SqlBuilderColumnOperation.OperationType.Max
            Case SelectItem.Operation.MIN

                Return SqlBuilderColumnOperation.OperationType.Min
            Case SelectItem.Operation.SUM

                Return SqlBuilderColumnOperation.OperationType.Sum
            Case Else

                Return SqlBuilderColumnOperation.OperationType.None
        End Select
    End Function

    ''' <summary>
    ''' Returns a list of tables referenced by this select item
    ''' </summary>
    ''' <param name="selTables"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllSelectedTables(Optional ByRef selTables As List(Of String) = Nothing) As List(Of String)
        Dim theTables As List(Of String)

        ' When the caller passes a list, that same list is filled and returned. Repeated calls
        ' over several select items then build one list, with no name added twice.
        If IsNothing(selTables) Then
            theTables = New List(Of String)
        Else
            theTables = selTables
        End If

        AppendSelectedTables(theTables)

        Return theTables
    End Function

    ''' <summary>
    ''' Recursively traverses a select item and adds all the tables referenced in this
    ''' select item to "selectedTables" list
    ''' </summary>
    ''' <param name="selectedTables"></param>
    ''' <remarks></remarks>
    Private Sub AppendSelectedTables(ByRef selectedTables As List(Of String))
        If Me.Type = SelectItem.ItemType.Column Then
            ' A virtual table column is recorded under the table of its inner column, and any
            ' alias on this item is ignored.
            If Me.Column.TableDefinition.TableType = TableDefinition.TableTypes.Virtual Then
                If Not selectedTables.Contains(Column.InnerColumn.TableDefinition.TableCodeName) Then
                    selectedTables.Add(Column.InnerColumn.TableDefinition.TableCodeName)
                End If
            Else
                ' An entry is added only when neither the table code name nor the alias is already
                ' listed, and the alias is preferred over the code name. Example: an item on
                ' Orders aliased o1 adds o1, a second item aliased o1 adds nothing, and an item on
                ' Orders with no alias adds Orders.
                If (Not selectedTables.Contains(Column.TableDefinition.TableCodeName)) AndAlso _
                   (Not selectedTables.Contains(Me.TableAlias)) Then
                    If Not String.IsNullOrEmpty(Me.TableAlias) Then
                        selectedTables.Add(Me.TableAlias)
                    Else
                        selectedTables.Add(Column.TableDefinition.TableCodeName)
                    End If
                End If
            End If
        ElseIf Me.Type = SelectItem.ItemType.AllColumns Then
            ' An AllColumns item adds no table name.
            Return
        ElseIf Me.Type = SelectItem.ItemType.Operation Then
            ' Unary operations set only LeftItem, so their RightItem is Nothing and is skipped.
            If Not Me.LeftItem Is Nothing Then
                Me.LeftItem.AppendSelectedTables(selectedTables)
            End If

            If Not Me.RightItem Is Nothing Then
                Me.RightItem.AppendSelectedTables(selectedTables)
            End If
        ElseIf Me.Type = SelectItem.ItemType.Query Then
        End If
    End Sub

    ''' <summary>
    ''' Contains definitions of all valid operations
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OperationDefinition
        ' unary operations
        Public Const SUM As String = "Sum"
        Public Const AVG As String = "Avg"
        Public Const MIN As String = "Min"
        Public Const MAX As String = "Max"
        Public Const COUNT As String = "Count"

        ' binary operations
        Public Const PRODUCT As String = "*"
        Public Const MINUS As String = "-"
        Public Const PLUS As String = "+"
        Public Const DIVIDE As String = "/"

        ''' <summary>
        ''' Private to hold string returned by the method GetOperationString
        ''' </summary>
        ''' <remarks></remarks>
        Private _Op As String

        ''' <summary>
        ''' Takes a string operation and returns a enum value for that string
        ''' </summary>
        ''' <param name="oper"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOperation(ByVal oper As String) As Operation
            ' Both sides are lower-cased, so the word operations match in any case; the symbols
            ' are unaffected. A Nothing argument fails on ToLower.
            Dim op As String = oper.ToLower()
            If op = SUM.ToLower Then
                Return Operation.SUM
            ElseIf op = AVG.ToLower Then
                Return Operation.AVG
            ElseIf op = MIN.ToLower Then
                Return Operation.MIN
            ElseIf op = MAX.ToLower Then
                Return Operation.MAX
            ElseIf op = COUNT.ToLower Then
                Return Operation.COUNT
            ElseIf op = PRODUCT.ToLower Then
                Return Operation.PRODUCT
            ElseIf op = MINUS.ToLower Then
                Return Operation.MINUS
            ElseIf op = PLUS.ToLower Then
                Return Operation.PLUS
            ElseIf op = "/".ToLower Then
                Return Operation.DIVIDE
            Else
                Throw New Exception("Invalid operation passed to GetOperation.")
            End If
        End Function

        ''' <summary>
        ''' Takes enum Operation oper and converts it to string value
        ''' </summary>
        ''' <param name="oper"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOperationString(ByVal oper As Operation) As String
            ' Gives back the string that GetOperation accepts for every defined value. Values
            ' outside the enum give an empty string.
            Select Case oper
                Case Operation.SUM
                    Return OperationDefinition.SUM
                Case Operation.AVG
                    Return OperationDefinition.AVG
                Case Operation.MIN
                    Return OperationDefinition.MIN
                Case Operation.MAX
                    Return OperationDefinition.MAX
                Case Operation.COUNT
                    Return OperationDefinition.COUNT
                Case Operation.PRODUCT
                    Return "*"
                Case Operation.MINUS
                    Return "-"
                Case Operation.PLUS
                    Return "+"
                Case Operation.DIVIDE
                    Return "/"
                Case Else
                    Return ""
            End Select
        End Function

        Public Property Op() As String
            Get
                Return _Op
            End Get
            Set(ByVal value As String)
                _Op = value
            End Set
        End Property
    End Class

End Class

#End Region
End Namespace
