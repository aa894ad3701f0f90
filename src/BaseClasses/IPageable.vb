Imports System.ComponentModel

Namespace BaseClasses
  '''	 Represents a component that materializes data in displayable pages
  Public Interface IPageable

    ''' <summary>
    ''' The number of items on a page
    ''' </summary>
    Property PageSize() As Integer
    ''' <summary>
    ''' The current page index (zero based)
    ''' </summary>
    Property CurrentPageIndex() As Integer
    ''' <summary>
    ''' The total number pages
    ''' </summary>
    ReadOnly Property PageCount() As Integer
    ''' <summary>
    ''' The total number of items across all pages
    ''' </summary>
    ReadOnly Property TotalItemCount() As Integer

    ''' <summary>
    ''' The Pre events take CancelEventArgs so a handler can stop the change; the Post events follow
    ''' a change that went ahead. CurrentPageIndex runs from 0 to PageCount - 1.
    ''' </summary>
    Event PreChangePageIndex(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event PostChangePageIndex(ByVal source As Object, ByVal args As EventArgs)
    Event PreChangePageSize(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event PostChangePageSize(ByVal source As Object, ByVal args As EventArgs)

  End Interface

End Namespace
