#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Data
Imports BaseClasses.Data.BaseFilter.ComparisonOperator
Imports BaseClasses.Utils
Imports System.Web.UI.HtmlControls

#End Region

Namespace BaseClasses.Web.UI.WebControls
#Region "FieldValueCheckBox class"

''' <summary>
''' Represents a Web server <see cref="T:System.Web.UI.WebControls.CheckBox">CheckBox</see> control that is bound to a database table field.
''' </summary>
''' <remarks>
''' ASP.NET Web Data Form pages contain controls derived from this class.
''' This control interacts with a <b>Web Data Form page</b> template (derived from
''' the <see cref="T:BaseClasses.Web.UI.BasePage">BasePage</see> class) at runtime to dynamically
''' load, populate, and save data from a <i>single</i> field to a data store.
''' </remarks>

<ToolboxData("<{0}:FieldValueCheckBox runat=server></{0}:FieldValueCheckBox>"), DefaultProperty("Text"), ValidationProperty("ValidationValue")> _
Public Class FieldValueCheckBox
Inherits CheckBox
Implements IFieldValueComponent


#Region "Constructor"

''' <summary>
''' Creates a new <see cref="FieldValueCheckBox">FieldValueCheckBox</see> instance.
''' </summary>
''' <remarks></remarks>

Public Sub New()

End Sub

Private Sub RegisterAsPostBackRedirectEventConsumer( _
            ByVal sender As Object, ByVal e As EventArgs) _
    Handles Me.Init
    ' The hosting page must implement IPostBackRedirectEventProducer; on any other page CType
    ' throws InvalidCastException during Init. The handler is never removed, so the subscription
    ' lasts as long as the page.
    AddHandler CType(Me.Page, IPostBackRedirectEventProducer).PrePostBackRedirectEvent, New _
        IPostBackRedirectEventProducer.PrePostBackRedirectEventEventHandler( _
            AddressOf OnPrePostBackRedirectEvent _
        )
End Sub
Public Sub OnPrePostBackRedirectEvent(ByVal source As BaseClasses.Web.UI.BasePage, ByRef bCancelRedirect As Boolean)
    ' bCancelRedirect is ByRef, so setting it to True tells the page to cancel its redirect. Any
    ' visible and enabled instance cancels, and this handler never sets the flag back to False.
    If bCancelRedirect <> True AndAlso Me.Visible AndAlso Me.Enabled Then
        bCancelRedirect = True
    End If
    
End Sub

#End Region

''' <summary>
''' ReadOnly has no storage of its own. It is the inverse of SaveData and is persisted through
''' SaveData's view state entry, and setting it to True does not stop loading.
''' </summary>
Public Property [ReadOnly]() As Boolean
    Get
        Return Not SaveData
    End Get
    Set(ByVal Value As Boolean)
        SaveData = Not Value
    End Set
End Property
#Region "Public Properties"

    ''' <summary>
    ''' Gets or sets a flag indicating whether to bind data from the field specified by the
    ''' <see cref="Field">Field</see> property to the Web control.
    ''' </summary>
    ''' <value>Set to True if the Web control is bound to the field name 
    ''' specified by the <see cref="Field">Field</see> property. Set to 
    ''' False to prevent data binding. The default is True.</value>
    ''' <remarks>
    ''' Use this property to prevent specific Web controls from being populated with data.
    ''' Since the default is True, by default all Web controls are bound with data based on
    ''' the <see cref="Field">Field</see> property setting.
    ''' </remarks>

    <Bindable(True), Category("Behavior"), DefaultValue("True")> _
    Public Property LoadData() As Boolean Implements IFieldValueComponent.LoadData
        Get
            Return Me._LoadData
        End Get
        Set(ByVal Value As Boolean)
            Me._LoadData = Value
        End Set
    End Property
    ''' <summary>
    ''' LoadData, SaveData and ResetInitialValueOnLoad all default to True. These defaults must
    ''' match the ones used in LoadViewState and SaveViewState.
    ''' </summary>
    Private _LoadData As Boolean = True

    ''' <summary>
    ''' Gets or sets a flag indicating whether to save the field value
    ''' specified by the Web control to the field name specified by
    ''' the <see cref="Field">Field</see> property.
    ''' </summary>
    ''' <value>Set to True if the Web control saves descriptive data into
    ''' the field name specified by the <see cref="Field">Field</see> property.
    ''' Set to False to prevent data from being saved. The default is True.</value>
    ''' <remarks>
    ''' Use this property to prevent specific Web controls from saving their values
    ''' to the database. Since the default is True, by default all Web controls
    ''' save their values based on the <see cref="Field">Field</see> property setting.
    ''' </remarks>

    <Bindable(True), Category("Behavior"), DefaultValue("True")> _
    Public Property SaveData() As Boolean Implements IFieldValueComponent.SaveData
        Get
            Return Me._SaveData
        End Get
        Set(ByVal Value As Boolean)
            Me._SaveData = Value
        End Set
    End Property
    Private _SaveData As Boolean = True

    ''' <summary>
    ''' Gets or sets the field name that this composite
    ''' Web control is bound to.
    ''' </summary>
    ''' <value>
    ''' A String containing the name of the field to which the
    ''' Web control is data-bound. The default is a null reference (Nothing in Visual Basic), 
    ''' which means no value has been set.
    ''' </value>
    ''' <remarks>
    ''' This property binds a Web control to a field name specified by 
    ''' this property.</remarks>

    <Bindable(True), Category("Behavior"), DefaultValue("")> _
    Public Property Field() As String Implements IFieldValueComponent.Field
        Get
            Return Me._Field
        End Get
        Set(ByVal Value As String)
            ' Clearing the cached Column makes the next GetField resolve the new field name. VB
            ' string comparison treats Nothing and "" as equal, so switching between those two
            ' keeps the cache.
            If _Field <> Value Then
                Me._Field = Value
                Me.Column = Nothing
            End If
        End Set
    End Property
    Private _Field As String

    ''' <summary>
    ''' Gets or sets a standard or custom format string to use when setting data
    ''' based on the <b>Field</b> property setting.
    ''' </summary>
    ''' <value>A string containing the data format to use. The default is Nothing.</value>
    ''' <remarks>
    ''' When you specify a data format, the control uses the settings specified by the
    ''' <see cref="BaseClasses.Data.BaseColumn.Format">Format</see> method of the underlying data type component.
    ''' See the Format method of the underlying data type component for more information.
    ''' <para>
    ''' When the <b>DataFormat</b> property is set to null reference (Nothing in Visual Basic), the control uses
    ''' the <b>DisplayFormat</b> property for the field, or the <b>ToDisplayStringFormat</b> property for
    ''' lookup fields (if not null reference).
    ''' </para>
    ''' </remarks>

    <Bindable(True), Category("Appearance"), DefaultValue("")> _
    Public Property DataFormat() As String Implements IFieldValueComponent.DataFormat
        Get
            Return Me._DataFormat
        End Get
        Set(ByVal Value As String)
            ' This keeps DataFormat non-null, matching the "" default used in view state and the
            ' Len checks in GetFieldValue and SetFieldValue.
            If IsNothing(Value) Then
                Value = ""
            End If
            Me._DataFormat = Value
        End Set
    End Property
    Private _DataFormat As String = ""

    ''' <summary>
    ''' Specifies the string literal that will be checked or is checked against the database checks
    ''' </summary>
    ''' <remarks>
    ''' </remarks>

    Private Const DEFAULT_CheckedValue As String = "Yes"
    ''' <summary>
    ''' The DefaultValue attribute, the field initializer and the defaults used in LoadViewState and
    ''' SaveViewState must all name the same value.
    ''' </summary>
    <Bindable(True), Category("Behavior"), DefaultValue(DEFAULT_CheckedValue)> _
    Public Property CheckedValue() As String
        Get
            Return Me._CheckedValue
        End Get
        Set(ByVal Value As String)
            Me._CheckedValue = Value
        End Set
    End Property
    Private _CheckedValue As String = FieldValueCheckBox.DEFAULT_CheckedValue

    ''' <summary>
    ''' Specifies the string literal that will be checked or is checked against the database checks
    ''' </summary>
    ''' <remarks>
    ''' </remarks>

    Private Const DEFAULT_UncheckedValue As String = "No"
    ''' <summary>
    ''' The DefaultValue attribute, the field initializer and the defaults used in LoadViewState and
    ''' SaveViewState must all name the same value.
    ''' </summary>
    <Bindable(True), Category("Behavior"), DefaultValue(DEFAULT_UncheckedValue)> _
    Public Property UncheckedValue() As String
        Get
            Return Me._UncheckedValue
        End Get
        Set(ByVal Value As String)
            Me._UncheckedValue = Value
        End Set
    End Property
    Private _UncheckedValue As String = FieldValueCheckBox.DEFAULT_UncheckedValue

    ''' <summary>
    ''' Specifies if the checkbox is checked on values other than CheckedValue or UncheckedValue.
    ''' </summary>
    ''' <remarks>
    ''' When set to True, the control checks for the checkbox not only when the CheckedValue is
    ''' set but also on all other values except the UncheckedValue.
    ''' </remarks>

    <Bindable(True), Category("Behavior"), DefaultValue(False)> _
    Public Property TreatOtherValuesAsChecked() As Boolean
        Get
            Return Me._TreatOtherValuesAsChecked
        End Get
        Set(ByVal Value As Boolean)
            Me._TreatOtherValuesAsChecked = Value
        End Set
    End Property
    Private _TreatOtherValuesAsChecked As Boolean = False

    ''' <summary>
    ''' Access to the underlying check box control value for client-side
    ''' (RequiredFieldValidator, CustomValidator) and server side validation (ValidationRequired) 
    ''' </summary>

    <Bindable(True), Category("Data")> _
    Public Property ValidationValue() As String
        Get
            ' An unchecked box reports UncheckedValue rather than empty text. With the default
            ' "No", a RequiredFieldValidator treats an unchecked box as filled in.
            If Me.Checked Then
                Return Me.CheckedValue
            Else
                Return Me.UncheckedValue
            End If
        End Get
        Set(ByVal Value As String)
            ' The chosen state is applied directly as the final Checked state.
            Dim checkedState As Boolean
            Select Case Value
                Case Me.CheckedValue
                    checkedState = True
                Case Me.UncheckedValue
                    checkedState = False
                Case Else
                    checkedState = Me.TreatOtherValuesAsChecked
            End Select
            Me.Checked = checkedState
        End Set
    End Property

#End Region

#Region "Components"

    ''' <summary>
    ''' Container and Column are per-request caches. They are not kept in view state, and
    ''' OnDataBinding clears both.
    ''' </summary>
    Protected Property Container() As IFieldValueComponentContainer
        Get
            Return _Container
        End Get
        Set(ByVal Value As IFieldValueComponentContainer)
            _Container = Value
        End Set
    End Property
    Private _Container As IFieldValueComponentContainer

    Protected Property Column() As BaseColumn
        Get
            Return _Column
        End Get
        Set(ByVal Value As BaseColumn)
            _Column = Value
        End Set
    End Property
    Private _Column As BaseColumn

#End Region

#Region "Behavior"

    ''' <summary>
    ''' Gets or sets a flag indicating whether to reset the component's initial value
    ''' to the value successfully loaded into the component from the Container during
    ''' the container's OnLoadData(), OnPreLoadData(), and OnPostLoadData() events.
    ''' </summary>
    ''' <value>A Boolean value indicating whether the component initial value will be
    ''' reset on successful loading of the current value of the component from the container.
    ''' The default value is True.</value>
    ''' <remarks>
    ''' 	<para>
    '''     The ResetInitialValueOnLoad property determines whether
    ''' the component's initial value can be reset automatically
    ''' when it successfully loads the current value of the component
    ''' from the container. If the load operation from the container
    ''' fails (the load operation is cancelled or an exception is thrown
    ''' by the container while loading the value), the initial value
    ''' of the component is not reset.
    '''  </para>
    '''  <para>
    '''     The default value of the ResetInitialValueOnLoad property is <b>True</b>.
    ''' When the value of the ResetInitialValueOnLoad property is <b>True</b>, then
    ''' the component value will be always set the same value as the initial value
    ''' any time SetFieldValue/SetValue and ResetInitialValue methods are called or
    ''' a successful load operation from the container has happened. A successful
    ''' load operation from the container always triggers a ResetInitialValue() call before
    ''' and after all the container load events, unless
    ''' the load operation is cancelled or an exception is thrown
    ''' by the container before ResetInitialValue() is called. In addition, it guarantees
    ''' that all load events from the container will see the value of the component at the
    ''' same value that a PostDataChanged event would see on the PostBack of the same value.
    '''  </para>
    ''' </remarks>

    <Bindable(True), Category("Behavior"), DefaultValue("True")> Public Property ResetInitialValueOnLoad() As Boolean
        Get
            Return Me._ResetInitialValueOnLoad
        End Get
        Set(ByVal Value As Boolean)
            Me._ResetInitialValueOnLoad = Value
        End Set
    End Property
    Private _ResetInitialValueOnLoad As Boolean = True
#End Region

#Region "Properties controlling loading and saving the value"

    ''' <summary>
    ''' Gets or sets a flag indicating whether to save the value
    ''' specified in the Web control to the data source.
    ''' </summary>
    ''' <value>
    '''   <para>
    ''' Set to <b>True</b> if the Web control is allowed to save the value.
    ''' The default is <b>False</b>.</para></value>
    ''' <remarks>
    '''   <para>
    ''' Use this property to prevent specific Web controls from saving their values
    ''' to the database. Since the default is False, Web controls will
    ''' not save the values they represent even if the value is changed in the UI,
    ''' If you wish a value to be saved to the database, set this property to True for the
    ''' desired FieldValueComponent programatically or use the BaseClasses.Web.Server.FieldValueComponent
    ''' designer in Visual Web Developer to set which fields are saved.
    '''    </para>
    '''    <para>
    ''' Unlike the SaveData property, the OnlySaveIfChanged property 
    ''' does not restrict loading a Web control from the data source.
    '''  </para>
    ''' </remarks>

    <Bindable(True), Category("Behavior"), DefaultValue("False")> _
    Public Property OnlySaveIfChanged() As Boolean
        Get
            Return Me._OnlySaveIfChanged
        End Get
        Set(ByVal Value As Boolean)
            Me._OnlySaveIfChanged = Value
        End Set
    End Property
    Private _OnlySaveIfChanged As Boolean = False
#End Region

#Region "Events"

    ''' <summary>
    ''' This event is fired before the data is loaded into the control.
    ''' </summary>

    Public Event PreSetUIData As ILoadsData.PreSetUIDataEventHandler Implements ILoadsData.PreSetUIData

    Protected Overridable Sub OnPreSetUIData(ByVal e As CancelEventArgs)
        Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(fieldContainer) Then
            ' The container handler runs before event subscribers, so any cancel it sets is
            ' already visible to them, and they can still change e.Cancel.
            fieldContainer.PreSetUIDataEventHandler(Me, e)
        End If
        RaiseEvent PreSetUIData(Me, e)
    End Sub

    ''' <summary>
    ''' This event is fired after the data is loaded into the control.
    ''' </summary>

    Public Event PostSetUIData As ILoadsData.PostSetUIDataEventHandler Implements ILoadsData.PostSetUIData

    Protected Overridable Sub OnPostSetUIData(ByVal e As EventArgs)
        Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(fieldContainer) Then
            fieldContainer.PostSetUIDataEventHandler(Me, e)
        End If
        RaiseEvent PostSetUIData(Me, e)
    End Sub

    ''' <summary>
    ''' This event is fired before data is saved from the control.
    ''' </summary>

    Public Event PreGetUIData As ILoadsData.PreGetUIDataEventHandler Implements ILoadsData.PreGetUIData

    Protected Overridable Sub OnPreGetUIData(ByVal e As CancelEventArgs)
        Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(fieldContainer) Then
            fieldContainer.PreGetUIDataEventHandler(Me, e)
        End If
        RaiseEvent PreGetUIData(Me, e)    
        ' This runs after the container handler and all subscribers, so a handler can cancel a
        ' save but never force one for an unchanged value. The save is skipped only when
        ' OnlySaveIfChanged is set, the current value still equals the initial value, and
        ' IsDataExists is True.
        If Me.OnlySaveIfChanged AndAlso Me.IsInitialValueCurrentValue AndAlso Not IsNothing(fieldContainer) AndAlso fieldContainer.IsDataExists Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' This event is fired after data from the control is saved.
    ''' </summary>

    Public Event PostGetUIData As ILoadsData.PostGetUIDataEventHandler Implements ILoadsData.PostGetUIData

    Protected Overridable Sub OnPostGetUIData(ByVal e As EventArgs)
        Dim fieldContainer As IFieldValueComponentContainer = GetContainer()
        If Not IsNothing(fieldContainer) Then
            fieldContainer.PostGetUIDataEventHandler(Me, e)
        End If
        RaiseEvent PostGetUIData(Me, e)
    End Sub

#End Region

#Region "Operations"

    ''' <summary>
    ''' Loads data from the underlying data source, and binds it to the underlying Web control.
    ''' </summary>
    ''' <remarks>
    ''' When overriding <see cref="OnLoadData">OnLoadData</see> in a derived class, be sure to call the 
    ''' base class's method so that these events are fired correctly.
    ''' </remarks>

    Public Sub OnLoadData()
        'We only bind the control if LoadData is enabled. 
        If CType(Me, IFieldValueComponent).LoadData = True Then
            Dim ea As New CancelEventArgs()
            OnPreSetUIData(ea)
            ' A cancel here skips the container load, the initial value reset and PostSetUIData.
            If Not ea.Cancel Then
                Dim fieldContainer As IFieldValueComponentContainer = GetContainer

                ' If the page/usercontrol does not have the record, then we do not bind.
                If Not IsNothing(fieldContainer) Then
                    ' Values reach the control only through the container. Without one, the
                    ' control keeps its current state.
                    fieldContainer.InitializeFieldControl(Me)
                End If

                ' This must be after the data is loaded
                If Me.ResetInitialValueOnLoad Then
                    ' Resetting after InitializeFieldControl makes the loaded value the initial
                    ' value. IsInitialValueCurrentValue in OnPreGetUIData later compares against
                    ' it. This also runs when no container was found.
                    ResetInitialValue()
                End If

                'Events should not preempt the default action. OnPostSetUIData is an event.
                OnPostSetUIData(EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get data from the control and save it in the underlying container
    ''' </summary>
    ''' <remarks>
    ''' When overriding <see cref="OnLoadData">OnLoadData</see> in a derived class, be sure to call the 
    ''' base class's method so that these events are fired correctly.
    ''' </remarks>

    Public Sub UpdateData() Implements IDataUpdater.UpdateData
        'We only save the control if SaveData is enabled. 
        If CType(Me, IFieldValueComponent).SaveData = True Then
            Dim ea As New CancelEventArgs()
            OnPreGetUIData(ea)
            ' A cancel here, including the OnlySaveIfChanged cancel, skips the container update
            ' and PostGetUIData.
            If Not ea.Cancel Then
                Dim fieldContainer As IFieldValueComponentContainer = GetContainer

                ' If the page does not have the record, then we do not save.
                If Not IsNothing(fieldContainer) Then
                    fieldContainer.UpdateData(Me)
                End If

                'Events should not preempt the default action. OnPostGetUIData is an event
                OnPostGetUIData(EventArgs.Empty)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Gets the Container for the component.
    ''' </summary>
    ''' <returns>A IFieldValueComponentContainer documenting the Component 
    ''' User Interface Container (Web Data Form or User Control) for this component.
    ''' </returns>
    ''' <remarks>
    ''' If no Container is available, null is returned.
    ''' </remarks>

    Public Function GetContainer() As IFieldValueComponentContainer Implements IFieldValueComponent.GetContainer
        ' A Nothing result is not cached, so every call repeats the lookup until a container is
        ' found.
        If IsNothing(Me.Container) Then
            Me.Container = MiscUtils.GetFieldValueComponentContainer(Me)
        End If
        Return Me.Container
    End Function

    Public Overridable ReadOnly Property BindingHierarchyParent() As Control Implements _
        IDataBoundComponent.BindingHierarchyParent
        Get
            ' This returns Nothing when there is no container. A container that does not derive
            ' from Control raises InvalidCastException.
            Return CType(GetContainer(), Control)
        End Get
    End Property
    ''' <summary>
    ''' Gets the underlying field object for the specified Field property setting.
    ''' </summary>
    ''' <returns>A BaseColumn object if successful, or null if failed.</returns>

    Public Function GetField() As BaseColumn Implements IFieldSource.GetField
        ' As with the container, a Nothing result is not cached and the lookup is retried on each
        ' call.
        If IsNothing(Me.Column) Then
            Dim fieldContainer As IFieldValueComponentContainer = GetContainer

            If Not IsNothing(fieldContainer) Then
                Me.Column = fieldContainer.GetField(Me)
            End If
        End If
        Return Me.Column
    End Function

    ''' <summary>
    ''' Gets the value of the underlying column as a string.
    ''' </summary>
    ''' <returns>
    ''' Returns the UncheckedValue value if the control is not checked.
    ''' Returns the CheckedValue value if the control is checked.
    ''' </returns>
    <Obsolete("This method will be removed from future versions. Use the GetFieldValue method instead.", False)> _
    Public Function GetValue() As String Implements IFieldValueComponent.GetValue
        If Me.Checked Then
            Return Me.CheckedValue
        Else
            Return Me.UncheckedValue
        End If
    End Function

    ''' <summary>
    ''' Sets the underlying column from a given string value.
    ''' </summary>
    ''' <param name="value">A string value</param>
    ''' 
    ''' <remarks>
    ''' The value parameter is converted into the appropriate data type
    ''' value and stored to the underlying column (no visual update is done).
    ''' If the string cannot be converted, then <b>Checked</b> is 
    ''' set to the value of the <b>TreatOtherValuesAsChecked</b> property
    ''' It is recommended that you only call this on the client from the PreSetUIData(..)
    ''' event handler, therefore ensuring it is not done before the data is loaded.
    ''' </remarks>
    <Obsolete("This method will be removed from future versions. Use the SetFieldValue method instead.", False)> _
    Public Sub SetValue(ByVal value As String) Implements IFieldValueComponent.SetValue

        Dim onValue As Object
        Dim offValue As Object
        Dim colVal As Object

        ' Without a resolved column, raw text is compared. CheckedValue is tested first, so if
        ' CheckedValue and UncheckedValue are both "Y", a value of "Y" checks the box.
        If IsNothing(Me.Column) Then ' not yet set, attempt to set it.
            Select Case value
                Case Me.CheckedValue
                    Me.Checked = True
                Case Me.UncheckedValue
                    Me.Checked = False
                Case Else
                    Me.Checked = Me.TreatOtherValuesAsChecked
            End Select
            Return
        End If

        Try
            ' Text the column cannot parse leaves the box at TreatOtherValuesAsChecked.
            colVal = Me.Column.ParseValue(value)
        Catch ex As Exception
            Me.Checked = Me.TreatOtherValuesAsChecked
            Return
        End Try

        ' These parses are outside the Try, so an exception from parsing UncheckedValue or
        ' CheckedValue reaches the caller.
        offValue = Me.Column.ParseValue(Me.UncheckedValue)

        ' Here UncheckedValue is compared first, so when both configured values parse to the same
        ' column value the box ends unchecked. The text path above and SetFieldValue test
        ' CheckedValue first and end checked.
        If Object.Equals(colVal, offValue) Then
            Me.Checked = False
        Else
            onValue = Me.Column.ParseValue(Me.CheckedValue)
            If Object.Equals(colVal, onValue) Then
                Me.Checked = True
            Else
                Me.Checked = Me.TreatOtherValuesAsChecked
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets the value of the underlying column as a ColumnValue object.
    ''' </summary>
    ''' <returns>
    ''' A ColumnValue object containing a boolean value.
    ''' </returns>

    Public Function GetFieldValue() As ColumnValue Implements IFieldValueComponent.GetFieldValue
        Dim result As ColumnValue

        ' Any exception yields Nothing, including the one raised when GetField returns Nothing.
        ' Callers must handle a Nothing result.
        Try
            Dim sVal As String
            If Me.Checked Then
                sVal = Me.CheckedValue
            Else
                sVal = Me.UncheckedValue
            End If

            Dim col As BaseColumn = Me.GetField

            ' Keep this format choice the same as the one in SetFieldValue, so a value written and
            ' read back still maps to CheckedValue or UncheckedValue. With DataFormat empty,
            ' turning on OnlySaveIfChanged switches from DisplayFormat to ToDisplayStringFormat.
            If Len(Me.DataFormat) > 0 Then
                result = col.ParseValue(sVal, Me.DataFormat)
            ElseIf Me.SaveData AndAlso Not Me.OnlySaveIfChanged Then
                result = col.ParseValue(sVal, col.DisplayFormat)
            Else
                result = col.ParseValue(sVal, col.ToDisplayStringFormat)
            End If
            Return result
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the value of the underlying column to the value of a ColumnValue object.
    ''' </summary>
    ''' <param name="value">A ColumnValue object containing a boolean value</param>
    ''' <remarks>
    ''' It is recommended that you only call this on the client from the PreSetUIData(..)
    ''' event handler, therefore ensuring it is not done before the data is loaded.
    ''' </remarks>
    Public Sub SetFieldValue(ByVal value As ColumnValue) Implements IFieldValueComponent.SetFieldValue

        ' Nothing is rejected rather than being mapped to unchecked.
        If IsNothing(value) Then
            Throw New ArgumentNullException("value")
        End If

        Dim mappedValueToCheck As String
        Dim col As BaseColumn = Me.GetField

        If IsNothing(col) Then
            ' Without a column, the value's own ToString text is matched against CheckedValue and
            ' UncheckedValue.
            mappedValueToCheck = value.ToString()
        Else
            ' Keep this format choice the same as the one in GetFieldValue. The formatted text,
            ' not the raw Boolean, is what gets matched against CheckedValue and UncheckedValue
            ' below.
            If Len(Me.DataFormat) > 0 Then
                mappedValueToCheck = col.FormatValue(value, Me.DataFormat)
            ElseIf Me.SaveData AndAlso Not Me.OnlySaveIfChanged Then
                mappedValueToCheck = col.FormatValue(value, col.DisplayFormat)
            Else
                mappedValueToCheck = col.ToDisplayString(value)
            End If
        End If

        ' CheckedValue is tested first, so when both configured values are equal a matching value
        ' checks the box.
        Select Case mappedValueToCheck
            Case Me.CheckedValue
                Me.Checked = True
            Case Me.UncheckedValue
                Me.Checked = False
            Case Else
                Me.Checked = Me.TreatOtherValuesAsChecked
        End Select
    End Sub

#End Region

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        'This method handles when the whole form is being data bound to a row instead of when a 
        'control is being bound to a value.

        ' The container and data field need to be reset when the control's DataBinding
        ' and DataBound events are fired. These objects must be reset at the beginning of the 
        '	binding phase so that during the binding phase they will be available if needed.
        ' This approach assures that these objects are "fresh" whenever needed during binding.


        Me.Container = Nothing
        ' Both caches are cleared before MyBase raises DataBinding, so subscribers resolve a fresh
        ' container and column. OnLoadData runs after them, so any change they make to Field or
        ' the load flags applies to this load.
        Me.Column = Nothing
        MyBase.OnDataBinding(e)
        OnLoadData()
    End Sub

    ''' <summary>
    ''' This method is used to load state into the control from a data store.
    ''' </summary>
    ''' <param name="savedState">An object that represents the control state to restore.</param> 
    ''' <remarks>
    ''' <para>
    ''' The method overrides <see cref="Control.LoadViewState">Control.LoadViewState</see>.
    ''' </para>
    ''' </remarks>

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' MyBase.LoadViewState fills the ViewState bag, so the values below are read only after
        ' it. Reading earlier would return only the defaults.
        MyBase.LoadViewState(savedState)
        ' Load view state for the control fields.

        Me._Field = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "Field", Nothing)
        Me._DataFormat = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "DataFormat", "")
        Me._ResetInitialValueOnLoad = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "ResetInitialValueOnLoad", True)
        Me._OnlySaveIfChanged = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "OnlySaveIfChanged", False)
        Me._LoadData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "LoadData", True)
        Me._SaveData = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "SaveData", True)
        Me._CheckedValue = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "CheckedValue", DEFAULT_CheckedValue)
        Me._UncheckedValue = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetString(Me.ViewState, "UncheckedValue", DEFAULT_UncheckedValue)
        Me._TreatOtherValuesAsChecked = BaseClasses.Web.UI.ViewState.ViewStateUtils.GetBoolean(Me.ViewState, "TreatOtherValuesAsChecked", False)
    End Sub

    ''' <summary>
    ''' This method is used to save state in the control to a data store.
    ''' </summary>
    ''' <returns>
    ''' The object in which the control state was saved.
    ''' </returns>
    ''' <remarks>
    ''' <para>
    ''' The method overrides <see cref="Control.SaveViewState">Control.SaveViewState</see>.
    ''' </para>
    ''' </remarks>

    Protected Overrides Function SaveViewState() As Object
        ' Save view state for the control fields.

        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "Field", Me._Field, CType(Nothing, String))
        ' Keep each default identical to the one LoadViewState uses for the same key.
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "DataFormat", Me._DataFormat, "")
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "ResetInitialValueOnLoad", Me._ResetInitialValueOnLoad, True)
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "OnlySaveIfChanged", Me._OnlySaveIfChanged, False)
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "LoadData", Me._LoadData, True)
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "SaveData", Me._SaveData, True)
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "CheckedValue", Me._CheckedValue, DEFAULT_CheckedValue)
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "UncheckedValue", Me._UncheckedValue, DEFAULT_UncheckedValue)
        BaseClasses.Web.UI.ViewState.ViewStateUtils.SaveItem(Me.ViewState, "TreatOtherValuesAsChecked", Me._TreatOtherValuesAsChecked, False)
        ' All items are written into ViewState before MyBase.SaveViewState serializes the bag.
        ' Calling it first would leave them out of the returned state.
        Return MyBase.SaveViewState
    End Function

End Class
#End Region
End Namespace
