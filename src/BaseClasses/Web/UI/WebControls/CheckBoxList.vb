Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Web.UI
Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Adds to the standard CheckBoxList a wrapper around the control's Attributes collection,
    ''' exposed as HtmlAttributes.
    ''' </summary>
    <ToolboxData("<{0}:CheckBoxList runat=server></{0}:CheckBoxList>")> _
    Public Class CheckBoxList
        Inherits System.Web.UI.WebControls.CheckBoxList

#Region "Html Attributes Collection"

        Private _HtmlAttributes As BaseClasses.Web.UI.AttributeCollectionWrapper
        ''' <summary>
        ''' The wrapper is created on first access and reused after that, so every call returns the
        ''' same wrapper over Attributes.
        ''' </summary>
        Public ReadOnly Property HtmlAttributes() As BaseClasses.Web.UI.AttributeCollectionWrapper
            Get
                If IsNothing(_HtmlAttributes) Then
                    _HtmlAttributes = New BaseClasses.Web.UI.AttributeCollectionWrapper(Attributes)
                End If
                Return _HtmlAttributes
            End Get
        End Property

#End Region

        Public Sub New()
        End Sub 'New

    End Class 'CheckBoxList

End Namespace 'BaseClasses.Web.UI.WebControls
