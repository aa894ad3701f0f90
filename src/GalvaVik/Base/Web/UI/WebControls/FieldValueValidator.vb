' Validates a field's value against the data column it is bound to. The column is found through
' the target control's container when data binds. Across postbacks it travels in view state as the
' column's unique name plus the table access serialized to XML, and LoadViewState rebuilds it from
' those two entries. Validation first runs an optional nested validator. It then gets a
' ColumnValue from the control, or by parsing the control's text, and lets the column judge that
' value.
#Region " Imports Statements "
Imports System.Data
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Resources
#End Region

Namespace GalvaVik.Base.Web.UI.WebControls

    <ToolboxData("<{0}:FieldValueValidator runat=server></{0}:FieldValueValidator>"), DefaultProperty("Text")> _
    Public Class FieldValueValidator
        Inherits BaseGalvaVikValidator

        ''' <summary>
        ''' Column type kept in view state; it is set from the column whenever a column is found.
        ''' </summary>
        Protected myType As BaseColumn.ColumnTypes
        ''' <summary>
        ''' Optional nested validator that is checked before the column; when it fails, the column
        ''' is not consulted.
        ''' </summary>
        Protected validator As BaseGalvaVikValidator = Nothing
        ''' <summary>
        ''' Column that judges the value; while this is Nothing, only the nested validator decides
        ''' the result.
        ''' </summary>
        Protected myColumn As BaseColumn

#Region " Class Methods "

        Public Sub New()
            Me.ClientValidationFunction = "Fev_FieldValueValidatorEvaluateIsValid"
        End Sub

        ''' <summary>
        ''' Any exception while getting or checking the value counts as invalid instead of escaping
        ''' from validation.
        ''' </summary>
        Protected Overrides Function EvaluateIsValid() As Boolean
            Dim isValueValid As Boolean = True

            If Not IsNothing(validator) Then
                validator.Validate()
                isValueValid = validator.IsValid
            End If

            If (isValueValid) AndAlso (Not IsNothing(myColumn)) Then
                Try
                    Dim myColumnValue As GalvaVik.Base.Data.ColumnValue
                    Dim targetControl As Control = GetControlToValidate()
                    ' Field components supply a typed value directly; other controls fall back to
                    ' their validation text, parsed by the column.
                    If TypeOf targetControl Is IFieldValueComponent Then
                        Dim targetFieldControl As IFieldValueComponent = CType( targetControl, IFieldValueComponent)
                        myColumnValue = targetFieldControl.GetFieldValue()
                    Else
                        Dim Value As String = GetValueToValidate()
                        myColumnValue = myColumn.ParseValue(Value)
                    End If

                    isValueValid = myColumn.IsValidValue(myColumnValue)
                Catch ex As Exception
                    isValueValid = False
                End Try
            End If

            Return isValueValid

        End Function

#End Region

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState)

            ' When the key is absent, CInt of Nothing gives 0, so myType falls back to the enum's
            ' zero value.
            myType = CType(CInt(ViewState("myType")), BaseColumn.ColumnTypes)

            Dim ColumnName As String = CStr(ViewState("_Column.UniqueName"))
            Dim TableName As String = CStr(ViewState("_Column.Table.Name"))

            ' Both keys must be present. A failed rebuild is swallowed and leaves myColumn
            ' unchanged, so the call below can still fill it from the control tree.
            If Len(ColumnName) > 0 AndAlso Len(TableName) > 0 Then
                Try
                    Dim newTableAccess As TableAccess = TableAccess.DeserializeFromXml(TableName)
                    Dim newColumn As BaseColumn = newTableAccess.TableDefinition.ColumnList.GetByUniqueName(ColumnName)

                    'if TableAccess has not been instantiated for this record then Preserved ColumnName and TableName will be used to get the column value
                    myColumn = newColumn
                Catch ex As Exception
                End Try
            End If
            
            ' The overload looks the column up through GetColumn only if view state did not
            ' restore it.
            AddValidatorToControl(myType)
        End Sub

        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            ' Resolves the column before the base binding runs and before
            ' RecordControl.InitValidator receives this validator.
            AddValidatorToControl()
            MyBase.OnDataBinding(e)
            RecordControl.InitValidator(Me)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' These entries must be written before MyBase.SaveViewState takes its snapshot;
            ' anything written afterwards would not be saved.
            ViewState("myType") = myType

            ' Removing the keys when there is no column stops a column from an earlier request
            ' being restored on the next postback.
            If IsNothing(myColumn) Then
                ViewState.Remove("_Column.UniqueName")
                ViewState.Remove("_Column.Table.Name")
            Else
                ViewState("_Column.UniqueName") = myColumn.UniqueName
                ViewState("_Column.Table.Name") = TableAccess.SerializeToXml(myColumn.TableDefinition.CreateTableAccess)
            End If

            Return MyBase.SaveViewState()
        End Function

        Private Function GetColumn() As BaseColumn
            ' The target is looked up from the validator's Parent. A column comes back only when
            ' the target is a field component whose container maps it to a field.
            Dim targetControl As Control = Me.Parent.FindControl(ControlToValidate)

            If Not IsNothing(targetControl) AndAlso TypeOf targetControl Is IFieldValueComponent Then
                Dim targetFieldComponent As IFieldValueComponent = CType( targetControl, IFieldValueComponent)
                Dim container As IFieldValueComponentContainer = targetFieldComponent.GetContainer()

                If Not IsNothing(container) Then
                    Return container.GetField(targetFieldComponent)
                End If
            End If

            Return Nothing
        End Function

        Public Sub AddValidatorToControl()
            ' Replaces any earlier column with the one found now, so binding again picks up the
            ' current field.
            myColumn = GetColumn()

            If Not IsNothing(myColumn) Then
                myType = myColumn.ColumnType
                AddValidatorToControl(myType)
            End If
        End Sub

        ''' <summary>
        ''' The parameter shadows the field and is returned unchanged. The only effect shown is
        ''' filling myColumn when it is still Nothing.
        ''' </summary>
        Public Function AddValidatorToControl( ByVal myType As BaseColumn.ColumnTypes ) As BaseColumn.ColumnTypes

            If IsNothing(myColumn) Then
                myColumn = GetColumn()
            End If

            If Not IsNothing(myColumn) Then

                Dim columnName As String = myColumn.Name
            End If

            Return myType 
        End Function

        Private _FieldType As String

        <Bindable(True), Category("Behavior"), DefaultValue("")> _
        Public Property FieldType() As String
            Get
                Return _FieldType
            End Get

            Set(ByVal Value As String)

                ' Len of Nothing is 0, so both Nothing and an empty string are rejected.
                If Len(Value) < 1 Then
                    Throw New ArgumentNullException("FieldType")
                End If

                _FieldType = Value
            End Set
        End Property

        Private _AllowTime As Boolean = True

        <Bindable(True), Category("Behavior"), DefaultValue("True")> _
        Public Property AllowTime() As Boolean
            Get
                Return _AllowTime
            End Get

            Set(ByVal Value As Boolean)
                _AllowTime = Value
            End Set
        End Property

        Private _MinLength As String = "6"

        <Bindable(True), Category("Behavior"), DefaultValue("6")> _
        Public Property MinLength() As String
            Get
                Return _MinLength
            End Get

            Set(ByVal Value As String)

                ' Nothing is stored as an empty string. Any non-empty value must pass IsNumeric,
                ' which also accepts text such as "6.5".
                If IsNothing(Value) Then
                    Value = ""
                End If

                If (Value <> "") AndAlso Not IsNumeric(Value) Then
                    Throw New ArgumentOutOfRangeException("value", Value, RU.GetErrMsg(RU.ErrRes.MustBeNumeric))
                End If

                _MinLength = Value
            End Set
        End Property

        Private _MaxLength As String

        <Bindable(True), Category("Behavior"), DefaultValue("")> _
        Public Property MaxLength() As String
            Get
                Return _MaxLength
            End Get

            Set(ByVal Value As String)

                ' Same rule as MinLength: Nothing becomes empty and other text must be numeric,
                ' but this property has no initial value.
                If IsNothing(Value) Then
                    Value = ""
                End If

                If (Value <> "") AndAlso Not IsNumeric(Value) Then
                    Throw New ArgumentOutOfRangeException("value", Value, RU.GetErrMsg(RU.ErrRes.MustBeNumeric))
                End If

                _MaxLength = Value
            End Set
        End Property

    End Class 'FieldValueValidator

End Namespace 'GalvaVik.Base.Web.UI.WebControls
