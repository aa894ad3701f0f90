#Region "Imports statements"

Imports System.ComponentModel
Imports System.Drawing.Design

Imports BaseClasses.Web
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Utils
Imports BaseClasses.Utils.StringUtils

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Displays the HTML img tag.
    ''' </summary>
    ''' <remarks>
    ''' This control doesn't provide any new properties or events on the underlying
    ''' System.Web.UI.WebControls.Image control, apart from access to its HTML attributes.
    ''' 
    ''' This control is not browser specific.
    ''' </remarks>
    <DefaultProperty("Text"), _
    ToolboxData("<{0}:Image runat=server></{0}:Image>")> _
    Public Class Image
        Inherits System.Web.UI.WebControls.Image

        Public Sub New()

        End Sub

        ''' <summary>
        '''  For internal use only.  Returns a dictionary of 
        '''  Attributes for the rendering the HTML tag.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public ReadOnly Property HtmlAttributes() As UI.AttributeCollectionWrapper
            Get
                ' The wrapper is created on first read and then reused, so all callers share one
                ' wrapper over this image's Attributes.
                If IsNothing(Me._HtmlAttributes) Then
                    Me._HtmlAttributes = New UI.AttributeCollectionWrapper(Me.Attributes)
                End If
                Return Me._HtmlAttributes
            End Get
        End Property

        Dim _HtmlAttributes As UI.AttributeCollectionWrapper

    End Class

End Namespace
