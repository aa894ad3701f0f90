' Serves as the abstract base for table-access objects, where derived classes supply the record
' ID, checksum, hash key and the reading and writing of their record. Five flags track whether the
' object is valid, dirty, writable, taking part in a transaction and present in the database.
' PreTransactionEvent and PostTransactionEvent act on these flags by event code, and only the
' pre-event with code 1 calls the derived UpdateRecord. Shared helpers decide which columns can be
' exported and turn column names into legal, distinct SQL parameter names.
#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI

Imports System.Drawing

Imports GalvaVik.DesignTimeCode

Imports GalvaVik.Runtime
Imports GalvaVik.Runtime.Security

#End Region

Namespace GalvaVik.Base.Data.SqlProvider
	Public MustInherit Class SqlBaseTableAccess

#Region "Implementations that must be inherited in the derived classes"

		Public MustOverride Function GetID() As KeyValue
		Public MustOverride Function GetCheckSum() As CheckSumValue
		Protected MustOverride Sub GetRecord()
		Protected MustOverride Sub UpdateRecord()
		Overloads Protected Friend MustOverride Function GetHashKey() As String

#End Region

#Region "Transaction Support API's"

		''' <summary>
		''' Each flag is read and written only through the matching public property below, so
		''' derived classes and callers share one state.
		''' </summary>
		Protected _IsValid As Boolean = False
		Protected _IsDirty As Boolean = False
		Protected _IsWritable As Boolean = True
		Protected _ParticipateInTransaction As Boolean = True

		Protected _IsExistsInDatabase As Boolean = False

		Public Property IsValid() As Boolean
			Get
				Return _IsValid
			End Get
			Set(ByVal Value As Boolean)
				_IsValid = Value
			End Set
		End Property

		Public Property IsDirty() As Boolean
			Get
				Return _IsDirty
			End Get
			Set(ByVal Value As Boolean)
				_IsDirty = Value
			End Set
		End Property

		Public Property IsWritable() As Boolean
			Get
				Return _IsWritable
			End Get
			Set(ByVal Value As Boolean)
				_IsWritable = Value
			End Set
		End Property

		Public Property ParticipateInTransaction() As Boolean
			Get
				Return _ParticipateInTransaction
			End Get
			Set(ByVal Value As Boolean)
				_ParticipateInTransaction = Value
			End Set
		End Property

		Public Property IsExistsInDatabase() As Boolean
			Get
				Return _IsExistsInDatabase
			End Get
			Set(ByVal Value As Boolean)
				_IsExistsInDatabase = Value
			End Set
		End Property

		<Obsolete("This method will be removed from future versions. Use the GetOrCreateTransaction method instead.", False)> _
		Protected Function GetTransaction() As SqlTransaction
			' Delegates to GetExistingTransaction, so both methods return the same shared
			' transaction.
			Return GetExistingTransaction()
		End Function

		Protected Function GetExistingTransaction() As SqlTransaction
			Return SqlTransaction.GetExistingTransaction
		End Function

		Public Sub PreTransactionEvent(ByVal eventCode As Integer)
			Select Case eventCode
				' With code 1, UpdateRecord runs only when all three flags hold, so an unchanged,
				' invalid or not-yet-stored record is left alone.
				Case 1
					If Me.IsDirty AndAlso Me.IsValid AndAlso Me.IsExistsInDatabase Then
						UpdateRecord()
					End If
				Case 2
					' With code 2, a stored valid record is marked invalid, and the other flags
					' are kept.
					If Me.IsValid AndAlso Me.IsExistsInDatabase Then
						Me.IsValid = False
					End If
			End Select
		End Sub

		Public Sub PostTransactionEvent(ByVal eventCode As Integer)
			Select Case eventCode
				Case 1
					' Clearing the dirty flag here means a later code-1 pre-event skips
					' UpdateRecord until the record changes again.
					Me.IsDirty = False
				Case 2
			End Select
		End Sub

#End Region

        ' Checks whether the given field should be exported.
        ' Some fields like binary, Very_Large_String (Text), Image can not be easily export (without checking ImportExportDefinition).
        Protected Function CanExportColumn(ByVal fld As BaseColumn) As Boolean
            If fld.ColumnType = BaseColumn.ColumnTypes.Very_Large_String OrElse _
               fld.ColumnType = BaseColumn.ColumnTypes.Binary OrElse _
               fld.ColumnType = BaseColumn.ColumnTypes.Image Then

                Return False
            End If

            Return True
        End Function

        ' Gets a legal parameter name from the column name.
        Public Shared Function GetSqlParameterName(ByVal col As BaseColumn) As String
            If IsNothing(col) Then
                Throw New ArgumentNullException("col")
            End If

            ' The index is the column's position in its table's column list, used to tell apart
            ' names that needed replacements.
            Return GetSqlParameterName(col.InternalName, col.TableDefinition.ColumnList.IndexOf(col))
        End Function

        ' Gets a legal parameter name from the given string.
        Public Shared Function GetSqlParameterName(ByVal name As String, ByVal paramIndex As Integer) As String
            If IsNothing(name) Then
                Throw New System.ArgumentNullException("name")
            End If

            Dim replaced As Boolean = False

            ' Replace all non-letter, non-digit characters to '_'.
            Dim buf As Char() = name.Trim.ToCharArray()
            For i As Integer = 0 To buf.Length - 1
                If Not Char.IsLetterOrDigit(buf(i)) AndAlso _
                   buf(i) <> "_" Then

                    buf(i) = CChar("_")
                    replaced = True
                End If
            Next

            Dim sqlParamName As String = New String(buf)

            ' Naming limitation. Adds prefix to make them legal.
            If Char.IsDigit(sqlParamName.Chars(0)) Then sqlParamName = "_" & sqlParamName

            ' Remove repetitive '_'.
            While sqlParamName.IndexOf("__") >= 0
                replaced = True
                sqlParamName = sqlParamName.Replace("__", "_")
            End While

            ' If the parameter name only contains '_', append a suffix to make it legal.
            If sqlParamName.Replace("_", "").Length < 1 Then
                sqlParamName = sqlParamName & "Field"
            End If

            If replaced Then
                ' The name has replaced some non-letter-non-digit char. May cause duplicate name conflict.
                ' Append the index to make them different.
                If Not sqlParamName.EndsWith("_") Then
                    sqlParamName = sqlParamName & "_"
                End If
                ' For "Order Date" at index 3, the space becomes "_", giving "Order_Date", then
                ' "Order_Date_", then "Order_Date_p3_".
                sqlParamName = sqlParamName & "p" & paramIndex & "_"
            Else
                ' An untouched name ending in a digit and underscore, such as "Col1_", gets one
                ' more underscore, giving "Col1__". This keeps it from matching the
                ' digit-underscore ending of the indexed suffix.
                If sqlParamName.EndsWith("_") AndAlso Char.IsDigit(sqlParamName.Chars(sqlParamName.Length - 2)) Then
                    sqlParamName = sqlParamName & "_"
                End If
            End If

            Return sqlParamName
        End Function
    End Class
End Namespace
