Imports System.ComponentModel
Imports System.Globalization
Imports BaseClasses.Resources.RU.ErrRes
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator to handle MM/DD/YYYY
  '''	and other common date formats.
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:ShortDateValidator runat=server></{0}:ShortDateValidator>"), DefaultProperty("Text")> _
  Public Class ShortDateValidator
    Inherits BaseValidator

    Public Sub New()
      Me.ClientValidationFunction = "Fev_ShortDateValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
      Dim ValueToValidate As String = GetValueToValidate()
      ' Empty input passes; whether a value is required is not checked here.
      If IsNothing(ValueToValidate) OrElse ValueToValidate = "" Then
        Return True
      End If

      Try
        ' Parse in the current culture's date order. A time alone leaves the date part at its
        ' minimum value and is rejected.
        Dim d As Date
        If Not Date.TryParse(ValueToValidate, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.NoCurrentDateDefault, d) _
          OrElse d.Date = Date.MinValue.Date Then
          Return False
        End If
      Catch
        Return False
      End Try

      Return True
    End Function

  End Class

End Namespace
