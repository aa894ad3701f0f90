' Validates that a field holds a number with at most MaxDecimalPlaces decimals: EvaluateIsValid
' passes the control's value to an overridable overload that subclasses extend, and
' AddAttributesToRender hands a non-default scale to the client function named in the constructor.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace BaseClasses.Web.UI.WebControls
  '''	BaseClasses extension to the standard ASP.NET BaseValidator.
  '''	Validates that field contains a number (integer or decimal) and subclasses can check
  '''	that the number conforms to a particular format -- limited decimal places, between
  '''	0 and 1 and so on.
  ''' <seealso cref="StandardDateValidator">
  ''' <seealso cref="BaseValidator">
  <ToolboxData("<{0}:NumberValidator runat=server></{0}:NumberValidator>"), DefaultProperty("Text")> _
  Public Class NumberValidator
    Inherits BaseValidator

    ''' <summary>
    ''' MIN_SCALE equals UNDEFINED_SCALE, so clamping sends any negative setting to -1, which turns
    ''' the decimal check off and keeps Decimal.Round from receiving a negative count; 15 is clamped
    ''' to 10.
    ''' </summary>
    Public Const MIN_SCALE As Short = -1
    Public Const MAX_SCALE As Short = 10
    Public Const UNDEFINED_SCALE As Short = -1

    <Bindable(True), _
    Category("Behavior"), _
    DefaultValue("")> Public Property MaxDecimalPlaces() As Short
      Get
        Return pMaxDecPlaces
      End Get
      Set(ByVal Value As Short)
        If Value < MIN_SCALE Then
          Value = MIN_SCALE
        ElseIf Value > MAX_SCALE Then
          Value = MAX_SCALE
        End If
        pMaxDecPlaces = Value
      End Set
    End Property
    Dim pMaxDecPlaces As Short = 10

    Public Sub New()
      Me.ClientValidationFunction = "Fev_NumberValidatorEvaluateIsValid"
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
      Return EvaluateIsValid(GetValueToValidate)
    End Function

    Protected Overridable Overloads Function EvaluateIsValid(ByVal value As String) _
    As Boolean

      ' Empty input passes, but whitespace-only input fails because its trimmed form is not
      ' numeric.
      If IsNothing(value) OrElse value = "" Then
        Return True
      End If

      Dim TrimmedValue As String = value.Trim
      If IsNumeric(TrimmedValue) Then

        If MaxDecimalPlaces <> UNDEFINED_SCALE Then
          Dim DecValue As Decimal
          Try
            ' Text that IsNumeric accepts but Decimal cannot hold makes CDec throw, and the Catch
            ' rejects it.
            DecValue = CDec(TrimmedValue)
            ' With 2 places, 3.14 rounds to itself and passes; 3.145 rounds to a different value
            ' and fails.
            Return Decimal.Round(DecValue, MaxDecimalPlaces) = DecValue
          Catch
            Return False
          End Try
        Else
          Return True
        End If

      End If

      Return False
    End Function

    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
      MyBase.AddAttributesToRender(writer)

      ' Left out at 10, which is also the field's initial value.
      If Me.MaxDecimalPlaces <> MAX_SCALE Then
        writer.AddAttribute("MaxDecimalPlaces", Me.MaxDecimalPlaces.ToString)
      End If
    End Sub

  End Class

End Namespace
