' Applies page-level settings from this control's own markup attributes when it loads. A "Cache"
' attribute of "never" makes the response uncacheable. The LoginRequired attribute is passed to
' the page's access-requirement and protocol enforcement. Each step casts Page to BasePage, so the
' control must sit on a BasePage.
Option Explicit On

Imports GalvaVik.Base.Web.UI
Imports System.Web.UI
Imports GalvaVik.Base
Imports System.ComponentModel
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Web.UI.WebControls
<ToolboxData("<{0}:BasePageSettings runat=server></{0}:BasePageSettings>"), _
 DefaultProperty("LoginRequired")> _
Public Class BasePageSettings
Inherits System.Web.UI.WebControls.WebControl
    Public Sub New()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitPageSettings()
    End Sub

    ''' <summary>
    ''' Created on first access and then reused. It wraps the same Attributes collection that the
    ''' Cache and LoginRequired values are read from.
    ''' </summary>
    Public ReadOnly Property HtmlAttributes() As AttributeCollectionWrapper
        Get
            If IsNothing(_HtmlAttributes) Then
                _HtmlAttributes = New AttributeCollectionWrapper(Attributes)
            End If
            Return _HtmlAttributes
        End Get
    End Property
    Private _HtmlAttributes As AttributeCollectionWrapper


#Region " Onload processing "
    Private IsInitialized As Boolean = False

    ''' <summary>
    ''' Runs once per request from the Load handler, in this order: caching, then login
    ''' requirements, then protocol.
    ''' </summary>
    Protected Friend Sub InitPageSettings()
        IsInitialized = True
        UpdateCacheability()
        CheckAccessRequirements()
        CheckProtocol()
    End Sub

    Protected Sub UpdateCacheability()
        ' The lookup is lower-cased with invariant culture, so "Never" and "NEVER" both match. A
        ' missing attribute, or any value other than "never", leaves the default caching in place.
        Dim cache As String = StringUtils.InvariantLCase(Attributes.Item("Cache"))
        If cache = "custom" OrElse cache = "yes" OrElse cache = "true" OrElse cache = "always" Then
            ' Currently do nothing in this case... so the default is used
        ElseIf cache = "never" Then
            CType(Page, BasePage).SetResponseUncacheable()
        Else
            ' do nothing
        End If
    End Sub

    Protected Friend Sub CheckAccessRequirements()
        CType(Page, BasePage).EnforceAccessRequirements(LoginRequired)
    End Sub

    Protected Friend Sub CheckProtocol()
        CType(Page, BasePage).EnforceAccessProtocol(LoginRequired)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Backed by the Attributes collection rather than a field, so a value set in markup is the one
    ''' passed to both enforcement calls.
    ''' </summary>
    Public Property LoginRequired() As String
        Get
            Return Attributes("LoginRequired")
        End Get
        Set(ByVal Value As String)
            Attributes("LoginRequired") = Value
        End Set
    End Property
#End Region

End Class
End Namespace
