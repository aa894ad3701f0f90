' Checks a date and time on the server, with a switch that can forbid a time of day. Blank passes,
' and other text must parse through DateParser. The AllowTime setting is also written as an HTML
' attribute, so the client function named in the constructor can read it.
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls

	<DefaultProperty("Text")> _
	<ToolboxData("<{0}:DateTimeValidator runat=server></{0}:DateTimeValidator>")> _
	Public Class DateTimeValidator
		Inherits BaseValidator

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_DateTimeValidatorEvaluateIsValid"
        End Sub

#Region "AllowTime"

        Private _AllowTime As Boolean = True

		<Bindable(True), _
		Category("Behavior"), _
		DefaultValue("True")> _
		Public Property AllowTime() As Boolean
			Get
				Return _AllowTime
			End Get
            Set(ByVal Value As Boolean)
                _AllowTime = Value
            End Set
		End Property

#End Region

		Protected Overrides Function EvaluateIsValid() As Boolean
			Dim value As String = MyBase.GetValueToValidate()
			If value Is Nothing OrElse value = "" Then
				Return True
			End If

			Try
				Dim dt As DateTime = BaseClasses.Data.DateParser.ParseDate(value, "M/d/yyyy H:mm:ss.fff")
				' With AllowTime off, the round trip through the short date string strips the
				' time, so only midnight values pass; text carrying 14:30 fails.
				If (Not Me.AllowTime AndAlso dt <> DateTime.Parse(dt.ToShortDateString)) Then
					Return False
                End If
            Catch ex As Exception
                ' Any parse failure, whatever the exception, makes the value invalid.
                Return False
			End Try

			Return True
		End Function

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            ' Renders "True" or "False" without encoding, because the third argument turns HTML
            ' encoding off.
            writer.AddAttribute("AllowTime", AllowTime.ToString, False)
        End Sub

    End Class

End Namespace
