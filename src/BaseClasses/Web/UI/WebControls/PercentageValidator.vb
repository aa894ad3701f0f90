' Accepts a number with an optional trailing percent sign by stripping the sign and delegating to
' NumberValidator's numeric and decimal-place checks.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to NumberValidator.
  '''	Validates that field contains a percentage.
  ''' <seealso cref="StandardDateValidator">
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:PercentageValidator runat=server></{0}:PercentageValidator>"), DefaultProperty("Text")> _
  Public Class PercentageValidator
    Inherits NumberValidator

    ''' <summary>
    ''' Read once, in the shared constructor, from the culture current when the type is first used;
    ''' later requests keep that symbol.
    ''' </summary>
    Public Shared ReadOnly PercentSymbol As String

    Shared Sub New()
      PercentSymbol = NumberFormatInfo.CurrentInfo.PercentSymbol
    End Sub

    Public Sub New()
      Me.ClientValidationFunction = "Fev_PercentageValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid(ByVal value As String) As Boolean
      If Not IsNothing(value) Then
        Dim TrimmedValue As String = value.Trim()
        If TrimmedValue.EndsWith(PercentSymbol) Then
          ' Cuts the untrimmed text at the last sign, so " 12.5% " becomes " 12.5", which the base
          ' trims and accepts.
          value = value.Substring(0, value.LastIndexOf(PercentSymbol))
        End If
      End If

      Return MyBase.EvaluateIsValid(value)
    End Function

  End Class

End Namespace
