' Checks that text is a number with no more decimal places than MaxDecimalPlaces, and sends that
' limit to the browser check as an attribute. The String overload holds the rule, so derived
' validators can rewrite the text first and then reuse it. A limit of UNDEFINED_SCALE turns off
' the decimal-place check, so any numeric text is accepted.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls


#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:NumberValidator runat=server></{0}:NumberValidator>"), DefaultProperty("Text")> _
    Public Class NumberValidator
        Inherits BaseGalvaVikValidator

        Public Const MAX_SCALE As Short = 10

        Public Const MIN_SCALE As Short = -1

        ''' <summary>
        ''' Equal to MIN_SCALE, so a limit clamped up from below lands on the value that disables
        ''' the decimal check.
        ''' </summary>
        Public Const UNDEFINED_SCALE As Short = -1

        Private _MaxDecimalPlaces As Short = MAX_SCALE

#Region " Class Methods "

        Public Sub New()

            Me.ClientValidationFunction = "Fev_NumberValidatorEvaluateIsValid"
        End Sub

        <Bindable(True)> _
        <Category("Behavior")> _
        <DefaultValue("")> _
        Public Property MaxDecimalPlaces() As Short
            Get
                Return _MaxDecimalPlaces
            End Get
            Set(ByVal Value As Short)
                ' Values are clamped to -1..10; for example, 15 becomes 10 and -5 becomes -1.
                If Value < NumberValidator.MIN_SCALE Then Value = NumberValidator.MIN_SCALE
                If Value > NumberValidator.MAX_SCALE Then Value = NumberValidator.MAX_SCALE

                Me._MaxDecimalPlaces = Value

            End Set
        End Property

        Protected Overrides Function EvaluateIsValid() As Boolean
            Return EvaluateIsValid(GetValueToValidate())
        End Function

        Protected Overridable Overloads Function EvaluateIsValid(ByVal value As String) As Boolean

            ' Empty or missing text passes, which lets an optional field stay blank.
            If IsNothing(value) OrElse value = "" Then
                Return True
            End If

            Dim valueTrimmed As String = value.Trim()

            If IsNumeric(valueTrimmed) Then

                If Me.MaxDecimalPlaces <> NumberValidator.UNDEFINED_SCALE Then
                    Try
                        Dim theNumber As Decimal = CType(valueTrimmed, Decimal)
                        ' Example with a limit of 2: 3.14159 rounds to 3.14, which differs, so it
                        ' is rejected; 3.10 rounds to itself and is accepted.
                        If (Decimal.Round(theNumber, Me.MaxDecimalPlaces) <> theNumber) Then
                            Return False 'Reject: too many decimal places
                        Else
                            Return True 'Accept: correct number of decimal places
                        End If
                    Catch ex As Exception
                        'Keep code going to reject because of error
                    End Try
                    
                Else
                    Return True
                End If

            End If

            ' Reached for non-numeric text, and for text that IsNumeric accepts but the Decimal
            ' conversion rejects.
            Return False

        End Function

#End Region

        Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)

            ' 10 is the starting MAX_SCALE value, so the attribute is written only when the limit
            ' has been changed.
            If Me.MaxDecimalPlaces <> 10 Then
                writer.AddAttribute("MaxDecimalPlaces", Me.MaxDecimalPlaces.ToString, False)
            End If
        End Sub

    End Class 'NumberValidator
    
End Namespace 'GalvaVik.Base.Web.UI.WebControls
