' Defines the contract a relational data adapter fulfils: counting rows, reading record values,
' column values or statistics, exporting data, and inserting, updating and deleting records. Each
' operation is given a TableDefinition plus selection, join, filter, grouping and ordering objects
' rather than SQL text. The paged reads take startIndex and count and report the overall total
' through the ByRef totalCount argument, so callers pass an Integer variable to receive it. Writes
' pair a RecordValue with a Boolean array of change flags.
Imports System.Data.SqlTypes

Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Xml.Schema


Imports System.ComponentModel

Imports BaseClasses.Data.SqlProvider

Imports Drawing = System.Drawing
Imports System.Web.UI.WebControls


Namespace BaseClasses.Data

  Public Interface IRelationalDataAdapter


    Property ConnectionName() As String

    ReadOnly Property AdapterMetaData() As AdapterMetaData

    ''' <summary>
    ''' Returns the total as Long, while the paged reads below report their total as Integer.
    ''' </summary>
    Function GetCount(ByVal table As TableDefinition, _
              ByVal distinctSelection As SqlBuilderColumnSelection, _
              ByVal join As BaseFilter, _
              ByVal filter As BaseFilter) As Long

    ''' <summary>
    ''' Takes requested, working and distinct column selections separately; of the reads, only this
    ''' one has the fromDataSource flag.
    ''' </summary>
    Function GetRecordValues(ByVal table As TableDefinition, _
              ByVal requestedSelection As SqlBuilderColumnSelection, _
              ByVal workingSelection As SqlBuilderColumnSelection, _
              ByVal distinctSelection As SqlBuilderColumnSelection, _
              ByVal join As BaseFilter, _
              ByVal filter As BaseFilter, _
              ByVal groupBy As GroupBy, _
              ByVal sortOrder As OrderBy, _
              ByVal startIndex As Integer, ByVal count As Integer, _
              ByRef totalCount As Integer, ByVal fromDataSource As Boolean) As ArrayList

    Function GetColumnValues(ByVal table As TableDefinition, _
              ByVal requestedSelection As SqlBuilderColumnSelection, _
              ByVal workingSelection As SqlBuilderColumnSelection, _
              ByVal distinctSelection As SqlBuilderColumnSelection, _
              ByVal join As BaseFilter, _
              ByVal filter As BaseFilter, _
              ByVal groupBy As GroupBy, _
              ByVal sortOrder As OrderBy, _
              ByVal startIndex As Integer, ByVal count As Integer, _
              ByRef totalCount As Integer) As ArrayList

    ''' <summary>
    ''' Shares the paged-read parameters but returns one RecordValue instead of an ArrayList.
    ''' </summary>
    Function GetStatistic(ByVal table As TableDefinition, _
              ByVal requestedSelection As SqlBuilderColumnSelection, _
              ByVal workingSelection As SqlBuilderColumnSelection, _
              ByVal distinctSelection As SqlBuilderColumnSelection, _
              ByVal join As BaseFilter, _
              ByVal filter As BaseFilter, _
              ByVal groupBy As GroupBy, _
              ByVal sortOrder As OrderBy, _
              ByVal startIndex As Integer, ByVal count As Integer, _
              ByRef totalCount As Integer) As RecordValue


    ''' <summary>
    ''' The output is a String and format is a free String, so the accepted format values are fixed
    ''' by the implementation.
    ''' </summary>
    Function ExportRecordData(ByVal table As TableDefinition, _
              ByVal requestedSelection As SqlBuilderColumnSelection, _
              ByVal workingSelection As SqlBuilderColumnSelection, _
              ByVal distinctSelection As SqlBuilderColumnSelection, _
              ByVal join As BaseFilter, _
              ByVal filter As BaseFilter, _
              ByVal groupBy As GroupBy, _
              ByVal sortOrder As OrderBy, _
              ByVal startIndex As Integer, ByVal count As Integer, _
              ByRef totalCount As Integer, ByVal format As String) As String

    ''' <summary>
    ''' Returns the new record's key. columnsChanged carries one flag per value alongside recValue.
    ''' </summary>
    Function InsertRecord(ByVal table As TableDefinition, _
              ByVal recValue As RecordValue, _
              ByVal columnsChanged() As Boolean) As KeyValue

    Sub UpdateRecord(ByVal table As TableDefinition, _
              ByVal recordId As KeyValue, _
              ByVal recValue As RecordValue, _
              ByVal columnsChanged() As Boolean)

    ''' <summary>
    ''' Scoped by filter, sort order and a startIndex/count window, and it also reports a total
    ''' through ByRef totalCount like the reads.
    ''' </summary>
    Sub DeleteRecords(ByVal table As TableDefinition, _
              ByVal filter As BaseFilter, _
              ByVal sortOrder As OrderBy, _
              ByVal startIndex As Integer, ByVal count As Integer, _
              ByRef totalCount As Integer)
  End Interface
End Namespace
