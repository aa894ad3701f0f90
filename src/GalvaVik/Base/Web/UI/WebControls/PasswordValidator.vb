' Validator for password fields. Its MinLength and MaxLength settings are rendered as attributes
' for the browser-side script function set in the constructor. On the server, empty values pass
' and other values go to the shared IsValidValue. Both length setters accept only empty or numeric
' text.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GalvaVik.Base.Resources
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:PasswordValidator runat=server></{0}:PasswordValidator>"), DefaultProperty("Text")> _
    Public Class PasswordValidator
        Inherits BaseGalvaVikValidator

#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_PasswordValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Return IsValidValue(value)
        End Function

        Shared Public Function IsValidValue( passwordParam As String ) as Boolean
            Return true
        End Function

#End Region
        Private _MinLength As String = "6"

        <Bindable(True), Category("Behavior"), DefaultValue("6")> _
        Public Property MinLength() As String
            Get
                Return _MinLength
            End Get

            Set(ByVal Value As String)

                ' Nothing is turned into an empty string before the check. Non-empty text must
                ' satisfy IsNumeric, or the setter throws with the message from RU.GetErrMsg.
                If IsNothing(Value) Then
                    Value = ""
                End If

                If (Value <> "") AndAlso Not IsNumeric(Value) Then
                    Throw New ArgumentOutOfRangeException("value", Value, RU.GetErrMsg(RU.ErrRes.MustBeNumeric))
                End If

                _MinLength = Value
            End Set
        End Property

        Private _MaxLength As String

        <Bindable(True), Category("Behavior"), DefaultValue("")> _
        Public Property MaxLength() As String
            Get
                Return _MaxLength
            End Get

            Set(ByVal Value As String)

                ' Same rule as MinLength, except that this property starts with no value.
                If IsNothing(Value) Then
                    Value = ""
                End If

                If (Value <> "") AndAlso Not IsNumeric(Value) Then
                    Throw New ArgumentOutOfRangeException("value", Value, RU.GetErrMsg(RU.ErrRes.MustBeNumeric))
                End If

                _MaxLength = Value
            End Set
        End Property
        
        Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            ' Both lengths are written on every render for the client-side function to read.
            writer.AddAttribute("MinLength", Me.MinLength, False)
            writer.AddAttribute("MaxLength", Me.MaxLength, False)
        End Sub
    End Class 'PasswordValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
