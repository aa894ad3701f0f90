Imports System.Web
Imports System.Web.UI
Namespace BaseClasses

#Region "IMenuComponent interface"
  ''' <summary>
  ''' Implemented by items whose highlighting a menu sets through one string.
  ''' </summary>
  Public Interface IMenuComponent
    ' Property to control by the SimpleMenu
    Property HiliteSettings() As String
  End Interface
#End Region

End Namespace
