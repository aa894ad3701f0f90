Namespace BaseClasses.Data
''' <Summary>
''' Object to represent one column operation
''' </Summary>
''' <remarks></remarks>
Public Class SqlBuilderColumnOperation

#Region "Column"
    ''' <summary>
    ''' Pairs a column, optional alias info and one OperationType. The setters accept Nothing and
    ''' raise no events.
    ''' </summary>
    Private _Column As BaseColumn

    ''' <Summary>
    ''' Gets or sets <see cref="BaseColumn"/> object for which operation will specified
    ''' </Summary>
    ''' <value>Type: <see cref="BaseColumn"/></value>
    Public Property Column() As BaseColumn
        Get
            Return _Column
        End Get
        Set(ByVal value As BaseColumn)
            Me._Column = value
        End Set
    End Property
#End Region

#Region "AliasInfo"
    Private _AliasInfo As IdentifierAliasInfo

    ''' <Summary>
    ''' Represent the aliasing info for columns and table that will be specified in operation
    ''' </Summary>
    ''' <value>Type: <see cref="IdentifierAliasInfo"/></value>
    Public Property AliasInfo() As IdentifierAliasInfo

        Get
            Return Me._AliasInfo
        End Get
        Set(ByVal value As IdentifierAliasInfo)
            Me._AliasInfo = value
        End Set
    End Property
#End Region

#Region "Operation"
    Private _Operation As SqlBuilderColumnOperation.OperationType
    ''' <Summary>
    ''' Gets or sets <see cref="OperationType"/> to be applied to column
    ''' </Summary>
    ''' <value>Type: <see cref="OperationType"/></value>
    Public Property Operation() As SqlBuilderColumnOperation.OperationType
        Get
            Return _Operation
        End Get
        Set(ByVal value As SqlBuilderColumnOperation.OperationType)
            _Operation = value
        End Set
    End Property

    ''' <Summary>
    ''' Type of column operations that are supported in query
    ''' </Summary>
    ''' <remarks></remarks>
    Public Enum OperationType
        ''' <summary>
        ''' Sum through Max are the aggregates reported by IsStatisticsOperation. The remaining
        ''' values, including None, are not counted as statistics.
        ''' </summary>
        Sum
        Count
        Average
        Min
        Max
        Upper
        Lower
        Negate
        EmptyStrToNull
        None
        ''' <summary>
        ''' The names the SQL adapters read for EmptyStrToNull, Max and Min.
        ''' </summary>
        Condition = EmptyStrToNull
        Maximum = Max
        Minimum = Min
    End Enum
#End Region
    ''' <Summary>
    ''' Constructor for initializing for column operation
    ''' </Summary>
    ''' <param name="col"></param>
    ''' <param name="oper"></param>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    Public Sub New(ByVal col As BaseColumn, ByVal oper As OperationType)
        ' AliasInfo stays Nothing when this overload is used.
        MyClass.New(col, CType(Nothing, IdentifierAliasInfo), oper)
    End Sub

    ''' <Summary>
    ''' Constructor for initializing for column operation
    ''' </Summary>
    ''' <param name="col"></param>
    ''' <param name="aliasInfo"></param>
    ''' <param name="oper"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal col As BaseColumn, ByVal aliasInfo As IdentifierAliasInfo, ByVal oper As OperationType)
        MyClass.New()
        Me.Column = col
        Me.AliasInfo = aliasInfo
        Me.Operation = oper
    End Sub

    ''' <Summary>
    ''' Identifies whether this operation is statistic operation or not
    ''' </Summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsStatisticsOperation() As Boolean
        ' These are the same five operations that SelectItem.GetSqlBuilderOperationType produces
        ' from its aggregates.
        Select Case Me.Operation
            Case SqlBuilderColumnOperation.OperationType.Average, _
                 SqlBuilderColumnOperation.OperationType.Count, _
                 SqlBuilderColumnOperation.OperationType.Max, _
                 SqlBuilderColumnOperation.OperationType.Min, _
                 SqlBuilderColumnOperation.OperationType.Sum
                Return True
            Case Else
                Return False
        End Select

    End Function
End Class
End Namespace
