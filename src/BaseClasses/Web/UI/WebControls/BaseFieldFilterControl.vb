Imports BaseClasses.Data
Imports BaseClasses.Web.UI
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Utils
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace BaseClasses.Web.UI.WebControls
	' A BaseFieldFilterControl by default (internally) creates a filter object whenever a field-level
	' control changes. There is a one-to-one correspondence between a filter object (having filters on one
	' field) and the UI control itself to control the filter.  This is the main difference between
	' a BaseAdvancedFilterControl and a BaseFieldFilterControl. A BaseFieldFilterControl controls one Filter object
	<ToolboxData("<{0}:BaseFieldFilterControl runat=server></{0}:BaseFieldFilterControl>")> _
	Public MustInherit Class BaseFieldFilterControl
		Inherits BaseFilterControl


		' The display control contains the value searched for
		<Bindable(True), Category("Behavior")> _
		Public Property [DisplayControl]() As String
			Get
				Return _DisplayControl
			End Get
			Set(ByVal Value As String)
				' Changing the name drops the cached control, so the next GetDisplayControl(True)
				' searches again.
				_DisplayControl = Value
				' Reset the cached values.
				SetDisplayControl(Nothing)
			End Set
		End Property
		Private _DisplayControl As String

		
		' The FilterKey key is used by the framework to consolidate filter objects that
		' get added to a DataReader.
		' A FilterKey is unique within a form, but is the same across forms for the same control
		' on the source and target form.  On the target form, a filter will only get added to the
		' filter list of a searchenabled datareader if there is no filter with the same key present
		' in the list.
		<Bindable(True), Category("Behavior")> _
		Public Property [FilterKey]() As String
			Get
				' Without an explicit key the control ID is used.
				If IsNothing(_FilterKey) Then
					Return ID
				Else
					Return _FilterKey
				End If
			End Get
			Set(ByVal Value As String)
				_FilterKey = Value
			End Set
		End Property
		Private _FilterKey As String

		
		' Returns the current display control.
		Public Function GetDisplayControl(ByVal bFindIfNothing As Boolean) As Control
			' With bFindIfNothing False, only the cached control is returned, which may be
			' Nothing.
			If bFindIfNothing AndAlso IsNothing(_CachedDisplayControl) Then
				SetDisplayControl(FindDisplayControl())
			End If

			Return _CachedDisplayControl
		End Function
		Private _CachedDisplayControl As Control


		' Sets the current display control.
		Protected Overridable Sub SetDisplayControl(ByVal c As Control)
			_CachedDisplayControl = c
		End Sub


		' Finds the current display control
		Protected Function FindDisplayControl() As Control
			If Len(DisplayControl) > 0 Then
				' Searches only within Parent's naming container. An empty name returns Nothing.
				Return Parent.FindControl(DisplayControl)
			End If
			Return Nothing
		End Function


		' Returns the current filter for the current data reader.
		Public Function GetFilter(ByVal bFindIfNothing As Boolean) As BaseFilter
			If bFindIfNothing Then
				If IsNothing(_CachedDataReaderFilter) Then
					If Not IsNothing(CurrentFilterable) Then
						' A failed lookup leaves the cache empty, so the next call with
						' bFindIfNothing True tries again.
						Try
							SetFilter(FindFilter())
						Catch
						End Try
					End If
				End If
			End If

			Return _CachedDataReaderFilter
		End Function


		' Sets the current filter for the current data reader.
		Private Sub SetFilter(ByVal f As BaseFilter)
			_CachedDataReaderFilter = f
		End Sub
		Private _CachedDataReaderFilter As BaseFilter


		' Finds the current filter for the current data reader.
		Private Function FindFilter() As BaseFilter
			If IsNothing(CurrentFilterable) = False Then
				Try
					' Any failure along the reader and filter chain returns Nothing instead of
					' throwing.
					Return CurrentFilterable.GetDataReader().GetFilter().GetFilter(CreateFilterKey())
				Catch
				End Try
			End If
			Return Nothing
		End Function


		' Clears the cached data reader
		Private Sub BaseFieldFilterControl_CurrentFilterableChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.CurrentFilterableChanged
			' The cached filter belongs to one filterable and is dropped when that filterable
			' changes.
			SetFilter(Nothing)
		End Sub


		Protected MustOverride Sub CreateFilter()
		Protected MustOverride Sub UpdateFilter()
		Protected MustOverride Sub UpdateDisplayControl()


		Protected Overridable Overloads Function CreateFilterKey() As String
			' Joined without a separator: parent "ctl00$Search" and key "Name" give
			' "ctl00$SearchName".
			Return Parent.UniqueID + FilterKey
		End Function

        Protected Sub DisplayControlDropDownList_SelectedIndexChanged _
            (ByVal sender As Object, ByVal e As EventArgs)
            ' A change without AutoPostBack does not raise a Search event here.
            If CType(sender, DropDownList).AutoPostBack Then
                OnApplicationEvent(New ApplicationEventArgs(sender, _
                        ApplicationEventArgs.EventTypes.Search, Nothing, e))
            End If
        End Sub


        Protected Sub DisplayControlTextBox_TextChanged _
            (ByVal sender As Object, ByVal e As EventArgs)
            If CType(sender, Global.System.Web.UI.WebControls.TextBox).AutoPostBack Then
                OnApplicationEvent(New ApplicationEventArgs(sender, _
                        ApplicationEventArgs.EventTypes.Search, Nothing, e))
            End If
        End Sub


		Public Overridable Overloads Function IsCurrentlyAffecting(ByVal filterable As IFilterable) As Boolean
			If IsNothing(filterable) Then
				Throw New ArgumentNullException("filterable")
			End If

			' CurrentFilterable is swapped only for this check. Finally restores it even if the
			' lookup throws.
			Dim previousFilterable As IFilterable = CurrentFilterable
			Try
				CurrentFilterable = filterable
				Dim filter As BaseFilter = GetFilter(True)
				If IsNothing(filter) OrElse Not filter.Enabled Then
					Return False
				End If
				Return True
			Finally
				CurrentFilterable = previousFilterable
			End Try
		End Function


		' Redefined so we can process the control specific saved state.
		Protected Overrides Sub LoadViewState(ByVal savedState As Object)
			MyBase.LoadViewState(savedState)
			_DisplayControl = ViewStateUtils.GetString(ViewState, "DisplayControl", Nothing)
			_FilterKey = ViewStateUtils.GetString(ViewState, "FilterKey", Nothing)
		End Sub


		' Redefined so we can save the control specific data.
		Protected Overrides Function SaveViewState() As Object
			ViewStateUtils.SaveItem(ViewState, "DisplayControl", _DisplayControl, CType(Nothing, String))
			ViewStateUtils.SaveItem(ViewState, "FilterKey", _FilterKey, CType(Nothing, String))

			Return MyBase.SaveViewState()
		End Function


		' The OnLoadData_Helper method is called within OnLoadData Method call
		' when the LoadData flag is true.
		Protected Overrides Sub OnLoadData_Helper()
			' Make sure the search control has a filter object.
			If IsNothing(GetFilter(True)) OrElse Not GetFilter(True).Enabled Then
				Try
					CreateFilter()
				Catch ex As Exception
					Throw New Exception("Unable to create the filter object for filter """ + UniqueID + """.", ex)
				End Try
			End If

			Try
				UpdateDisplayControl()
			Catch ex As Exception
				Throw New Exception("Unable to update the display control for filter """ + UniqueID + """.", ex)
			End Try
		End Sub


		' The OnSaveData_Helper method is called within SaveData() Method call
		' when the savedata flag is true.
		Protected Overrides Sub OnSaveData_Helper()
			' Unlike loading, an existing but disabled filter is updated here, not created again.
			If IsNothing(GetFilter(True)) Then
				' Create the filter object first.
				CreateFilter()
			Else
				UpdateFilter()
			End If
		End Sub
	End Class
End Namespace
