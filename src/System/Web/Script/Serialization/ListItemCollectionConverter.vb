' Lets JavaScriptSerializer turn a ListItemCollection into an object whose List array holds one
' {Value, Text} entry per item, and rebuild a collection from that shape. Only Value and Text are
' written, so other ListItem state such as selection takes its default when read back.
#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls

#End Region

Namespace System.Web.Script.Serialization

    Public Class ListItemCollectionConverter
        Inherits JavaScriptConverter

        Public Overrides ReadOnly Property SupportedTypes() As IEnumerable(Of Type)
            Get
                Return New ReadOnlyCollection(Of Type)(New List(Of Type)(New Type() {GetType(ListItemCollection)}))
            End Get
        End Property

        Public Overrides Function Serialize(obj As Object, serializer As JavaScriptSerializer) As IDictionary(Of String, Object)

            Dim lic As ListItemCollection = DirectCast(obj, ListItemCollection)
            ' A Nothing collection serializes as an empty object.
            If lic IsNot Nothing Then

                Dim dic As New Dictionary(Of String, Object)()
                Dim listObject As New ArrayList()

                For Each li As ListItem In lic
                    Dim dicItem As New Dictionary(Of String, Object)()
                    dicItem.Add("Value", li.Value)
                    dicItem.Add("Text", li.Text)
                    listObject.Add(dicItem)
                Next
                dic("List") = listObject
                Return dic
            Else
                Return New Dictionary(Of String, Object)()
            End If
        End Function

        Public Overrides Function Deserialize(dictionary As IDictionary(Of String, Object), type As Type, serializer As JavaScriptSerializer) As Object
            If dictionary Is Nothing Then
                Throw New ArgumentNullException("dictionary")
            End If

            If type Is GetType(ListItemCollection) Then

                Dim dic As New ListItemCollection()

                ' JavaScriptSerializer delivers JSON arrays as ArrayList; a missing List key
                ' throws.
                Dim listObject As ArrayList = DirectCast(dictionary("List"), ArrayList)
                For i As Integer = 0 To listObject.Count - 1
                    ' Each entry is a dictionary that the serializer maps onto a new ListItem's
                    ' properties.
                    dic.Add(serializer.ConvertToType(Of ListItem)(listObject(i)))
                Next
                Return dic
            End If
            ' Any other requested type yields Nothing.
            Return Nothing
        End Function

    End Class

End Namespace
