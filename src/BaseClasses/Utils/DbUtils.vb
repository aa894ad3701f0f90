Option Strict Off
Imports BaseClasses
Imports System.Web
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Imports BaseClasses.Data.SqlProvider
Imports BaseClasses.Data

Namespace BaseClasses.Utils

    ''' <summary>
    ''' Represents the Utility class containing common database related functions
    ''' </summary>
    Public Class DbUtils

        Public SysPageRequest As HttpRequest


#Region "Transaction Code"



        '''<summary>
        '''  Starts a database transaction, if not started already
        '''</summary>
        Public Shared Sub StartTransaction()
            Try

                ' Called for its effect: an existing transaction is reused, otherwise one is
                ' created.
                Dim trans As Object = SqlTransaction.GetOrCreateTransaction()

            Catch ex As Exception
                ' Only the message is carried into the new exception; the original type and stack
                ' trace are not kept.
                Throw New Exception(ex.Message)
            End Try
        End Sub

        '''<summary>
        '''   Ends a database transaction, if there is one running
        '''</summary>
        Public Shared Sub EndTransaction()
            Try

                Dim trans As Object = SqlTransaction.GetExistingTransaction()
                ' Both Nothing and DBNull mean no running transaction, so ending is a no-op then.
                If Not (IsNothing(trans) OrElse IsDBNull(trans)) Then ' just to be safe
                    DirectCast(trans, SqlTransaction).Release(True)
                    trans = DBNull.Value
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        '''<summary>
        '''  Commits the current transaction, if it exists
        '''</summary>
        Public Shared Sub CommitTransaction()
            Try

                ' When no transaction exists, committing does nothing and raises no error.
                Dim trans As Object = SqlTransaction.GetExistingTransaction()
                If Not IsNothing(trans) Then    ' just to be safe
                    DirectCast(trans, SqlTransaction).Commit()
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        '''<summary>
        '''  Rolls back the current transaction, if it has not already been committed and exists.
        '''</summary>
        Public Shared Sub RollBackTransaction()
            Try

                Dim trans As Object = SqlTransaction.GetExistingTransaction()
                ' As with commit, a missing transaction is a no-op.
                If Not IsNothing(trans) Then    ' just to be safe
                    DirectCast(trans, SqlTransaction).RollBack()
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Keeps only records whose IsCreated is set, in input order. A Nothing array gives an
        ''' empty array, never Nothing.
        ''' </summary>
        Public Shared Function GetCreatedRecords(ByVal recs() As BaseClasses.Data.BaseRecord) As BaseClasses.Data.BaseRecord()
            Dim lst As New List(Of BaseClasses.Data.BaseRecord)()

            If Not recs Is Nothing Then
                For Each r As BaseClasses.Data.BaseRecord In recs
                    If r.IsCreated Then
                        lst.Add(r)
                    End If
                Next
            End If

            Return lst.ToArray()
        End Function

    End Class

End Namespace
