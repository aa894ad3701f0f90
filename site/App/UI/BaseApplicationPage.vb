Imports System.Web.UI
Imports BaseClasses
Imports BaseClasses.Utils

Namespace BackEndExample.UI

    ''' <summary>
    ''' The base of the example pages; GenericPage binds the controls to their data on the first
    ''' request. A postback runs in one database transaction: it is
    ''' committed when an event (a button, a pager, a sort) has run and a transactional control
    ''' of the page asks for it, before the page follows the event's redirect; whatever is left
    ''' uncommitted is rolled back when the request ends.
    ''' </summary>
    Public Class BaseApplicationPage
        Inherits BaseClasses.Web.UI.GenericPage

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            If IsPostBack Then DbUtils.StartTransaction()
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub RedirectAfterEvent(ByVal args As ApplicationEventArgs)
            If IsPostBack AndAlso ShouldCommit() Then
                Me.CommitTransaction(args.EventSource)
            End If
            MyBase.RedirectAfterEvent(args)
        End Sub

        Private Function ShouldCommit() As Boolean
            Dim list As New ArrayList
            MiscUtils.GetTransactionEventsControls(Me, list)
            For Each c As ITransactionalComponent In list
                If c.ShouldCommit() Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub OnUnload(ByVal e As EventArgs)
            Try
                ' Release refuses a transaction whose database work is still open: roll it back first.
                DbUtils.RollBackTransaction()
                DbUtils.EndTransaction()
            Finally
                MyBase.OnUnload(e)
            End Try
        End Sub

    End Class

    ''' <summary>ShowProductsTable.aspx: the Products table with paging, sorting, filters and export.</summary>
    Public Class ShowProductsTablePage
        Inherits BaseApplicationPage
    End Class

    ''' <summary>
    ''' EditProducts.aspx: one Products row to show, edit or delete (EditProducts.aspx?ProductID=n),
    ''' or a new one to insert (EditProducts.aspx).
    ''' </summary>
    Public Class EditProductsPage
        Inherits BaseApplicationPage

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            If String.IsNullOrEmpty(Request.QueryString("ProductID")) Then
                Dim rc As BaseClasses.Web.UI.WebControls.RecordControl =
                    CType(FindControlRecursively("ProductRecord"), BaseClasses.Web.UI.WebControls.RecordControl)
                rc.UrlParam = Nothing
                rc.VirtualId = "NewProduct"
            End If
        End Sub
    End Class

End Namespace
