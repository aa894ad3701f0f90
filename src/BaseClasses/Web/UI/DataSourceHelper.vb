' Turns an arbitrary data source object into an IEnumerable that can be bound, and defines
' event-argument classes that carry view state or posted name/value output between raising and
' handling code. GetResolvedDataSource tries IListSource first, then falls back to plain
' IEnumerable. The Cancel-derived argument classes let a handler stop the pending load, save or
' postback-mode step.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports BaseClasses.Web.UI
Imports System.Web

Namespace BaseClasses.Web.UI
#Region "DataSourceHelper"
	NotInheritable Class DataSourceHelper

		''' <summary>
		''' Returns Nothing for a null source or one that is neither an IListSource nor an
		''' IEnumerable, so callers must handle a Nothing result.
		''' </summary>
		Shared Function GetResolvedDataSource(ByVal dataSource As Object, ByVal dataMember As String) As IEnumerable
			If dataSource Is Nothing Then
				Return Nothing
			End If

			If TypeOf dataSource Is IListSource Then
				Dim [source] As IListSource = CType(dataSource, IListSource)
				If Not [source] Is Nothing Then
					Dim list As IList = [source].GetList()
					' When the list is not a list of lists, the list itself is the bindable data
					' and dataMember is ignored.
					If Not [source].ContainsListCollection Then
						Return list
					End If

					If Not list Is Nothing AndAlso TypeOf list Is ITypedList Then
						' Passing an empty descriptor array asks for the properties of the list's
						' own items, which here name the contained member lists.
						Dim properties As PropertyDescriptorCollection = DirectCast(list, ITypedList).GetItemProperties(New PropertyDescriptor(-1) {})
						If properties Is Nothing OrElse properties.Count = 0 Then
							Throw New HttpException(HttpRuntimeUtils.FormatResourceString("ListSource_Without_DataMembers"))
						End If

						Dim dataMemberProperty As PropertyDescriptor = Nothing

						' A null or empty member picks the first property; otherwise the name is
						' matched ignoring case, so "orders" finds a member named "Orders".
						If dataMember Is Nothing OrElse dataMember.Length = 0 Then
							dataMemberProperty = properties(0)
						Else
							dataMemberProperty = properties.Find(dataMember, True)
						End If

						If Not dataMemberProperty Is Nothing Then
							' The member value is read from the first list item only, so the list
							' must hold at least one item.
							Dim listItem As Object = list(0)
							Dim members As Object = dataMemberProperty.GetValue(listItem)

							If Not members Is Nothing AndAlso TypeOf members Is IEnumerable Then
								Return CType(members, IEnumerable)
							End If
						End If

						' Reached when no property matches dataMember or its value is not
						' enumerable.
						Throw New HttpException(HttpRuntimeUtils.FormatResourceString("ListSource_Missing_DataMember", dataMember))
					End If
				End If
			End If

			' An IListSource that holds a list collection but whose list is not an ITypedList also
			' ends up here, and is used as an enumerable only if the source itself implements
			' IEnumerable.
			If TypeOf dataSource Is IEnumerable Then
				Return CType(dataSource, IEnumerable)
			End If

			Return Nothing
		End Function
	End Class
#End Region

End Namespace

Namespace BaseClasses.Web.UI.ViewState
#Region "DeterminingPostBackModeEventArgs"
	Public Class DeterminingPostBackModeEventArgs
     
		Inherits CancelEventArgs

		''' <summary>
		''' Output holds posted name/value pairs; a handler may set Cancel to stop the default
		''' postback-mode decision.
		''' </summary>
		Public Sub New(ByVal cancel As Boolean, ByVal output As NameValueCollection)
			MyBase.New(cancel)
			Me.Output = output
		End Sub

		Dim _Output As NameValueCollection
		Public Property Output() As NameValueCollection
			Get
				Return _Output
			End Get

			Set(ByVal value As NameValueCollection)
				_Output = value
			End Set
		End Property
         
	End Class
#End Region

#Region "LoadedPageStateFromPersistenceMediumEventArgs"
	Public Class LoadedPageStateFromPersistenceMediumEventArgs
		Inherits EventArgs

		Public Sub New(ByVal viewState As Object)
			Me.ViewState = viewState
		End Sub

		Dim _ViewState As Object
		Public Property ViewState() As Object
			Get
				Return _ViewState
			End Get

			Set(ByVal value As Object)
				_ViewState = value
			End Set
		End Property
	End Class
#End Region

#Region "LoadingPageStateFromPersistenceMediumEventArgs"
	Public Class LoadingPageStateFromPersistenceMediumEventArgs
		Inherits CancelEventArgs

		Public Sub New(ByVal cancel As Boolean, ByVal viewState As Object)
			MyBase.New(cancel)

			Me.ViewState = viewState
		End Sub

		Dim _ViewState As Object
		Public Property ViewState() As Object
			Get
				Return _ViewState
			End Get

			Set(ByVal value As Object)
				_ViewState = value
			End Set
		End Property
	End Class
#End Region

#Region "SavedPageStateToPersistenceMediumEventArgs"
	Public Class SavedPageStateToPersistenceMediumEventArgs
		Inherits EventArgs

		Public Sub New(ByVal viewState As Object)
			Me.ViewState = viewState
		End Sub

		Dim _ViewState As Object
		Public Property ViewState() As Object
			Get
				Return _ViewState
			End Get

			Set(ByVal value As Object)
				_ViewState = value
			End Set
		End Property
	End Class
#End Region

#Region "SavingPageStateToPersistenceMediumEventArgs"
	Public Class SavingPageStateToPersistenceMediumEventArgs
		Inherits CancelEventArgs

		Public Sub New(ByVal cancel As Boolean, ByVal viewState As Object)
			MyBase.New(cancel)

			Me.ViewState = viewState
		End Sub

		Dim _ViewState As Object
		Public Property ViewState() As Object
			Get
				Return _ViewState
			End Get

			Set(ByVal value As Object)
				_ViewState = value
			End Set
		End Property
	End Class
#End Region

End Namespace
