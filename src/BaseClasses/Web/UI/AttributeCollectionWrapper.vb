Namespace BaseClasses.Web.UI

  ''' <summary>
  ''' Wraps a control's Attributes collection; each control hands it out as its HtmlAttributes
  ''' property.
  ''' </summary>
  Public Class AttributeCollectionWrapper

    Private _Attributes As System.Web.UI.AttributeCollection

    Public Sub New(ByVal attrs As System.Web.UI.AttributeCollection)
      _Attributes = attrs
    End Sub

    Default Public Property Item(ByVal key As String) As String
      Get
        Return _Attributes(key)
      End Get
      Set(ByVal value As String)
        _Attributes(key) = value
      End Set
    End Property

  End Class

End Namespace
