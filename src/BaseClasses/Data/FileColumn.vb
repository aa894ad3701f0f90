' FileColumn is a string column whose non-null values may not contain characters that are
' forbidden in Windows file names. IsValidValue converts the value, applies the StringColumn
' checks and accepts null, then tests the text against a pattern that excludes those characters.
Imports System
Imports System.Text.RegularExpressions

Namespace BaseClasses.Data

''' <summary>
''' Summary of FileColumn.
''' </summary>
<Serializable()> _
Public Class FileColumn
    Inherits StringColumn

#Region "Ctors"

    Public Sub New(ByVal columnNumber As Int16, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
        MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
    End Sub

#End Region

#Region "Custom Clone Function"

    Public Overrides Function Clone() As Object

        ' The copy is built with an empty label, and its other settings are then taken from this
        ' column through InitializePropertiesFromColumn.
        Dim newobj As New FileColumn( _
            Me.Number, _
            Me.InternalName, _
            Me.Name, _
            Me.TableDefinition, _
            Me.GetSize(), _
            Me.GetConstraintString(), _
            Me.GetOperators(), _
            "")

        newobj.InitializePropertiesFromColumn(Me)

        Return newobj

    End Function

#End Region

#Region "Column Type"

    Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
        Get
            Return BaseColumn.ColumnTypes.File
        End Get
    End Property

#End Region

#Region "IsValidValue"

    ''' <summary>
    ''' A value that cannot be converted (Nothing) is rejected. Null is accepted once the base
    ''' checks pass.
    ''' </summary>
    Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean

        Dim value1 As ColumnValue = ConvertToNativeFormat(value)

        If IsNothing(value1) Then
            Return False
        End If

        If Not MyBase.IsValidValue(value1) Then
            Return False
        End If

        If value1.IsNull Then
            Return True
        End If

        Dim dbl As String = value1.ToString()

        ' The pattern rejects any of \ / : * ? " < > |, and the * lets an empty string match.
        ' "report.pdf" passes, while "C:\a.txt" fails on ":" and "\". IgnoreCase has no effect on
        ' this pattern.
        Dim regex As New System.Text.RegularExpressions.Regex( _
            "^[^\\\/\:\*\?\""\<\>\|]*$", _
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim match As System.Text.RegularExpressions.Match = regex.Match(dbl)

        If Not match.Success Then
            Return False
        End If

        Return True

    End Function

#End Region

End Class
End Namespace
