' Keeps an in-memory list of page visits, oldest first, as RequestInfo snapshots of URL, referrer,
' executing file, postback flag, time and client window. LogRequest appends a snapshot unless its
' path and query match the newest entry; the getters read the newest and second-newest entries,
' and RemoveRequests trims from the newest end.
Option Strict On
Option Explicit On 

Imports System
Imports System.Web.UI

Namespace GalvaVik.Base.Web
Public Class SessionNavigationHistory

    Public Class RequestInfo
        Public _Url As Uri
        Public _UrlReferrer As Uri
        Public _CurrentExecutionFilePath As String
        Public _IsPostBack As Boolean
        ''' <summary>
        ''' Set when the snapshot is built; Equals and GetHashCode both rely on it, so two snapshots
        ''' taken at different moments never compare equal.
        ''' </summary>
        Public _RequestTime As DateTime = DateTime.Now
        Public _ClientWindow As String

        Public Sub New(ByVal p As Page, ByVal clientWindow As String)
            ' Without a request only the postback flag, window and time are filled; the URL fields
            ' stay Nothing.
            If Not IsNothing(p.Request) Then
                _Url = p.Request.Url
                _UrlReferrer = p.Request.UrlReferrer
                _CurrentExecutionFilePath = p.Request.CurrentExecutionFilePath
            End If
            _IsPostBack = p.IsPostBack
            _ClientWindow = clientWindow
        End Sub

        ''' <summary>
        ''' Any exception raised while comparing counts as not equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If IsNothing(obj) Then Return False
                If Not GetType(RequestInfo).IsInstanceOfType(obj) Then Return False
                Dim that As RequestInfo = DirectCast(obj, RequestInfo)

                If Me._IsPostBack <> that._IsPostBack Then Return False
                If Me._RequestTime <> that._RequestTime Then Return False
                If Me._ClientWindow <> that._ClientWindow Then Return False
                ' A Nothing URL matches only a Nothing URL; the next line handles the non-null
                ' side through Uri.Equals.
                If IsNothing(Me._Url) AndAlso Not IsNothing(that._Url) Then Return False
                If Not IsNothing(Me._Url) AndAlso Not Me._Url.Equals(that._Url) Then Return False
                If IsNothing(Me._UrlReferrer) AndAlso Not IsNothing(that._UrlReferrer) Then Return False
                If Not IsNothing(Me._UrlReferrer) AndAlso Not Me._UrlReferrer.Equals(that._UrlReferrer) Then Return False
                ' VB string comparison treats Nothing and "" as equal here and for _ClientWindow.
                If Me._CurrentExecutionFilePath <> that._CurrentExecutionFilePath Then Return False

                Return True
            Catch
                Return False
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Try
                ' Hashing on the time alone stays consistent with Equals, since equal snapshots
                ' share the same time.
                Dim hash As Integer = Me._RequestTime.GetHashCode()
                Return hash
            Catch
                Return -1
            End Try
        End Function

    End Class ' RequestInfo

    Private _Requests As New ArrayList(100)
    Private ReadOnly Property Requests() As ArrayList
        Get
            Return Me._Requests
        End Get
    End Property

#Region " Public Methods "

    Public Sub LogRequest(ByVal p As Page, ByVal clientWindow As String)
        Dim currentRequest As RequestInfo
        currentRequest = Me.GetCurrentRequest

        Dim newRequest As New RequestInfo(p, clientWindow)

        ' Avoid multiple postbacks logging to the same page
        If IsNothing(currentRequest) OrElse (currentRequest._Url.PathAndQuery <> newRequest._Url.PathAndQuery) Then
            ' The test compares PathAndQuery only, so a reload from another client window is also
            ' skipped, while the same path with a different query string is added.
            Me.Requests.Add(newRequest)
        End If
    End Sub

    Public Sub RemoveRequests(ByVal count As Integer)
        If (count > 0) Then
            Dim highestIndex As Integer = Me.Requests.Count
            ' Example: 5 entries and count 3 give lowestIndex 2 and remove indexes 2 to 4; count
            ' 10 is clamped to 0 and empties the list. Zero or negative count removes nothing.
            Dim lowestIndex As Integer = highestIndex - count
            lowestIndex = Math.Max(0, lowestIndex)

            Me.Requests.RemoveRange(lowestIndex, highestIndex - lowestIndex)
        End If
    End Sub

    Public Function GetRequestHistory() As RequestInfo()
        ' Returns a new array, oldest first; adding to or removing from it does not change the
        ' list.
        Return CType(Me.Requests.ToArray(GetType(RequestInfo)), RequestInfo())
    End Function

    Public Function GetCurrentRequest() As RequestInfo
        If Me.Requests.Count > 0 Then
            Return CType(Me.Requests.Item(Me.Requests.Count - 1), RequestInfo)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetPreviousRequest() As RequestInfo
        If Me.Requests.Count > 1 Then
            Return CType(Me.Requests.Item(Me.Requests.Count - 2), RequestInfo)
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class ' SessionNavigationHistory
End Namespace
