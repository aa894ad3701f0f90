' Validates a field against the data column it is bound to. During data binding it finds the
' column through the control's field container and records the column type. On postback it
' rebuilds the column from its unique name plus an XML copy of its table saved in view state.
' EvaluateIsValid first consults an optional inner validator, then has the column parse and accept
' the value; any exception along the way counts as invalid.
Imports System.ComponentModel
Imports System.Web.UI
Imports BaseClasses.Data
Imports BaseClasses.Web.UI.WebControls
Imports BaseClasses.Web.UI.ViewState
Imports BaseClasses.Resources

Namespace BaseClasses.Web.UI.WebControls

    <DefaultProperty("Text")> _
    <ToolboxData("<{0}:FieldValueValidator runat=server></{0}:FieldValueValidator>")> _
    Public Class FieldValueValidator
        Inherits BaseValidator

#Region "Declarations"

        ''' <summary>
        ''' Column type of myColumn, kept in view state so it survives postbacks.
        ''' </summary>
        Protected myType As BaseColumn.ColumnTypes
        ''' <summary>
        ''' Optional inner validator run before the column check; when it is Nothing, only the
        ''' column check applies.
        ''' </summary>
        Protected validator As BaseValidator = Nothing
        ''' <summary>
        ''' Column the validated control is bound to. It is Nothing when the column could not be
        ''' found or rebuilt, and the column check is then skipped.
        ''' </summary>
        Protected myColumn As BaseClasses.Data.BaseColumn

#End Region

#Region " Constructors "

        Public Sub New()
            MyBase.New()

            MyBase.ClientValidationFunction = "Fev_FieldValueValidatorEvaluateIsValid"
        End Sub

#End Region

#Region "Private Methods"


        ''' <summary>
        ''' Unlike the simpler validators, this one does not pass blank text automatically; empty
        ''' input goes to the column, which decides.
        ''' </summary>
        Protected Overrides Function EvaluateIsValid() As Boolean


            Dim isValid As Boolean = True

            If Not (validator Is Nothing) Then
                ' Validate is called first so that the inner validator's IsValid reflects the
                ' current value.
                validator.Validate()
                isValid = validator.IsValid
            End If

            If isValid AndAlso Not IsNothing(myColumn) Then

                Try

                    Dim ctr As Control = GetControlToValidate()
                    Dim value As ColumnValue

                    ' A control that supplies its own ColumnValue skips text parsing; any other
                    ' control gives its text, which the column parses.
                    If TypeOf ctr Is BaseClasses.IFieldValueComponent Then

                        value = DirectCast(ctr, BaseClasses.IFieldValueComponent).GetFieldValue()

                    Else

                        Dim txtVal As String = GetValueToValidate()

                        value = myColumn.ParseValue(txtVal)

                    End If

                    ' Parse errors and rejections from the column both end as invalid, since the
                    ' catch below turns any exception into False.
                    isValid = myColumn.IsValidValue(value)

                Catch ex As Exception
                    isValid = False
                End Try

            End If



            Return isValid

        End Function

#End Region

#Region "Protected Methods"

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            ' CType of a missing entry yields the enum's zero value.
            myType = CType(ViewState("myType"), BaseColumn.ColumnTypes)

            Dim ColumnName As String = ViewStateUtils.GetString(ViewState, "_Column.UniqueName", Nothing)
            Dim TableName As String = ViewStateUtils.GetString(ViewState, "_Column.Table.Name", Nothing)

            ' Both the column name and the serialized table must be present; otherwise myColumn
            ' keeps whatever it already held.
            If Len(ColumnName) > 0 AndAlso Len(TableName) > 0 Then
                Try

                    ' The stored string is the table's XML, not a name. It is turned back into a
                    ' table so the column can be found by its unique name.
                    Dim myTable As BaseTable = BaseTable.DeserializeFromXml(TableName)

                    Dim column As BaseColumn = myTable.TableDefinition.ColumnList.GetByUniqueName(ColumnName)

                    myColumn = column

                Catch ex As Exception
                    ' just leave column as is (undefined)
                End Try
            End If

            ' Runs with the restored type, so the setup matches the request that saved it.
            AddValidatorToControl(myType)

        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As System.EventArgs)


            ' The column lookup happens before the base data binding and InitValidator, so
            ' myColumn and myType are already set when those run.
            AddValidatorToControl()

            MyBase.OnDataBinding(e)
            RecordControl.InitValidator(Me)


        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' Saved before the base call so it is serialized with the rest of the bag.
            ViewState("myType") = myType

            ' the myColumn is serialized to an XML as it cannot be serialized to view state otherwise (it is not made serializable).
            ' This technique is only a stopgap to the BaseColumn being decorated with the serializable attribute.

            Dim ColumnName As String
            Dim TableName As String

            ' With no column, both entries are saved as Nothing, and loading then skips the
            ' rebuild.
            If Not IsNothing(myColumn) Then
                ColumnName = myColumn.UniqueName
                ' Serializes a table built from the column's definition, which gives LoadViewState
                ' enough to find the column again.
                TableName = BaseTable.SerializeToXml(myColumn.TableDefinition.CreateBaseTable)
            End If

            ViewStateUtils.SaveItem(ViewState, "_Column.UniqueName", ColumnName, Nothing)
            ViewStateUtils.SaveItem(ViewState, "_Column.Table.Name", TableName, Nothing)

            Return MyBase.SaveViewState()
        End Function

#End Region

#Region "GetColumn"

        ''' <summary>
        ''' Searches the parent, not the naming container. Returns Nothing when the control is
        ''' missing, does not implement IFieldValueComponent, or has no container.
        ''' </summary>
        Private Function GetColumn() As BaseColumn

            ' Get the RecordControl
            Dim ctr As Control = Me.Parent.FindControl(ControlToValidate)
            If Not IsNothing(ctr) Then
                If TypeOf ctr Is IFieldValueComponent Then
                    Dim fldValue As BaseClasses.IFieldValueComponent = CType(ctr, BaseClasses.IFieldValueComponent)

                    Dim container As BaseClasses.IFieldValueComponentContainer = fldValue.GetContainer

                    If Not IsNothing(container) Then
                        Dim column As BaseColumn = container.GetField(fldValue)
                        Return column
                    End If
                End If
            End If

            ' The validator cannot find the control
            Return Nothing
        End Function

#End Region

#Region "AddValidatorsToControl"

        ''' <summary>
        ''' Refreshes myColumn on every call, overwriting an earlier value even with Nothing. myType
        ''' changes only when a column is found.
        ''' </summary>
        Public Sub AddValidatorToControl()
            ' Don't do anything if the WebControl has not been created yet

            myColumn = GetColumn()

            If Not IsNothing(myColumn) Then
                ' Get the control's type
                myType = myColumn.ColumnType
                ' Add validator based on the control type
                AddValidatorToControl(myType)
            End If
        End Sub

        ''' <summary>
        ''' The parameter hides the field of the same name. The value passed in is returned
        ''' unchanged, and myColumn is looked up only when it is not yet set.
        ''' </summary>
        Public Function AddValidatorToControl(ByVal myType As BaseColumn.ColumnTypes) As BaseColumn.ColumnTypes
            ' Add a validator to the WebControl of type myType (used when field type cannot be determined)

            If IsNothing(myColumn) Then myColumn = GetColumn()
            If Not IsNothing(myColumn) Then
                Dim columnName As String = myColumn.Name

            End If
            Return myType
        End Function

#End Region

#Region " Public Properties "

#Region "FieldType"

        Private _FieldType As String

        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("")> _
        Public Property FieldType() As String
            Get
                Return _FieldType
            End Get
            Set(ByVal Value As String)
                ' Len of Nothing is 0, so both Nothing and empty text throw.
                If Len(Value) < 1 Then
                    Throw New ArgumentNullException("FieldType")
                End If
                _FieldType = Value
            End Set
        End Property

#End Region

#Region "AllowTime"

        Private _AllowTime As Boolean = True

        <Bindable(True), _
        Category("Behavior"), _
        DefaultValue("True")> _
        Public Property AllowTime() As Boolean
            Get
                Return _AllowTime
            End Get
            Set(ByVal Value As Boolean)
                _AllowTime = Value
            End Set
        End Property

#End Region

#Region "MinLength"

        ''' <summary>
        ''' Stored as text. An empty string means no value, and any other text must pass IsNumeric.
        ''' </summary>
        Private _MinLength As String = "6"

        <DefaultValue("6"), _
        Category("Behavior"), _
        Bindable(True)> _
        Public Property MinLength() As String
            Get
                Return _MinLength
            End Get
            Set(ByVal Value As String)
                If IsNothing(Value) Then Value = ""

                ' For example, "10" and "1.5" are accepted, while "abc" throws with the localized
                ' must-be-numeric message.
                If (Value <> "") AndAlso Not IsNumeric(Value) Then _
                    Throw New ArgumentOutOfRangeException("value", Value, RU.GetErrMsg(RU.ErrRes.MustBeNumeric))

                _MinLength = Value
            End Set
        End Property

#End Region

#Region "MaxLength"

        ''' <summary>
        ''' Starts as Nothing; the setter turns Nothing into an empty string before storing it.
        ''' </summary>
        Private _MaxLength As String

        <Category("Behavior"), _
        Bindable(True), _
        DefaultValue("")> _
        Public Property MaxLength() As String
            Get
                Return _MaxLength
            End Get
            Set(ByVal Value As String)
                If IsNothing(Value) Then Value = ""

                If (Value <> "") AndAlso Not IsNumeric(Value) Then _
                    Throw New ArgumentOutOfRangeException("value", Value, RU.GetErrMsg(RU.ErrRes.MustBeNumeric))

                _MaxLength = Value
            End Set
        End Property

#End Region

#End Region

    End Class

End Namespace
