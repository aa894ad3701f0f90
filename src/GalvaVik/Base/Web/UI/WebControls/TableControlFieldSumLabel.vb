' Shows the formatted sum of one column of the table component that encloses this label. On each
' data binding it finds that component once and caches it, takes the component's data reader and
' picks a row window from the paging settings. It then asks the reader for the column's sum and
' displays the result. The column is found by the Field name in the component's table definition,
' and the total is formatted by that column. The four options are written to view state and read
' back from it, so they survive postbacks.
Imports System
Imports System.ComponentModel
Imports System.Web.UI

Imports GalvaVik.Base
Imports GalvaVik.Base.Utils
Imports GalvaVik.Base.Data

Namespace GalvaVik.Base.Web.UI.WebControls

<DefaultProperty("Field")> _
<ToolboxData("<{0}:TableControlFieldSumLabel runat=server></{0}:TableControlFieldSumLabel>")> _
Public Class TableControlFieldSumLabel
    Inherits Label

    ''' <summary>
    ''' When true, any exception raised while summing leaves the text empty instead of being
    ''' rethrown.
    ''' </summary>
    Private _SuppressErrors As Boolean = True
    <Description("Allows the control to silently ignore many initialization and binding errors.")> _
    <Category("Behavior")> _
    <DefaultValue(True)> _
    Public Property SuppressErrors() As Boolean
        Get
            Return _SuppressErrors
        End Get
        Set(ByVal Value As Boolean)
            _SuppressErrors = Value
        End Set
    End Property

    Private _AllowPaging As Boolean = True
    <Description("Specifies whether the control should allow Paging.")> _
    <Category("Behavior")> _
    <DefaultValue(True)> _
    Public Property AllowPaging() As Boolean
        Get
            Return _AllowPaging
        End Get
        Set(ByVal Value As Boolean)
            _AllowPaging = Value
        End Set
    End Property

    Private _AllowFiltering As Boolean = True
    <Description("Specifies whether the control should allow Filtering.")> _
    <Category("Behavior")> _
    <DefaultValue(True)> _
    Public Property AllowFiltering() As Boolean
        Get
            Return _AllowFiltering
        End Get
        Set(ByVal Value As Boolean)
            _AllowFiltering = Value
        End Set
    End Property

    Private _Field As String
    <DefaultValue("")> _
    <Category("Behavior")> _
    <Description("Specifies the Column that should be summed.")> _
    <Bindable(True)> _
    Public Property Field() As String
        Get
            Return _Field
        End Get
        Set(ByVal Value As String)
            _Field = Value
        End Set
    End Property

    Private Sub LoadDataFromDataReader()
        Try
            Dim container As ITableComponent = GetContainer()
            Dim reader As DataReader = container.GetDataReader()
            ' With filtering off, the sum is read from a clone whose filter is disabled, not from
            ' the component's reader itself.
            If Not AllowFiltering Then
                reader = CType(reader.Clone(), DataReader)
                reader.GetFilter.Enabled = False
            End If

            Dim startRowIndex As Integer
            Dim maxNumberOfRows As Integer

            ' Paging applies only when it is enabled and the component implements IPageable. In
            ' that case the current page index and page size set the window. A page size below
            ' MIN_BATCH_SIZE is replaced by MAX_BATCH_SIZE.
            If AllowPaging AndAlso TypeOf container Is IPageable Then
                startRowIndex = CType(container, IPageable).CurrentPageIndex
                maxNumberOfRows = CType(container, IPageable).PageSize
                If maxNumberOfRows < TableAccess.MIN_BATCH_SIZE Then
                    maxNumberOfRows = TableAccess.MAX_BATCH_SIZE
                End If
            Else
                startRowIndex = TableAccess.MIN_PAGE_NUMBER
                maxNumberOfRows = TableAccess.MAX_BATCH_SIZE
            End If

            Dim columnName As String = Field
            ' The component is also cast to ITableSource, and GetByAnyName resolves Field against
            ' its column list.
            Dim column As BaseColumn = CType(container, ITableSource).GetTable().TableDefinition.ColumnList.GetByAnyName(columnName)
            Dim cnt As Integer
            Dim result As String
            ' GetSum fills cnt by reference. A negative count yields empty text instead of a
            ' total.
            Dim total As Decimal = reader.GetSum(column, startRowIndex, maxNumberOfRows, cnt)
            If cnt >= 0 Then
                ' The decimal is parsed and formatted by the column, so the total looks like the
                ' column's own values.
                result = column.FormatValue(column.ParseValue(CStr(total)))
            Else
                result = ""
            End If
            Me.Text = result
        Catch ex As System.Exception
            If SuppressErrors Then
                Me.Text = ""
            Else
                Throw ex
            End If
        End Try
    End Sub

    Private _Container As ITableComponent
    ''' <summary>
    ''' The lookup result is cached in _Container, so later calls reuse it once it is not Nothing.
    ''' </summary>
    Public Function GetContainer() As ITableComponent
        If IsNothing(_Container) Then
            _Container = MiscUtils.GetTableComponent(Me.Parent, True)
        End If
        Return _Container
    End Function


    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        MyBase.OnDataBinding(e)
        ' The sum is recomputed on every DataBind, after the base handling.
        LoadDataFromDataReader()
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)

        ' Keys match SaveViewState. The fields are restored after the base state has loaded
        ' ViewState.
        _AllowFiltering = CBool(ViewState("AllowFiltering"))
        _AllowPaging = CBool(ViewState("AllowPaging"))
        _SuppressErrors = CBool(ViewState("SuppressErrors"))
        _Field = CStr(ViewState("Field"))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' The fields go into ViewState before the base call so they are part of the state it
        ' saves.
        ViewState("AllowFiltering") = _AllowFiltering
        ViewState("AllowPaging") = _AllowPaging
        ViewState("SuppressErrors") = _SuppressErrors
        ViewState("Field") = _Field

        Return MyBase.SaveViewState()
    End Function
End Class

End Namespace
