' Declares two events around a BasePage post-back redirect: a ByRef cancel flag first, then a
' ByRef url handlers may rewrite.
Imports System.Web.UI
Imports BaseClasses.Web.UI

Namespace BaseClasses
  Public Interface IPostBackRedirectEventProducer

    Event PrePostBackRedirectEvent( _
    ByVal source As BasePage, ByRef bCancelRedirect As Boolean)

    Event PostBackRedirectEvent( _
    ByVal source As BasePage, ByRef url As String)

  End Interface

End Namespace
