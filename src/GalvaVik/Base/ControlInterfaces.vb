Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.ComponentModel

Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Data.SqlProvider

Namespace GalvaVik.Base



#Region "Data Bound Component Interfaces"
  Public Interface IDataBoundComponent
    ReadOnly Property BindingHierarchyParent() As Control
  End Interface

  Public Interface IDataUpdater
    Sub UpdateData()
  End Interface
#End Region

#Region "IFieldSource/IFieldValueComponent Interfaces"
  ''' <summary>
  '''   Represents a class that could return a specific column reference
  ''' </summary>
  Public Interface IFieldSource
    Function GetField() As BaseColumn
  End Interface

  ''' <summary>
  '''    A container control implement this interface.  This interface
  '''    allows the contained components to get to the column references
  '''    and table instance that they should be working with.
  ''' </summary>
  Public Interface IFieldValueComponentContainer
    ''' <summary>
    ''' These match the ILoadsData and ISavesData event signatures, so they can be attached directly
    ''' to a field component's events. The -ing handlers receive CancelEventArgs.
    ''' </summary>
    Sub LoadingDataEventHandler(ByVal sender As Object, ByVal e As CancelEventArgs)
    Sub LoadedDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Sub SavingDataEventHandler(ByVal sender As Object, ByVal e As CancelEventArgs)
    Sub SavedDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Each per-field call passes the component itself, which lets one container serve many fields.
    ''' </summary>
    Sub InitializeFieldControl(ByVal fvc As IFieldValueComponent)
    Sub UpdateData(ByVal fvc As IFieldValueComponent)
    Function GetField(ByVal fvc As IFieldValueComponent) As BaseColumn
    Function IsDataExists() As Boolean
  End Interface

  ''' <summary>
  '''   Any control that represents a specific column of a table
  '''   implements this interface.  The container control uses
  '''   this interface to control the column.
  ''' </summary>
  Public Interface IFieldValueComponent
    Inherits IDataUpdater, IFieldSource, ILoadsData, ISavesData, IDataBoundComponent

    ''' <summary>
    ''' The brackets are required because ReadOnly is a Visual Basic keyword.
    ''' </summary>
    <Obsolete("This member will be removed from future versions. Use the SaveData member.")> _
      Property [ReadOnly]() As Boolean
    Property LoadData() As Boolean
    Property SaveData() As Boolean
    Property Field() As String
    Property DataFormat() As String
    Function GetContainer() As IFieldValueComponentContainer
    ''' <summary>
    ''' Text form of the value. GetFieldValue and SetFieldValue exchange the typed ColumnValue
    ''' instead.
    ''' </summary>
    Function GetValue() As String
    Sub SetValue(ByVal value As String)
    Function GetFieldValue() As ColumnValue
    Sub SetFieldValue(ByVal value As ColumnValue)
  End Interface

  Public Interface IFieldValueListComponent
    Inherits IFieldValueComponent

    Property AutoGenerateItems() As Boolean
    Property MaxGeneratedItems() As Integer
    ReadOnly Property Items() As ListItemCollection
  End Interface
#End Region

#Region "IRecordSource/IRecordComponent Interfaces"
  ''' <summary>
  '''   Represents a class that could return a specific record instance
  ''' </summary>
  Public Interface IRecordSource
    Function GetRecord(ByVal bReadWrite As Boolean) As IRecord
  End Interface

  ''' <summary>
  '''    A container control implement this interface.  This interface
  '''    allows the contained components to get to the record instance
  '''    that they should be working with.
  ''' </summary>
  Public Interface IRecordComponentContainer
    ''' <summary>
    ''' The requester is passed so the container can answer for each component separately.
    ''' </summary>
    Function GetRecord(ByVal bReadWrite As Boolean, _
                       ByVal requester As IRecordComponent) As IRecord
    Function GetTable(ByVal requester As IRecordComponent) As TableAccess
  End Interface

  ''' <summary>
  '''   Any control that represents a specific record instance
  '''   implements this interface.  The container control uses
  '''   this interface to communicate with this component
  ''' </summary>
  Public Interface IRecordComponent
    Inherits IDataUpdater, IRecordSource, IFieldValueComponentContainer, _
             IEventConsumer, IRebindableControl, IDataBoundComponent
    Function GetContainer() As IRecordComponentContainer
    Sub ValidatorInitialized(ByVal v As IValidatorComponent)
    Function ValidateData(ByVal v As Web.UI.WebControls.RecordControlCustomValidator) As Boolean
  End Interface
#End Region

  Public Interface ILoadsData
    Event LoadingData(ByVal sender As Object, ByVal e As CancelEventArgs)
    Event LoadedData(ByVal sender As Object, ByVal e As EventArgs)
  End Interface


End Namespace
