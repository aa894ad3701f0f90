' Checks US ZIP codes on the server with two regular expressions and sends IsRequires9Digits to
' the client function named in the constructor. The property decides whether the five-digit form
' is allowed; the nine-digit form always is.
Imports System.ComponentModel
Imports BaseClasses.Resources.RU.ErrRes
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator to validate
  '''	USA ZIP codes in 5-digit or 9-digit format.
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:UsaZipCodeValidator runat=server></{0}:UsaZipCodeValidator>"), DefaultProperty("Text")> _
  Public Class UsaZipCodeValidator
    Inherits BaseValidator

    Public Sub New()
      Me.ClientValidationFunction = "Fev_UsaZipCodeValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
      Dim ValueToValidate As String = GetValueToValidate()
      ' Len of Nothing is 0, so Nothing and empty input both pass without reaching the patterns.
      If Len(ValueToValidate) < 1 Then
        Return True
      End If

      Return IsValidValue(ValueToValidate, Not Me.IsRequires9Digits, True)

    End Function

    Public Shared Function IsValidValue(ByVal usaZipCode As String, ByVal bAllowShortZip As Boolean, ByVal bAllowFullZip As Boolean) As Boolean
      If bAllowShortZip AndAlso Regex.IsMatch(usaZipCode, "^(\d{5})$", RegexOptions.Singleline) Then
        Return True
      End If

      ' The separator is optional and may be a hyphen or a space: 12345-6789, 12345 6789 and
      ' 123456789 pass, while 12345 passes only through the first pattern.
      If bAllowFullZip AndAlso Regex.IsMatch(usaZipCode, "^(\d{5}[- ]?\d{4})$", RegexOptions.Singleline) Then
        Return True
      End If

      Return False
    End Function

    <Bindable(True), Category("Behavior"), DefaultValue("")> _
    Public Property IsRequires9Digits() As Boolean
      Get
        Return _IsRequires9Digits
      End Get
      Set(ByVal Value As Boolean)
        _IsRequires9Digits = Value
      End Set
    End Property
    Dim _IsRequires9Digits As Boolean = False

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
      MyBase.AddAttributesToRender(writer)

      ' Rendered with Boolean.ToString, so the attribute is "True" or "False".
      writer.AddAttribute("IsRequires9Digits", Me.IsRequires9Digits.ToString)

    End Sub

  End Class

End Namespace
