' Shows the value of a data field as the text of a button. The field's column and its value
' container are found through an enclosing IFieldValueComponentContainer, and both are cached. On
' data binding, the caches are cleared and OnLoadData runs. OnLoadData raises a cancellable
' pre-event, lets the container initialize the control, and then raises a post-event; the
' container's handler runs before the public subscribers each time. Values go from a ColumnValue
' to Text through DataFormat (or a column format) and then TextFormat, and back in reverse order.
' Saving is effectively off, because SaveData rejects True.
Imports System.ComponentModel
Imports System.Web.UI

Namespace BaseClasses.Web.UI.WebControls

    <ToolboxData("<{0}:FieldValueButton runat=server></{0}:FieldValueButton>")> _
        <DefaultProperty("Text")> _
    Public Class FieldValueButton
        Inherits Button

        Implements BaseClasses.IFieldValueComponent


        ' ------------------------------------------------------------------------------------
        '
        '   Class BaseClasses.Web.UI.WebControls.FieldValueButton
        '
        '   This class extends the Web style button class by BaseClasses.data loading and
        '   saving functionality.
        '   
        ' ------------------------------------------------------------------------------------


        ' ---------------------------------- Events --------------------------------------

        Public Event PreSetUIData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements BaseClasses.ILoadsData.PreSetUIData
        ''' <summary>
        ''' As with PreSetUIData, each event is raised by its On method right after the container's
        ''' matching handler runs.
        ''' </summary>
        Public Event PostSetUIData(ByVal sender As Object, ByVal e As EventArgs) Implements BaseClasses.ILoadsData.PostSetUIData
        Public Event PreGetUIData(ByVal sender As Object, ByVal e As CancelEventArgs) Implements BaseClasses.ILoadsData.PreGetUIData
        Public Event PostGetUIData(ByVal sender As Object, ByVal e As EventArgs) Implements BaseClasses.ILoadsData.PostGetUIData

        ' ---------------------------------- BaseClasses.data access properties -------------------------------

        Public Property [ReadOnly]() As Boolean
            Get
                ' ReadOnly is the inverse of SaveData. Setting it to False assigns True to
                ' SaveData, which that setter rejects with an exception.
                Return Not [SaveData]
            End Get
            Set(ByVal Value As Boolean)
                [SaveData] = Not Value
            End Set
        End Property

        ''' <summary>
        ''' When this is False, OnLoadData returns at once, so data binding leaves Text unchanged.
        ''' </summary>
        <Category("Behavior"), Bindable(True), DefaultValue("True")> _
            Public Property [LoadData]() As Boolean Implements BaseClasses.IFieldValueComponent.LoadData
            Get
                Return Me._LoadData
            End Get
            Set(ByVal Value As Boolean)
                Me._LoadData = Value
            End Set
        End Property
        Private _LoadData As Boolean = True

        <Category("Behavior"), Bindable(True), DefaultValue("False")> _
             Public Property [SaveData]() As Boolean Implements BaseClasses.IFieldValueComponent.SaveData
            Get
                Return Me._SaveData
            End Get
            Set(ByVal Value As Boolean)
                ' Only False is accepted. Because of that, UpdateData returns early unless
                ' ViewState restored a True value straight into the field.
                If Value = True Then
                    Throw New ArgumentOutOfRangeException("Value", Value, BaseClasses.Resources.RU.GetErrMsg(BaseClasses.Resources.RU.ErrRes.MustBeFalse))
                Else
                    Me._SaveData = Value
                End If
            End Set
        End Property
        Private _SaveData As Boolean = False

        <Category("Behavior"), DefaultValue(""), Bindable(True)> _
            Public Property Field() As String Implements BaseClasses.IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(ByVal Value As String)
                ' Changing the field clears the cached column, so GetField asks the container
                ' again. In VB, Nothing and "" compare as equal here, so switching between them
                ' keeps the cache.
                If _Field <> Value Then
                    _Field = Value
                    Me.Column = Nothing
                End If
            End Set
        End Property
        Private _Field As String

        <Category("Appearance"), DefaultValue(""), Bindable(True)> _
            Public Property DataFormat() As String Implements BaseClasses.IFieldValueComponent.DataFormat
            Get
                Return Me._DataFormat
            End Get
            Set(ByVal Value As String)
                ' Nothing is stored as "", so the Len checks later treat an unset format as empty.
                If IsNothing(Value) Then Value = ""
                Me._DataFormat = Value
            End Set
        End Property
        Private _DataFormat As String = ""

        ''' <summary>
        ''' TextFormat is a String.Format pattern that is applied last. For example, "Total: {0}"
        ''' turns the value text "5" into "Total: 5".
        ''' </summary>
        <Category("Appearance"), DefaultValue(""), Bindable(True)> _
        Public Property [TextFormat]() As String
            Get
                Return _TextFormat
            End Get
            Set(ByVal Value As String)
                _TextFormat = Value
            End Set
        End Property
        Private _TextFormat As String = ""


        ' ---------------------------------- BaseClasses.data reference properties -------------------------------

        Protected Property [Container]() As BaseClasses.IFieldValueComponentContainer
            Get
                ' This holds the cached container. GetContainer fills it, and OnDataBinding clears
                ' it.
                Return Me._Container
            End Get
            Set(ByVal Value As BaseClasses.IFieldValueComponentContainer)
                Me._Container = Value
            End Set
        End Property
        Private _Container As BaseClasses.IFieldValueComponentContainer

        Protected Property [Column]() As BaseClasses.Data.BaseColumn
            Get
                ' This holds the cached column. GetField fills it, and the Field setter and
                ' OnDataBinding clear it.
                Return Me._Column
            End Get
            Set(ByVal Value As BaseClasses.Data.BaseColumn)
                Me._Column = Value
            End Set
        End Property
        Private _Column As BaseClasses.Data.BaseColumn

        ' ----------------------- Event Firing Methods

        Protected Overridable Sub OnPreSetUIData(ByVal e As CancelEventArgs)
            ' The container's handler gets the same CancelEventArgs before the public subscribers
            ' do, so either one can set Cancel, and OnLoadData checks it afterwards.
            Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
            If Not IsNothing(fieldContainer) Then
                fieldContainer.PreSetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PreSetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)
            Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
            If Not IsNothing(fieldContainer) Then
                fieldContainer.PostSetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PostSetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPreGetUIData(ByVal e As CancelEventArgs)
            Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
            If Not IsNothing(fieldContainer) Then
                fieldContainer.PreGetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PreGetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)
            Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
            If Not IsNothing(fieldContainer) Then
                fieldContainer.PostGetUIDataEventHandler(Me, e)
            End If
            RaiseEvent PostGetUIData(Me, e)
        End Sub

        ' -------------- Methods from IFieldValueComponent interface

        Public Sub OnLoadData()
            ' This is the load sequence: the pre-event, which can cancel; then container
            ' initialization; then the post-event. Skipping it when LoadData is False means no
            ' events are raised at all.
            If [LoadData] = False Then
                Return
            End If
            Dim cancel As New CancelEventArgs
            Me.OnPreSetUIData(cancel)
            If cancel.Cancel Then
                Return
            End If
            Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
            If Not IsNothing(fieldContainer) Then
                fieldContainer.InitializeFieldControl(Me)
            End If
            Me.OnPostSetUIData(EventArgs.Empty)
        End Sub

        Public Sub UpdateData() Implements BaseClasses.IFieldValueComponent.UpdateData
            ' This mirrors OnLoadData on the save side, using the Get events, and it is gated by
            ' SaveData.
            If [SaveData] = False Then
                Return
            End If
            Dim cancel As New CancelEventArgs
            Me.OnPreGetUIData(cancel)
            If cancel.Cancel Then
                Return
            End If
            Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
            If Not IsNothing(fieldContainer) Then
                fieldContainer.UpdateData(Me)
            End If
            Me.OnPostGetUIData(EventArgs.Empty)
        End Sub

        Public Function GetContainer() As BaseClasses.IFieldValueComponentContainer Implements BaseClasses.IFieldValueComponent.GetContainer
            ' The lookup runs only while the cache is empty. If no container is found, the lookup
            ' is repeated on the next call.
            If IsNothing(Me.Container) Then
                Me.Container = BaseClasses.Utils.MiscUtils.GetFieldValueComponentContainer(Me)
            End If
            Return Me.Container
        End Function

        Public Overridable ReadOnly Property [BindingHierarchyParent]() As System.Web.UI.Control Implements BaseClasses.IFieldValueComponent.BindingHierarchyParent
            Get
                ' A container that is not a Control makes CType throw. A Nothing container is
                ' returned as Nothing.
                Return CType(Me.GetContainer, System.Web.UI.Control)
            End Get
        End Property

        Public Function GetField() As BaseClasses.Data.BaseColumn Implements BaseClasses.IFieldValueComponent.GetField
            ' The column is asked for once and then reused until Field changes or data binding
            ' resets it. With no container, this returns Nothing.
            If IsNothing(Me.Column) Then
                Dim fieldContainer As BaseClasses.IFieldValueComponentContainer = Me.GetContainer
                If Not IsNothing(fieldContainer) Then
                    Me.Column = fieldContainer.GetField(Me)
                End If
            End If
            Return Me.Column
        End Function

        ' The following two methods encapsulate the Text property so that
        ' it is not being used directly 

        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
        Public Function GetValue() As String Implements BaseClasses.IFieldValueComponent.GetValue
            ' When a TextFormat is set, the format is removed from Text first. Any result other
            ' than exactly one extracted value throws.
            If Len(Me.TextFormat) > 0 AndAlso Len(Me.Text) > 0 Then
                Dim values() As Object = BaseClasses.Utils.StringUtils.Unformat(Me.TextFormat, Me.Text)
                If values.Length <> 1 Then
                    Throw New Exception(BaseClasses.Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
                End If
                Return CType(values(0), String)
            Else
                Return Me.Text
            End If
        End Function

        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(ByVal value As String) Implements BaseClasses.IFieldValueComponent.SetValue
            ' FormatValue may normalize the raw string through the column before TextFormat is
            ' applied.
            value = Me.FormatValue(value)
            If Len(Me.TextFormat) > 0 AndAlso Len(value) > 0 Then
                Me.Text = String.Format(Me.TextFormat, value)
            Else
                Me.Text = value
            End If
        End Sub

        Public Function GetFieldValue() As BaseClasses.Data.ColumnValue Implements BaseClasses.IFieldValueComponent.GetFieldValue
            Try
                Dim val As BaseClasses.Data.ColumnValue
                Dim unformattedText As String

                ' The steps run in reverse of SetFieldValue: TextFormat is removed first, then the
                ' rest is parsed with the column.
                If Len(Me.TextFormat) > 0 AndAlso Len(Me.Text) > 0 Then
                    Dim values() As Object = BaseClasses.Utils.StringUtils.Unformat(Me.TextFormat, Me.Text)
                    If values.Length = 1 Then
                        unformattedText = CType(values(0), String)
                    Else
                        Throw New Exception(BaseClasses.Resources.RU.GetErrMsg_InvalidValueForFormattedFvc(Me.Text, Me.TextFormat))
                    End If
                Else
                    unformattedText = Me.Text
                End If

                Dim fieldColumn As BaseClasses.Data.BaseColumn = Me.GetField
                ' The format is chosen in a fixed order: a non-empty DataFormat first, then the
                ' column's DisplayFormat when SaveData is set, otherwise ToDisplayStringFormat.
                If Not Me.DataFormat Is Nothing AndAlso Len(Me.DataFormat) > 0 Then
                    val = fieldColumn.ParseValue(unformattedText, Me.DataFormat)
                ElseIf Me.SaveData Then
                    val = fieldColumn.ParseValue(unformattedText, fieldColumn.DisplayFormat)
                Else
                    val = fieldColumn.ParseValue(unformattedText, fieldColumn.ToDisplayStringFormat)
                End If

                Return val
            Catch e As Exception
                ' Any failure returns Nothing instead of throwing. That includes an unparsable
                ' Text, a TextFormat mismatch, or a field that resolves to no column.
                Return Nothing
            End Try
        End Function

        Public Sub SetFieldValue(ByVal value As BaseClasses.Data.ColumnValue) Implements BaseClasses.IFieldValueComponent.SetFieldValue
            If IsNothing(value) Then
                Throw New ArgumentNullException("value")
            End If
            Dim fieldColumn As BaseClasses.Data.BaseColumn = Me.GetField
            Dim valueStr As String
            ' Without a column, the value's own ToString is used. The format choices below follow
            ' the same order as in GetFieldValue.
            If fieldColumn Is Nothing Then
                valueStr = value.ToString
            ElseIf Not Me.DataFormat Is Nothing AndAlso Len(Me.DataFormat) > 0 Then
                valueStr = fieldColumn.FormatValue(value, Me.DataFormat)
            ElseIf Me.SaveData Then
                valueStr = fieldColumn.FormatValue(value, fieldColumn.DisplayFormat)
            Else
                valueStr = fieldColumn.ToDisplayString(value)
            End If

            ' TextFormat is skipped for an empty string, so Text stays empty and Render outputs
            ' nothing.
            If Len(Me.TextFormat) > 0 AndAlso Len(valueStr) > 0 Then
                valueStr = String.Format(Me.TextFormat, valueStr)
            End If

            Me.Text = valueStr
        End Sub

        Protected Overridable Function FormatValue(ByVal value As String) As String
            If Me.SaveData = False Then
                Dim fieldColumn As BaseClasses.Data.BaseColumn = Me.GetField
                If Not IsNothing(fieldColumn) Then
                    ' When SaveData is False and a column exists, the string is parsed and then
                    ' formatted for display. This makes stored and displayed forms look alike.
                    Return fieldColumn.ToDisplayString(fieldColumn.ParseValue(value))
                Else
                    Return value
                End If
            Else
                Return value
            End If
        End Function


        ' ------------------------------------ Overridden Methods for UI Control -------------------------------

        ' Reset the cached container and column, then load the data
        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            ' Both caches are cleared before binding, because the naming hierarchy may have
            ' changed since the last request, and the container and column must be looked up
            ' again.
            Me.Container = Nothing
            Me.Column = Nothing
            MyBase.OnDataBinding(e)
            Me.OnLoadData()
        End Sub

        ' Do not render if there is no text
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' An empty Text renders nothing, including no button markup.
            If Len(Me.Text) < 1 Then
                Return
            End If
            MyBase.Render(writer)
        End Sub

        '--------------------------------------------
        '        VIEW STATE MANAGEMENT
        '--------------------------------------------

        ' Let the base control load its state
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base call must come first, because it restores the ViewState read below. The
            ' defaults match the field initializers.
            MyBase.LoadViewState(savedState)
            Me._Field = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
            Me._DataFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "DataFormat", "")
            Me._LoadData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "LoadData", True)
            Me._SaveData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "SaveData", False)
            Me._TextFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "TextFormat", "")
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The properties are written into ViewState before the base call, so that they are
            ' included in the state it returns. The keys must match those in LoadViewState.
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Field", Me._Field, CType(Nothing, String))
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "DataFormat", Me._DataFormat, "")
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "LoadData", Me._LoadData, True)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "SaveData", Me._SaveData, False)
            BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "TextFormat", Me._TextFormat, "")

            Return MyBase.SaveViewState()
        End Function

    End Class


End Namespace
