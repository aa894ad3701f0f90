' Turns a data-bound object into the sequence to enumerate: an IListSource is unwrapped, a list of
' lists is narrowed to one named or first member, and a plain IEnumerable is returned as is.
' Anything else yields Nothing; a list of lists without the requested member raises an
' HttpException with a System.Web message from HttpRuntimeUtils.
Option Strict On
Option Explicit On 

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base.Web.UI
Friend NotInheritable Class DataSourceHelper

    Public Shared Function GetResolvedDataSource(ByVal dataSource As Object, ByVal dataMember As String) As IEnumerable
        If dataSource Is Nothing Then
            Return Nothing
        End If

        If TypeOf dataSource Is IListSource Then
            Dim listSource As IListSource = TryCast(dataSource, IListSource)
            If listSource IsNot Nothing Then
                Dim securityList As IList = listSource.GetList()

                ' A list that holds rows rather than lists is returned directly.
                If listSource.ContainsListCollection = False Then
                    Return CType(securityList, IEnumerable)
                End If

                If securityList IsNot Nothing AndAlso TypeOf securityList Is ITypedList Then
                    Dim typedList As ITypedList = CType(CType(securityList, Object), ITypedList)
                    Dim desiredDescriptor As PropertyDescriptor = Nothing
                    Dim properties As PropertyDescriptorCollection = typedList.GetItemProperties(New PropertyDescriptor(-1) {})

                    If properties Is Nothing OrElse properties.Count = 0 Then
                        Throw New HttpException(HttpRuntimeUtils.FormatResourceString("ListSource_Without_DataMembers"))
                    End If

                    If dataMember Is Nothing OrElse dataMember.Length = 0 Then
                        ' No member name selects the first property; Find below ignores case, so
                        ' orders matches Orders.
                        desiredDescriptor = properties(0)
                    Else
                        desiredDescriptor = properties.Find(dataMember, True)
                    End If

                    If desiredDescriptor IsNot Nothing Then
                        ' The member's value is read from the list's first item, which holds the
                        ' inner lists.
                        Dim firstItem As Object = securityList(0)
                        Dim resultList As Object = desiredDescriptor.GetValue(firstItem)
                        If resultList IsNot Nothing AndAlso TypeOf resultList Is IEnumerable Then
                            Return CType(resultList, IEnumerable)
                        End If
                    End If

                    Throw New HttpException(HttpRuntimeUtils.FormatResourceString("ListSource_Missing_DataMember", dataMember))
                End If
            End If
        End If

        ' Also reached when a list-of-lists source's list is not an ITypedList; the source itself
        ' is then used if it is enumerable.
        If TypeOf dataSource Is IEnumerable Then
            Return CType(dataSource, IEnumerable)
        End If

        Return Nothing
    End Function 'GetResolvedDataSource
End Class
End Namespace
