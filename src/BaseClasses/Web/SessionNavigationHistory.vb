' Records the pages a user visits as an ordered list of RequestInfo snapshots, newest last.
' LogRequest compares each new page with the newest entry, so repeated visits to one path keep a
' single entry. The lookup methods read from the end of the list.
Namespace BaseClasses.Web
Public Class SessionNavigationHistory
	
	Private ReadOnly Property Requests() As ArrayList
		Get
			Return _Requests
		End Get
	End Property
	''' <summary>
	''' 100 is only the initial capacity, so the list grows without limit.
	''' </summary>
	Private _Requests As ArrayList = New ArrayList(100)
	
	Public Sub LogRequest(ByVal p As System.Web.UI.Page)
		
		Dim currentRequest As RequestInfo = GetCurrentRequest()
		Dim newRequest As RequestInfo = New RequestInfo(p)
		
		' A request for the same path with identical path and query, such as a postback or
		' refresh, adds nothing. The same path with a different query replaces the newest entry.
		If (Not (currentRequest Is Nothing) AndAlso currentRequest._Url.AbsolutePath = newRequest._Url.AbsolutePath) Then
			If (currentRequest._Url.PathAndQuery <> newRequest._Url.PathAndQuery) Then
				' Just querystring change; so replace the last entry with
				' the new request
				Me.RemoveRequests(1)
				Me.Requests.Add(newRequest)
			End If
		Else
			' New URL; just add it
			Me.Requests.Add(newRequest)
		End If
	End Sub

	Public Sub RemoveRequests(ByVal count As Integer)
		If (count > 0) Then
			' The range is clamped to the list. Count 2 on five entries removes indices 3 and 4,
			' while count 5 on three entries removes all three.
			Me.Requests.RemoveRange(Math.Max(0, Me.Requests.Count - count), Math.Min(count, Me.Requests.Count))
		End If
	End Sub

	Public Function GetRequestHistory() As RequestInfo()
		Return CType(Me.Requests.ToArray(GetType(RequestInfo)), RequestInfo())
	End Function
	
	Public Function GetCurrentRequest() As RequestInfo
		If Me.Requests.Count > 0 Then
			Return CType(Me.Requests.Item(Me.Requests.Count - 1), RequestInfo)
		End If
		
		Return Nothing
	End Function

	Public Function GetPreviousRequest() As RequestInfo

		If (Me.Requests.Count > 1) Then
			Return CType(Me.Requests.Item(Me.Requests.Count - 2), RequestInfo)
		End If

		Return Nothing
	End Function

	Public Function ContainsRequest(ByVal requestInfo As RequestInfo) As Boolean

		Dim ri As RequestInfo
		For Each ri In Me.Requests
			' Matches on path and query only, and ignores time, postback state and referrer,
			' unlike Equals.
			If (BaseClasses.Utils.StringUtils.InvariantEquals(ri._Url.PathAndQuery, requestInfo._Url.PathAndQuery, True)) Then
				Return True
			End If
		Next

		Return False

	End Function
	
	Public Class RequestInfo

		<CLSCompliant(False)> _
		Public _Url As Uri
		<CLSCompliant(False)> _
		Public _UrlReferrer As Uri
		<CLSCompliant(False)> _
		Public _CurrentExecutionFilePath As String
		<CLSCompliant(False)> _
		Public _IsPostBack As Boolean
		<CLSCompliant(False)> _
		Public _RequestTime As DateTime = DateTime.Now
		
		Public Sub New(ByVal p As System.Web.UI.Page)
			' Without a Request the URL fields stay Nothing, but the postback flag and the time
			' are still set.
			If (Not IsNothing(p.Request)) Then
				Me._Url = p.Request.Url
				Me._UrlReferrer = p.Request.UrlReferrer
				Me._CurrentExecutionFilePath = p.Request.CurrentExecutionFilePath
			End If
			Me._IsPostBack = p.IsPostBack
		End Sub
		
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Try
				If (IsNothing(obj)) Then Return False
				If (Not (TypeOf obj Is RequestInfo)) Then Return False
				
				Dim other As RequestInfo = CType(obj, RequestInfo)
				
				If (Me._IsPostBack <> other._IsPostBack) Then Return False
				' Request times must match exactly, so two snapshots taken at different moments
				' are never equal, even for the same URL.
				If (Me._RequestTime <> other._RequestTime) Then Return False
				
				If ((Not IsNothing(Me._Url)) OrElse (Not IsNothing(other._Url))) Then
					' If only one side has a Url, Me._Url may be Nothing and this call throws. The
					' Catch below turns that into False.
					If (Not (Me._Url.Equals(other._Url))) Then
						Return False
					End If
				End If
				
				If ((Not IsNothing(Me._UrlReferrer)) OrElse (Not IsNothing(other._UrlReferrer))) Then
					If (Not (Me._UrlReferrer.Equals(other._UrlReferrer))) Then
						Return False
					End If
				End If
				
				If (Me._CurrentExecutionFilePath <> other._CurrentExecutionFilePath) Then Return False
				
				Return True
			Catch
				Return False
			End Try
		End Function
		
		Public Overrides Function GetHashCode() As Integer
			Try
				' Hashing only the time stays consistent with Equals, which requires equal times.
				Return Me._RequestTime.GetHashCode()
			Catch
				Return -1
			End Try
		End Function
		
	End Class

End Class
End Namespace
