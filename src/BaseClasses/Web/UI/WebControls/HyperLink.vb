' Extends the standard HyperLink so callers can reach its HTML attributes through an
' AttributeCollectionWrapper, built on first use.
Option Strict On
Option Explicit On 

Imports BaseClasses.Utils

Namespace BaseClasses.Web.UI.WebControls

''' <summary>
''' HyperLink control that gives access to its Attributes collection through
''' an AttributeCollectionWrapper.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:HyperLink runat=server></{0}:HyperLink>")> _
<System.ComponentModel.DefaultProperty("Text")> _
Public Class HyperLink
    Inherits System.Web.UI.WebControls.HyperLink

    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
        Get
            ' Created lazily on first read and then reused, so every later call returns the same
            ' wrapper over this control's Attributes.
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until HtmlAttributes is first read.
    ''' </summary>
    Private _HtmlAttributes As AttributeCollectionWrapper

End Class
End Namespace
