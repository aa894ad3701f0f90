Option Strict On
Option Explicit On

Imports BaseClasses.Resources
Imports BaseClasses.Utils

Namespace BaseClasses.Data

	<Serializable()> _
	  Public Class UrlColumn
		Inherits StringColumn

		''' <summary>
		''' The comma-separated default for ValidateUrl's acceptedProtocols. ValidateUrl only maps
		''' these five names to a Uri scheme, so any other name never validates.
		''' </summary>
		Public Shared ReadOnly ALL_PROTOCOLS As String = "http,https,ftp,mailto,news"

		Public Overrides ReadOnly Property ColumnType() As BaseColumn.ColumnTypes
			Get
				Return ColumnTypes.Web_Url
			End Get
		End Property

		Public Sub New(ByVal columnNumber As Short, ByVal internalName As String, ByVal columnName As String, ByVal tableDef As TableDefinition, ByVal size As Integer, ByVal constraintString As String, ByVal operators As StringColumn.StringOperators, ByVal labelText As String)
			MyBase.New(columnNumber, internalName, columnName, tableDef, size, constraintString, operators, labelText)
		End Sub

		Public Overrides Function Clone() As Object
			' The label is passed empty here because InitializePropertiesFromColumn copies the
			' remaining settings from this column afterward.
			Dim newUrlColumn As New UrlColumn(Me.Number, Me.InternalName, Me.Name, Me.TableDefinition, Me.GetSize(), Me.GetConstraintString(), Me.GetOperators(), "")
			newUrlColumn.InitializePropertiesFromColumn(Me)
			Return newUrlColumn
		End Function

		Public Overrides Function IsValidValue(ByVal value As ColumnValue) As Boolean
			value = Me.ConvertToNativeFormat(value)
			If IsNothing(value) Then
				Return False
			End If

			If Not MyBase.IsValidValue(value) Then
				Return False
			End If

			If value.IsNull Then
				' value is null, so issue no warning
				Return True
			End If

			Dim urlStr As String = value.ToString()
			' Every non-null value is checked against all five protocols, whatever the column's
			' settings are.
			If Not UrlColumn.ValidateUrl(urlStr, ALL_PROTOCOLS) Then
				Return False
			End If
			Return True
		End Function

		Public Overrides Function ParseValue(ByVal s As String, ByVal format As String) As ColumnValue
			Try
				' The base parse runs first, and its text is what gets the protocol check. Any
				' exception in this block, including a Nothing result from the base, is replaced
				' by the generic invalid-value error.
				s = CType(MyBase.ParseValue(s, format).ToString(), String)
				If IsNothing(s) OrElse s = "" Then
					Return New ColumnValue(s)
				End If
				If s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("http://", StringComparison.InvariantCulture) OrElse _
					   s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("https://", StringComparison.InvariantCulture) OrElse _
					   s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("ftp://", StringComparison.InvariantCulture) OrElse _
					   s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("mailto:", StringComparison.InvariantCulture) OrElse _
					   s.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("news:", StringComparison.InvariantCulture) Then
					' this is OK, don't add http:// to the front
				Else
					' url colum's value does not start with supported protocol
					' so add default protocol (http://)
					s = CStr(MyBase.ParseValue("http://", format).ToString()) & s
				End If
				Return New ColumnValue(s)
			Catch ex As Exception
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(Me))
			End Try
		End Function

		Public Shared Function ValidateUrl(ByVal urlParam As String, ByVal acceptedProtocols As String) As Boolean
			If IsNothing(urlParam) OrElse urlParam.Trim().Length < 1 Then
				Return False
			End If
			' A null or blank protocol list falls back to ALL_PROTOCOLS, so callers can narrow the
			' accepted set but never empty it.
			If IsNothing(acceptedProtocols) OrElse acceptedProtocols.Trim().Length < 1 Then
				acceptedProtocols = ALL_PROTOCOLS
			End If
			Try
				urlParam = urlParam.ToLower(System.Globalization.CultureInfo.InvariantCulture)
				Dim protocols As String = acceptedProtocols.ToLower(System.Globalization.CultureInfo.InvariantCulture)
				Dim protocolList As String() = protocols.Split(CType(",", Char()))
				Dim protocol As String
				Dim uriScheme As String
				Dim foundProtocol As String = Nothing
				' Check if the urlParam starts with any of the accepted protocols list
				For Each protocol In protocolList
					If Not IsNothing(protocol) AndAlso protocol.Trim().Length > 0 AndAlso urlParam.StartsWith(protocol, StringComparison.InvariantCulture) AndAlso _
					   (IsNothing(foundProtocol) OrElse protocol.Length > foundProtocol.Length) Then
						foundProtocol = protocol
					End If
				Next
				If IsNothing(foundProtocol) Then
					' the urlParam doesn't start with any of the accepted protocol
					Return False
				End If
				' multiple protocols could lead to a match
				' distinguish between them so http s does not get sliced in to "http" and "https"
				' newsfakewebsite.com should not become "news" and "fakewebsite.com"
				' http://fakewebsite.com should not become "http" and "fakewebsite.com" (note:pick the longest)
				Dim myUrl As New Uri(urlParam)
				Select Case foundProtocol
					Case "http"
						uriScheme = System.Uri.UriSchemeHttp
					Case "https"
						uriScheme = System.Uri.UriSchemeHttps
					Case "ftp"
						uriScheme = System.Uri.UriSchemeFtp
					Case "mailto"
						uriScheme = System.Uri.UriSchemeMailto
					Case "news"
						uriScheme = System.Uri.UriSchemeNews
					Case Else
						Return False
				End Select
				' The scheme Uri parses must agree with the prefix that was found, so a prefix
				' match alone is not enough.
				If Not myUrl.Scheme = uriScheme Then
					Return False
				End If
			Catch
				Return False
			End Try
			Return True
		End Function


		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode) As Object
			Return ParseVal(columnName, value, outType, Nothing)
		End Function


		''' <summary>
		''' The outType and format arguments are ignored. A valid value is returned exactly as
		''' given, and an invalid one throws.
		''' </summary>
		Public Shared Shadows Function ParseVal(ByVal columnName As String, ByVal value As String, ByVal outType As System.TypeCode, ByVal format As String) As Object

			If Not ValidateUrl(value, ALL_PROTOCOLS) Then
				Throw New Exception(RU.GetErrMsg_InvalidColumnValue(columnName))
			Else
				Return value
			End If
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object) As String
			Return FormatVal(value, Nothing)
		End Function

		Public Shared Shadows Function FormatVal(ByVal value As Object, ByVal format As String) As String
			' Casts the value without any formatting, so a non-string value raises a cast error.
			Return CType(value, String)
		End Function
	End Class

End Namespace
