' Checks US ZIP codes: five digits, or five plus four digits with an optional hyphen or space
' between them. IsRequires9Digits turns off the five-digit form. That setting is also rendered as
' an attribute for the browser-side function.
#Region " Import Directives "
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:UsaZipCodeValidator runat=server></{0}:UsaZipCodeValidator>"), DefaultProperty("Text")> _
    Public Class UsaZipCodeValidator
        Inherits BaseGalvaVikValidator
        
#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_UsaZipCodeValidatorEvaluateIsValid"
        End Sub

        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim value As string = GetValueToValidate()

            ' Len of Nothing is 0, so missing and empty values both pass.
            If Len(value) < 1 Then
                Return true
            End If

            ' The nine-digit form is always allowed; only the five-digit form depends on the
            ' setting.
            Return IsValidValue(value, Not IsRequires9Digits, True)
        End Function

        Shared Public Function IsValidValue( usaZipCode As String, bAllowShortZip As Boolean, bAllowFullZip As Boolean ) as Boolean
            If bAllowShortZip Then
                Dim r As New System.Text.RegularExpressions.Regex( "^(\d{5})$", System.Text.RegularExpressions.RegexOptions.Singleline )
                If( r.IsMatch( usaZipCode ) ) then
                    Return True
                End If
            End If

            If bAllowFullZip Then
                ' Accepts "12345-6789", "12345 6789" and "123456789".
                Dim r As New System.Text.RegularExpressions.Regex( "^(\d{5}[- ]?\d{4})$", System.Text.RegularExpressions.RegexOptions.Singleline )
                If( r.IsMatch( usaZipCode ) ) then
                    Return True
                End If
            End If
            
            Return False
        End Function

#End Region
        Private _IsRequires9Digits As Boolean = False

        <Bindable(True), Category("Behavior"), DefaultValue("")> _
        Public Property IsRequires9Digits() As Boolean
            Get
                Return _IsRequires9Digits
            End Get

            Set(ByVal Value As Boolean)
                _IsRequires9Digits = Value
            End Set
        End Property
        
        Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            ' Written as "True" or "False" on every render for the client script to read.
            writer.AddAttribute("IsRequires9Digits", IsRequires9Digits.ToString(), False)

        End Sub
    End Class 'UsaZipCodeValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
