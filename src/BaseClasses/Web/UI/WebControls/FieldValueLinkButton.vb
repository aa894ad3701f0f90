Imports System.ComponentModel

Imports BaseClasses.Data
Imports BaseClasses.Resources
Imports BaseClasses.Utils
Imports BaseClasses.Web.UI.ViewState

Namespace BaseClasses.Web.UI.WebControls

    ''' <summary>
    ''' Represents a LinkButton control that displays a field value.
    ''' </summary>
    ''' <remarks>
    ''' <para>The control itself is a standard ASP.NET LinkButton control. The FieldValueLinkButton adds a few properties geared toward working within the database. By default, these properties have no effect and allow the programmer to work totally outside the database. However, by setting LoadData and SaveData, this increases the level of automation of this control.</para> 
    ''' <para>LinkButtons are a rarely used but useful control in web projects.
    ''' They appear as text, but have
    ''' behavior like a button. FieldValueLinkButton adds some properties for 
    ''' automatic data handling.</para></remarks>
    <System.Web.UI.ToolboxData("<{0}:FieldValueLinkButton runat=server></{0}:FieldValueLinkButton>"), DefaultProperty("Text")> _
    Public Class FieldValueLinkButton
        Inherits LinkButton
        Implements IFieldValueComponent


        ''' <summary>
        ''' ReadOnly is the inverse of SaveData. Setting it to False assigns SaveData = True, which
        ''' the SaveData setter rejects with ArgumentOutOfRangeException.
        ''' </summary>
        Public Shadows Property [ReadOnly]() As Boolean
            Get
                Return Not Me.SaveData
            End Get

            Set(ByVal Value As Boolean)
                Me.SaveData = Not Value
            End Set
        End Property

        ''' This event is fired before the UI of the control has been re-synchronized 
        ''' with the Record.
        Public Event PreSetUIData As ILoadsData.PreSetUIDataEventHandler Implements ILoadsData.PreSetUIData

        ''' This event is fired after the UI of the control has been re-synchronized 
        ''' with the Record.
        Public Event PostSetUIData As ILoadsData.PostSetUIDataEventHandler Implements ILoadsData.PostSetUIData

        ''' This event is fired before the UI of the control has been updated into the database.
        Public Event PreGetUIData As ILoadsData.PreGetUIDataEventHandler Implements ILoadsData.PreGetUIData

        ''' This event is fired after the UI of the control has been updated into the database.
        Public Event PostGetUIData As ILoadsData.PostGetUIDataEventHandler Implements ILoadsData.PostGetUIData


        ''' <summary>
        ''' The container's handler runs before the control's own PreSetUIData subscribers, and both
        ''' share e. Either can set Cancel; OnLoadData then skips InitializeFieldControl and
        ''' PostSetUIData.
        ''' </summary>
        Protected Overridable Sub OnPreSetUIData(ByVal e As CancelEventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
            If Not (IsNothing(fieldContainer)) Then fieldContainer.PreSetUIDataEventHandler(Me, e)
            RaiseEvent PreSetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
            If Not (IsNothing(fieldContainer)) Then fieldContainer.PostSetUIDataEventHandler(Me, e)
            RaiseEvent PostSetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPreGetUIData(ByVal e As CancelEventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
            If Not (IsNothing(fieldContainer)) Then fieldContainer.PreGetUIDataEventHandler(Me, e)
            RaiseEvent PreGetUIData(Me, e)
        End Sub

        Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)
            Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
            If Not (IsNothing(fieldContainer)) Then fieldContainer.PostGetUIDataEventHandler(Me, e)
            RaiseEvent PostGetUIData(Me, e)
        End Sub

        ''' <summary>
        ''' Does nothing when LoadData is False. The container fills the control only if one is
        ''' found, but PostSetUIData is raised either way unless cancelled.
        ''' </summary>
        Public Sub OnLoadData()

            If Me.LoadData Then
                ' Set up the cancel event
                Dim e As CancelEventArgs = New CancelEventArgs()

                ' Raise the PreSetUIData event
                Me.OnPreSetUIData(e)

                ' If the event got canceled, don't execute the default event handler 
                If Not (e.Cancel) Then

                    ' Load from the default dataset
                    Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
                    If Not (IsNothing(fieldContainer)) Then
                        fieldContainer.InitializeFieldControl(Me)
                    End If

                    ' Raise the PostSetUIData event
                    Me.OnPostSetUIData(EventArgs.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs only when SaveData is True. A cancelled PreGetUIData skips both the container
        ''' update and PostGetUIData.
        ''' </summary>
        Public Sub UpdateData() Implements IDataUpdater.UpdateData
            If Me.SaveData Then
                ' Set up the cancel event
                Dim e As CancelEventArgs = New CancelEventArgs()

                ' Raise the PreGetUIData event
                Me.OnPreGetUIData(e)

                ' If the event got canceled, don't execute the default event handler 
                If Not (e.Cancel) Then

                    ' Update from the default dataset
                    Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
                    If Not (IsNothing(fieldContainer)) Then
                        fieldContainer.UpdateData(Me)
                    End If

                    ' Raise the PostGetUIData event
                    Me.OnPostGetUIData(EventArgs.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Look up the hierarchy to locate and return the control that implements IFieldValueComponentContainer.
        ''' </summary>
        Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
            ' The container lookup is cached after the first success. If none is found, the lookup
            ' is retried on the next call.
            If IsNothing(Container) Then
                Container = MiscUtils.GetFieldValueComponentContainer(Me)
            End If

            Return Container

        End Function

        Public Overridable ReadOnly Property BindingHierarchyParent() As System.Web.UI.Control Implements IDataBoundComponent.BindingHierarchyParent
            Get
                ' Returns Nothing when there is no container. A container that is not a Control
                ' causes CType to raise InvalidCastException.
                Return CType(Me.GetContainer(), System.Web.UI.Control)
            End Get
        End Property

        ''' <summary>
        ''' Returns the field object associated with this FieldValueLinkButton.
        ''' </summary>
        Public Function GetField() As BaseColumn Implements IFieldSource.GetField
            ' The field is cached per control. Field's setter and OnDataBinding clear it so a
            ' changed Field or moved control is looked up again.
            If IsNothing(Column) Then
                Dim fieldContainer As IFieldValueComponentContainer = Me.GetContainer()
                If Not (IsNothing(fieldContainer)) Then
                    Column = fieldContainer.GetField(Me)
                End If
            End If

            Return Column
        End Function

        '''
        '''This method is obsolete. Use the GetFieldValue method instead.
        '''
        <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.")> _
        Public Function GetValue() As String Implements IFieldValueComponent.GetValue
            If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then
                Dim parms As Object() = StringUtils.Unformat(TextFormat, Text)

                ' Unformatting must give exactly one part; any other count raises an exception
                ' here, unlike GetFieldValue, which returns Nothing.
                If parms.Length = 1 Then
                    Return CType(parms(0), String)
                Else
                    ' Otherwise, the value entered isn't properly formatted
                    Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                End If
            Else
                Return Text
            End If
        End Function

        '''
        '''This method is obsolete.  Use the SetFieldValue method instead.
        '''        
        <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.")> _
        Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue
            ' The value is normalized through FormatValue before TextFormat is applied. An empty
            ' result leaves Text empty.
            value = Me.FormatValue(value)
            If Len(TextFormat) > 0 AndAlso Len(value) > 0 Then
                Text = String.Format(TextFormat, value)
            Else
                Text = value
            End If
        End Sub

        ''' <summary>
        ''' Retrieves the field value for this FieldValueLinkButton.
        ''' </summary>
        ''' <remarks>
        ''' The field value is retrieved from the Text property of this FieldValueLinkButton, using the field's DisplayFormat field.
        ''' </remarks>
        Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue

            ' Every failure returns Nothing instead of throwing. This covers text that does not
            ' match TextFormat, a parse error, and a missing field (GetField returning Nothing).
            Try
                Dim str As String
                ' Len treats Nothing as 0, so a Nothing or empty TextFormat skips unformatting.
                ' With TextFormat "Order {0}" and Text "Order 42", Unformat must yield exactly one
                ' part, "42". Any other count is treated as invalid.
                If Len(TextFormat) > 0 AndAlso Len(Text) > 0 Then
                    Dim parms As Object() = StringUtils.Unformat(TextFormat, Text)

                    If parms.Length = 1 Then
                        str = CType(parms(0), String)
                    Else
                        ' Otherwise, the value entered isn't properly formatted
                        Throw New Exception(RU.GetErrMsg_InvalidValueForFormattedFvc(Text, TextFormat))
                    End If
                Else
                    str = Text
                End If

                Dim fieldColumn As BaseColumn = GetField()

                ' The parse format follows the same precedence SetFieldValue uses when formatting:
                ' DataFormat, then DisplayFormat when saving, else the display string format. Keep
                ' the two in step so a value survives the round trip.
                If Len(DataFormat) > 0 Then
                    Return fieldColumn.ParseValue(str, DataFormat)
                ElseIf SaveData Then
                    Return fieldColumn.ParseValue(str, fieldColumn.DisplayFormat)
                Else
                    Return fieldColumn.ParseValue(str, fieldColumn.ToDisplayStringFormat)
                End If

            Catch ex As Exception
                ' Although an exception will occur if the text is invalid, this control should return null value
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Sets the field value for this FieldValueLinkButton.
        ''' </summary>
        ''' <param name="value">The field value object to display in this FieldValueLinkButton.
        ''' </param>
        ''' <exception cref="System.Exception">Raised when there is an error formating the value into a string.</exception>
        Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue
            ' A Nothing value is rejected outright rather than shown as empty text.
            If IsNothing(value) Then
                Throw New ArgumentNullException("value")
            End If

            Dim fieldColumn As BaseColumn = GetField()
            Dim str As String

            ' With no field available, the value's own ToString is shown and DataFormat is
            ' ignored.
            If IsNothing(fieldColumn) Then
                str = value.ToString()
            ElseIf Len(DataFormat) > 0 Then
                str = fieldColumn.FormatValue(value, DataFormat)
            ElseIf SaveData Then
                str = fieldColumn.FormatValue(value, fieldColumn.DisplayFormat)
            Else
                str = fieldColumn.ToDisplayString(value)
            End If

            ' TextFormat wraps only non-empty text. An empty value leaves Text empty, so Render
            ' outputs nothing instead of a bare "Order ".
            If Len(TextFormat) > 0 AndAlso Len(str) > 0 Then
                str = String.Format(TextFormat, str)
            End If

            Text = str
        End Sub

        ''' <summary>
        ''' When not saving values, the value returned is parsed and then formatted according to the field's DisplayFormat
        ''' </summary>
        Protected Overridable Function FormatValue(ByVal value As String) As String
            ' When not saving, the string is parsed and re-rendered through the field so it shows
            ' in the field's display form. With no field it passes through unchanged.
            If Not Me.SaveData Then
                Dim fieldColumn As BaseColumn = GetField()
                If Not (IsNothing(fieldColumn)) Then
                    Return fieldColumn.ToDisplayString(fieldColumn.ParseValue(value))
                End If
            End If

            Return value
        End Function

        '''
        '''Re-load the UI when DataBind is called
        '''
        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)
            ' Both caches are cleared before loading so binding resolves against the current
            ' hierarchy and Field.
            Container = Nothing
            Column = Nothing

            ' The base call comes first so DataBinding subscribers run before the control reloads
            ' its text.
            MyBase.OnDataBinding(e)
            OnLoadData()
        End Sub

        '''
        '''A control without child controls and without Text is not rendered, because it would take up space 
        '''and it doesn't make sense to display the control anyway. 
        '''
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' A control with no children and no Text renders no markup at all.
            If Not HasControls() _
                AndAlso Len(Text) < 1 _
                Then
                Exit Sub
            End If
            MyBase.Render(writer)
        End Sub

        '''
        '''Load and save the view state
        '''
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The base must load first so ViewState holds the saved items before they are read.
            MyBase.LoadViewState(savedState)

            ' These defaults must match the field initializers and the defaults passed to
            ' SaveItem. Otherwise a value equal to one default would come back as the other after
            ' a postback.
            _Field = ViewStateUtils.GetString(ViewState, "Field", Nothing)
            _DataFormat = ViewStateUtils.GetString(ViewState, "DataFormat", "")
            _LoadData = ViewStateUtils.GetBoolean(ViewState, "LoadData", True)
            _SaveData = ViewStateUtils.GetBoolean(ViewState, "SaveData", False)
            _TextFormat = ViewStateUtils.GetString(ViewState, "TextFormat", "")
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The items are written before the base call so they are part of the state it returns.
            ViewStateUtils.SaveItem(ViewState, "Field", _Field, CType(Nothing, String))
            ViewStateUtils.SaveItem(ViewState, "DataFormat", _DataFormat, "")
            ViewStateUtils.SaveItem(ViewState, "LoadData", _LoadData, True)
            ViewStateUtils.SaveItem(ViewState, "SaveData", _SaveData, False)
            ViewStateUtils.SaveItem(ViewState, "TextFormat", _TextFormat, "")

            Return MyBase.SaveViewState()
        End Function


        Private _LoadData As Boolean = True

        <Category("Behavior"), _
        DefaultValue("True"), _
        Bindable(True)> _
        Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
            Get
                Return _LoadData
            End Get

            Set(ByVal Value As Boolean)
                _LoadData = Value
            End Set
        End Property

        Private _SaveData As Boolean = False

        <DefaultValue("False"), _
            Bindable(True), _
            Category("Behavior")> _
            Public Shadows Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
            Get
                Return _SaveData
            End Get

            Set(ByVal Value As Boolean)
                ' Only False is accepted here. LoadViewState writes _SaveData directly and does
                ' not pass through this check.
                If Value Then
                    Throw New ArgumentOutOfRangeException("Value", Value, RU.GetErrMsg(RU.ErrRes.MustBeFalse))
                End If
                _SaveData = Value
            End Set
        End Property

        Private _Field As String

        ''' <summary>
        ''' The column that this control maps to. 
        ''' </summary>
        <Category("Behavior"), _
        DefaultValue(""), _
        Bindable(True)> _
        Public Property Field() As String Implements IFieldValueComponent.Field
            Get
                Return _Field
            End Get
            Set(ByVal value As String)
                ' Column is reset only on an actual change, so reassigning the same name keeps the
                ' cached field.
                If _Field <> value Then
                    _Field = value
                    Column = Nothing
                End If
            End Set
        End Property

        Private _DataFormat As String = ""

        <Bindable(True), _
        Category("Appearance"), _
        DefaultValue("")> _
        Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
            Get
                Return _DataFormat
            End Get

            Set(ByVal Value As String)
                ' Nothing is stored as "" so Len checks and format precedence treat both alike.
                If IsNothing(Value) Then
                    Value = ""
                End If
                _DataFormat = Value
            End Set
        End Property

        Private _TextFormat As String = ""

        ''' <summary>
        ''' When this property is non-NULL, this format is used to convert the Text value to the field's value.
        ''' </summary>
        <DefaultValue(""), _
            Category("Appearance"), _
            Bindable(True)> _
            Public Property TextFormat() As String
            Get
                Return _TextFormat
            End Get

            Set(ByVal Value As String)
                ' No normalization is done here. Nothing behaves like "" because every use goes
                ' through Len.
                _TextFormat = Value
            End Set
        End Property

        Private _Container As IFieldValueComponentContainer

        ''' The control container for this widget. A widget is generally a composite control, 
        ''' and the container for it implements the IFieldValueComponentContainer interface.
        Protected Property Container() As IFieldValueComponentContainer
            Get
                Return _Container
            End Get

            Set(ByVal Value As IFieldValueComponentContainer)
                _Container = Value
            End Set
        End Property


        Private _Column As BaseColumn

        ''' The field on the database that this control is meant to work with
        Protected Property Column() As BaseColumn
            Get
                Return _Column
            End Get

            Set(ByVal Value As BaseColumn)
                _Column = Value
            End Set
        End Property

    End Class

End Namespace
