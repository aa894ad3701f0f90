' Declares paging, filtering and post-back redirect contracts for controls. IPageable pairs a
' cancellable CancelEventArgs event with a plain after-event for both page size and page index
' changes. IFilterComponent applies a filter to an IFilterable, which hands out a DataReader.
Imports System.ComponentModel

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Web.UI

Namespace GalvaVik.Base

#Region "IPageable/IFilterable/IPostBackRedirect Interfaces"
  ''' <summary>
  '''   An interface that allows customized paging
  ''' </summary>
  Public Interface IPageable
    Event PageSizeChanging(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event PageSizeChanged(ByVal source As Object, ByVal args As EventArgs)
    Event PageIndexChanging(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event PageIndexChanged(ByVal source As Object, ByVal args As EventArgs)

    Property PageSize() As Integer
    Property CurrentPageIndex() As Integer
    ReadOnly Property PageCount() As Integer
    ReadOnly Property TotalItemCount() As Integer

  End Interface

  Public Interface IFilterable
    Event DataReaderCreated(ByVal source As Object, ByVal args As EventArgs)
    Event DataReaderChanged(ByVal source As Object, ByVal args As EventArgs)

    Function GetDataReader() As DataReader
  End Interface

  Public Interface IFilterComponent
    Sub Filter(ByVal fvc As IFilterable, ByVal args As GalvaVikEventArgs)
  End Interface

  Public Interface IPostBackRedirectEventProducer
    ''' <summary>
    ''' url and bCancelRedirect are ByRef, so handlers can change the target or cancel the redirect
    ''' and the raiser sees the result.
    ''' </summary>
    Event GalvaVikPostBackRedirectEvent(ByVal source As BasePage, ByRef url As String)
    Event GalvaVikPrePostBackRedirectEvent(ByVal source As BasePage, ByRef bCancelRedirect As Boolean)
  End Interface
#End Region

End Namespace
