' Server-side check that non-empty text parses as a date in the current culture and has a real
' date part. Empty text passes, and the browser side uses the function named in the constructor.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:ShortDateValidator runat=server></{0}:ShortDateValidator>"), DefaultProperty("Text")> _
    Public Class ShortDateValidator
        Inherits BaseGalvaVikValidator
        
#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_ShortDateValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            If IsNothing(value) OrElse value = "" Then
                Return true
            End If

            Try
                Dim d As DateTime
                ' NoCurrentDateDefault gives a time-only entry such as "10:30" the date 1/1/0001,
                ' which equals DateTime.MinValue.Date and is rejected; surrounding spaces are
                ' allowed.
                If Not DateTime.TryParse(value, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.AllowWhiteSpaces Or System.Globalization.DateTimeStyles.NoCurrentDateDefault, d) OrElse d.Date = DateTime.MinValue.Date Then Return False
            Catch
                Return False
            End Try

            Return True
        End Function

#End Region

    End Class 'ShortDateValidator
    
End Namespace 'GalvaVik.Base.Web.UI.WebControls
