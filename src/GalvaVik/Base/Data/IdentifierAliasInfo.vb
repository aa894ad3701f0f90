' Holds three alias strings for one identifier (a table alias, a column alias and an output alias
' for that column), with value equality, a matching hash code and a copying Clone. The filter
' classes keep one of these as their AliasInfo. Their setters compare a new value to the old one
' with Equals to decide whether a change has happened.
Imports System
Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices

Imports GalvaVik.Base.Data.SqlProvider
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Data
    Public Class IdentifierAliasInfo
        Implements System.ICloneable

        Private _CurrentColumnAlias As String
        Private _CurrentTableAlias As String
        Private _ColumnOutputAlias As String

        Public Property CurrentColumnAlias() As String
            Get
                Return _CurrentColumnAlias
            End Get
            Set(ByVal Value As String)
                _CurrentColumnAlias = Value
            End Set
        End Property
        Public Property CurrentTableAlias() As String
            Get
                Return _CurrentTableAlias
            End Get
            Set(ByVal Value As String)
                _CurrentTableAlias = Value
            End Set
        End Property
        Public Property ColumnOutputAlias() As String
            Get
                Return _ColumnOutputAlias
            End Get
            Set(ByVal Value As String)
                _ColumnOutputAlias = Value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only the table and column aliases are taken here; ColumnOutputAlias stays Nothing.
        ''' </summary>
        Public Sub New(ByVal currentTableAlias As String, ByVal currentColumnAlias As String)
            Me.New()
            Me.CurrentTableAlias = currentTableAlias
            Me.CurrentColumnAlias = currentColumnAlias
        End Sub

        ''' <summary>
        ''' Accepts obj when it is of this type or any subclass, then compares the three aliases
        ''' pair by pair; any exception yields False rather than propagating.
        ''' </summary>
        Public Overrides Overloads Function Equals(ByVal obj As [Object]) As Boolean
            Try
                If IsNothing(obj) Then
                    Return False
                End If
                If Not (Me.GetType().IsInstanceOfType(obj)) Then
                    Return False
                End If

                Dim aliasInfo As IdentifierAliasInfo = CType(obj, IdentifierAliasInfo)

                ' The guard skips the test only when both sides are Nothing; otherwise VB's string
                ' <> applies, which treats Nothing and "" as equal, so a Nothing alias matches an
                ' empty one.
                If (Not IsNothing(Me.CurrentTableAlias) OrElse Not IsNothing(aliasInfo.CurrentTableAlias)) Then
                    If (Me.CurrentTableAlias <> aliasInfo.CurrentTableAlias) Then
                        Return False
                    End If
                End If
                If (Not IsNothing(Me.CurrentColumnAlias) OrElse Not IsNothing(aliasInfo.CurrentColumnAlias)) Then
                    If (Me.CurrentColumnAlias <> aliasInfo.CurrentColumnAlias) Then
                        Return False
                    End If
                End If
                If (Not IsNothing(Me.ColumnOutputAlias) OrElse Not IsNothing(aliasInfo.ColumnOutputAlias)) Then
                    If (Me.ColumnOutputAlias <> aliasInfo.ColumnOutputAlias) Then
                        Return False
                    End If
                End If

                Return True
            Catch
                Return False
            End Try

        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' Concatenation keeps the hash consistent with Equals: VB's + turns a Nothing
                ' string into an empty one, so a Nothing alias and an empty alias, which compare
                ' equal, also hash alike.
                Return (Me.CurrentTableAlias + Me.CurrentColumnAlias + Me.ColumnOutputAlias).GetHashCode()
            Catch
                Return -1
            End Try
        End Function

        Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
            ' Builds a separate instance carrying the same three alias values, so later property
            ' changes on the copy leave this instance untouched.
            Dim aliasInfo As New IdentifierAliasInfo()
            aliasInfo.CurrentTableAlias = Me.CurrentTableAlias
            aliasInfo.CurrentColumnAlias = Me.CurrentColumnAlias
            aliasInfo.ColumnOutputAlias = Me.ColumnOutputAlias

            Return aliasInfo
        End Function

    End Class
End Namespace
