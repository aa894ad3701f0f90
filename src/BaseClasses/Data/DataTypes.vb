Option Strict On
Option Explicit On 

Imports System.Diagnostics
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports BaseClasses.Configuration.DatabaseConnection
Imports BaseClasses.Data.SqlProvider.AdapterMetaData
Imports BaseClasses.Resources
Imports BaseClasses.Utils.StringUtils

Namespace BaseClasses.Data
Public Class DataTypes

  '******************************************************************************************************
  '* This class should be the only source of database specific data types to be used by other class.
  '* All other class should convert a database specific data type to a system CLR generic data type 
  '* at their boundary and use the converted CLR data type.
  '* The types when boxed are expected to be the CLR defined types only. e.g. System.Int32 not System.OleDbType.Integer etc.
  '* Since this class bridges database type converting it to CLR type, it does contain tons of database r e f e r e n c e s.
  '* For convenience and code centralization, the class methods are mostly static.
  '* Also, some functions has two versions. One accepts the string representing the data type and the second accept
  '* the Enumerated System.OleDbType. The string version first converts the string to the OleDbType and then call
  '* the OleDbType version. Therefore this string version should not be used other than from the user interface
  '* where the user has typed something in.
  '******************************************************************************************************************

  Private Sub New()
  End Sub

#Region "1. Methods that convert a database specific data type to the system CLR generic data type"

  '*************************************************************************************************
  ' These are the input functions. i.e. functions that convert database specific data types
  ' to the system CLR generic types.
  '*************************************************************************************************

  '* Given a database specific string type name and the database server type, this function looks
  '* up the database specific data type and converts to System.TypeCode.
  '* It returns the System.TypeCode which could be boxed and used to retrieve value from data table.
  Public Shared Function DbTypeToSystemTypeCode(ByVal dbType As String, ByVal dbServerType As ServerType) As TypeCode
    ' Access uses the OLE DB name table. An unrecognised server type gives Object,
    ' whereas an unrecognised name under a known server gives String.
    Select Case dbServerType
      Case ServerType.MS_ACCESS
        Return OleDbTypeToSystemTypeCode(dbType)
      Case ServerType.MS_SQL_SERVER
        Return SqlDbTypeToSystemTypeCode(dbType)
      Case ServerType.ORACLE
        Return OracleDbTypeToSystemTypeCode(dbType)
      Case Else
        Return TypeCode.Object
    End Select
  End Function

  '* Given a database specific string type name and the database adapter type, this function looks
  '* up the database specific data type and converts to System.TypeCode.
  '* It returns the System.TypeCode which could be boxed and used to retrieve value from data table.
  Public Shared Function DbTypeToSystemTypeCode(ByVal dbType As String, ByVal adapterType As SQLAdapterType) As TypeCode
    Select Case adapterType
      Case SQLAdapterType.Access
        Return OleDbTypeToSystemTypeCode(dbType)
      Case SQLAdapterType.SQLServer, SQLAdapterType.MySQL
        ' MySQL's type names (int, varchar, decimal, datetime, ...) are those of this table.
        Return SqlDbTypeToSystemTypeCode(dbType)
      Case SQLAdapterType.Oracle
        Return OracleDbTypeToSystemTypeCode(dbType)
      Case Else
        Return TypeCode.Object
    End Select
  End Function

#Region "Helper functions that performs the database specific type to system type code conversion"

  ''' <summary>
  ''' Accepts OLE DB type names and Access designer names such as "yes/no" and "memo", compared in
  ''' lower case. Names not listed map to String.
  ''' </summary>
  Public Shared Function OleDbTypeToSystemTypeCode(ByVal dbType As String) As TypeCode
    ' 2.0 Change: Handle all OleDbTypes - http://www.connectionstrings.com/articles/show/14
    Select Case InvariantLCase(dbType)
      Case "bigint" : Return TypeCode.Int64
      Case "binary" : Return TypeCode.Object
      Case "boolean", "yes/no" : Return TypeCode.Boolean
      Case "bstr" : Return TypeCode.String
      Case "char" : Return TypeCode.String
      Case "currency" : Return TypeCode.Decimal
      Case "date", "date/time" : Return TypeCode.DateTime
      Case "dbdate" : Return TypeCode.DateTime
      Case "dbtime" : Return TypeCode.Object
      Case "dbtimestamp" : Return TypeCode.DateTime
      Case "decimal" : Return TypeCode.Decimal
      Case "double" : Return TypeCode.Double
      Case "guid", "replication id" : Return TypeCode.Object
      Case "integer", "long integer" : Return TypeCode.Int32
      Case "hyperlink" : Return TypeCode.String
      Case "longvarbinary", "ole object" : Return TypeCode.Object
      Case "longvarchar" : Return TypeCode.String
      Case "longvarwchar", "memo" : Return TypeCode.String
      Case "numeric" : Return TypeCode.Decimal
      Case "propvariant" : Return TypeCode.Object
      Case "single" : Return TypeCode.Single
      Case "smallint" : Return TypeCode.Int16
      ' OLE DB tinyint is the signed one-byte type, so it maps to SByte, while SQL Server tinyint
      ' maps to Byte.
      Case "tinyint" : Return TypeCode.SByte
      Case "unsignedbigint" : Return TypeCode.UInt64
      Case "unsignedint" : Return TypeCode.UInt32
      Case "unsignedsmallint" : Return TypeCode.UInt16
      Case "unsignedtinyint", "byte" : Return TypeCode.Byte
      Case "varbinary" : Return TypeCode.Object
      Case "varchar" : Return TypeCode.String
      Case "variant" : Return TypeCode.Object
      Case "varnumeric" : Return TypeCode.Decimal
      Case "varwchar", "text" : Return TypeCode.String
      Case "wchar" : Return TypeCode.String
      ' An unrecognised name cannot be told apart from a real string type by the result.
      Case Else : Return TypeCode.String   ' Since this function does not throw
    End Select
  End Function

  '* Given a string type name of the SqlDbType, the function looks up the Enumeration value
  '* based on SqlDbType enumeration and converts it to System.TypeCode.
  '* It returns the System.TypeCode which could be boxed and used to retrieve value from data table.
  Public Shared Function SqlDbTypeToSystemTypeCode(ByVal dbType As String) As TypeCode
    ' 2.0 Change: Handle all SqlDbTypes
    Select Case InvariantLCase(dbType)
      Case "bigint" : Return TypeCode.Int64
      Case "binary" : Return TypeCode.Object
      Case "bit" : Return TypeCode.Boolean
      Case "char" : Return TypeCode.String
      Case "datetime" : Return TypeCode.DateTime
      Case "decimal", "numeric" : Return TypeCode.Decimal
      Case "float" : Return TypeCode.Double
      Case "image" : Return TypeCode.Object
      Case "int" : Return TypeCode.Int32
      Case "money" : Return TypeCode.Decimal
      Case "nchar" : Return TypeCode.String
      Case "ntext" : Return TypeCode.String
      Case "nvarchar" : Return TypeCode.String
      Case "real" : Return TypeCode.Single
      Case "smalldatetime" : Return TypeCode.DateTime
      Case "smallint" : Return TypeCode.Int16
      Case "smallmoney" : Return TypeCode.Decimal
      Case "sql_variant", "variant" : Return TypeCode.Object
      Case "text" : Return TypeCode.String
      Case "timestamp" : Return TypeCode.Object
      ' SQL Server tinyint is unsigned, unlike OLE DB tinyint, which maps to SByte.
      Case "tinyint" : Return TypeCode.Byte
      Case "uniqueidentifier" : Return TypeCode.Object
      Case "varbinary" : Return TypeCode.Object
      Case "varchar" : Return TypeCode.String
      Case Else : Return TypeCode.String   ' Since this function does not throw
    End Select
  End Function

  '* Given a string type name of the OracleType, the function looks up the Enumeration value
  '* based on OracleType enumeration and converts it to System.TypeCode.
  '* It returns the System.TypeCode which could be boxed and used to retrieve value from data table.
  Public Shared Function OracleDbTypeToSystemTypeCode(ByVal dbType As String) As TypeCode
    ' Names are compared upper-case and must match whole. A name carrying precision, such as
    ' "TIMESTAMP(6)", or with extra spaces falls to String.
    Select Case InvariantUCase(dbType)
      Case "BFILE", "BLOB" : Return TypeCode.Object
      Case "CHAR" : Return TypeCode.String
      Case "CLOB" : Return TypeCode.String
      Case "DATE", "TIMESTAMP", "TIMESTAMP WITH TIME ZONE", "TIMESTAMP WITH LOCAL TIME ZONE" : Return TypeCode.DateTime
      Case "FLOAT" : Return TypeCode.Double
      ' The interval types follow ToOleDbType: day-to-second is kept as text (VarChar) and
      ' year-to-month as an integer (Integer). Keep the two maps in step.
      Case "INTERVAL DAY TO SECOND" : Return TypeCode.String
      Case "INTERVAL YEAR TO MONTH" : Return TypeCode.Int32
      Case "LONG RAW" : Return TypeCode.Object
      Case "NCHAR" : Return TypeCode.String
      Case "NCLOB" : Return TypeCode.String
      Case "NUMBER" : Return TypeCode.Decimal
      Case "NVARCHAR", "NVARCHAR2" : Return TypeCode.String
      Case "RAW" : Return TypeCode.Object
      Case "ROWID" : Return TypeCode.String
      Case "UROWID" : Return TypeCode.String
      Case "VARCHAR", "VARCHAR2" : Return TypeCode.String
      Case "XMLTYPE" : Return TypeCode.String
      Case Else : Return TypeCode.String   ' Since this function does not throw
    End Select
  End Function

#End Region

  '* Given the database specific string type name this method, looks up the type and
  '* returns true or false to indicate whether this database type's values are bounded
  '* to variant data table.
  Public Shared Function IsDbTypeVariant(ByVal dbType As String) As Boolean
    dbType = InvariantLCase(dbType)
    ' Only these two spellings count as variant.
    If dbType = "variant" OrElse dbType = "sql_variant" Then
      Return True
    End If
    Return False
  End Function

  '* Given a string type name of the SqlDbType this method checks whether the type
  '* is a Guid type in SQL Server.
  Public Shared Function IsDbTypeGuid(ByVal dbType As String) As Boolean
    dbType = InvariantLCase(dbType)
    ' UniqueIdentifier lowercases to "uniqueidentifier", and "replication id" is the Access name.
    ' Both sides are compared in lower case.
    If dbType = InvariantLCase(SqlDbType.UniqueIdentifier.ToString()) OrElse dbType = "replication id" Then
      Return True
    End If
    Return False
  End Function

  '* Given the database specific string type name, this method tells whether its values are
  '* Unicode text (national character types).
  Public Shared Function IsDbTypeUnicodeString(ByVal dbType As String) As Boolean
    Select Case InvariantLCase(dbType)
      Case "nchar", "nvarchar", "ntext", "nclob", "nvarchar2", "wchar", "varwchar", "longvarwchar", "bstr"
        Return True
    End Select
    Return False
  End Function

  '* Given the database specific string type name, this method tells whether it holds a time of
  '* day only.
  Public Shared Function IsDbTypeTime(ByVal dbType As String) As Boolean
    Return InvariantLCase(dbType) = "time"
  End Function

#End Region

#Region "2. Methods to generically process the System CLR generic data types"

  '*************************************************************************************************
  ' These functions works on the System CLR generic data types
  '*************************************************************************************************

  '* Returns true if the given type code represents a boolean data type.
  Public Shared Function IsTypeCodeBoolean(ByVal code As TypeCode) As Boolean
    If code = TypeCode.Boolean Then
      Return True
    Else
      Return False
    End If
  End Function

  '* Returns true if the given type code represents a System.Byte[], i.e. bits
  '* which is the Base Class Data Binary type.
  Public Shared Function IsTypeCodeBinary(ByVal code As TypeCode) As Boolean
    ' Every Object code counts as binary, including the guid, variant, dbtime and timestamp names
    ' that the maps above send to Object.
    If code = TypeCode.Object Then
      Return True
    Else
      Return False
    End If
  End Function

  '* Returns true if the given code represents numeric data type,
  '* which includes all but guid type.
  Public Shared Function IsTypeCodeNumeric(ByVal code As TypeCode) As Boolean
    ' Boolean, Char and Object codes are not numeric.
    Select Case code
      Case TypeCode.Byte, TypeCode.Decimal, TypeCode.Double, _
           TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, _
           TypeCode.SByte, TypeCode.Single, _
           TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
        Return True
      Case Else
        Return False
    End Select
  End Function

  '* Returns true if the given code represents date type
  Public Shared Function IsTypeCodeDateTime(ByVal code As TypeCode) As Boolean
    If code = TypeCode.DateTime Then
      Return True
    Else
      Return False
    End If
  End Function

  '* Returns true if the given code represents string type
  Public Shared Function IsTypeCodeString(ByVal code As TypeCode) As Boolean
    ' No map in this class yields Char; it is counted so that codes from elsewhere still test as
    ' string.
    If code = TypeCode.Char OrElse code = TypeCode.String Then
      Return True
    Else
      Return False
    End If
  End Function

  '* Maps the TypeCode to System Types.
  '* No support for System.DBNull type.
  Public Shared Function TypeCodeToType(ByVal code As TypeCode) As System.Type
    ' Empty and DBNull codes return Nothing, which callers must check before using the type.
    Select Case code
      Case TypeCode.Boolean : Return GetType(Boolean)
      Case TypeCode.Byte : Return GetType(Byte)
      Case TypeCode.Char : Return GetType(Char)
      Case TypeCode.DateTime : Return GetType(DateTime)
      Case TypeCode.Decimal : Return GetType(Decimal)
      Case TypeCode.Double : Return GetType(Double)
      Case TypeCode.Int16 : Return GetType(Int16)
      Case TypeCode.Int32 : Return GetType(Int32)
      Case TypeCode.Int64 : Return GetType(Int64)
      Case TypeCode.Object : Return GetType(Object)
      Case TypeCode.SByte : Return GetType(SByte)
      Case TypeCode.Single : Return GetType(Single)
      Case TypeCode.String : Return GetType(String)
      Case TypeCode.UInt16 : Return GetType(UInt16)
      Case TypeCode.UInt32 : Return GetType(UInt32)
      Case TypeCode.UInt64 : Return GetType(UInt64)
      Case Else
        Return Nothing
    End Select
  End Function

#End Region

#Region "3. Methods that convert from System CLR generic data types to database specific data types"

  '*************************************************************************************************
  ' These are the output functions. i.e. functions that convert CLR generic data types
  ' to database specific data types.
  '*************************************************************************************************

#Region "3.1. Sql Types"

  ' O1. SqlServer Enumerated Type
  Public Shared Function ToSqlDbType(ByVal s As String, ByVal bParseLenient As Boolean) As SqlDbType
    Dim result As SqlDbType
    ' SqlDbType has no member named Numeric or Sql_Variant, so these two SQL Server names are
    ' mapped before the parse. Every other name must match a SqlDbType member name, case ignored.
    If bParseLenient Then
      Dim janky As String = InvariantLCase(s)
      Select Case janky
        Case "numeric"
          Return SqlDbType.Decimal
        Case "sql_variant"
          Return SqlDbType.Variant
      End Select
    End If
    Try
      ' Enum.Parse also accepts a digit string and comma-separated names, so a value already given
      ' as an enum number parses too. An empty or unmatched name ends in the catch below.
      result = CType([Enum].Parse(GetType(SqlDbType), s, ignoreCase:=True), SqlDbType)
      Return result
    Catch e As Exception
      Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(SqlDbType)), "s", e)
    End Try
  End Function

  Public Shared Function DbTypeToSqlDbType(ByVal dbType As String) As SqlDbType
    Try
      Return ToSqlDbType(dbType, True)
    Catch e As Exception
      ' Callers catching ArgumentException still catch this, since ArgumentOutOfRangeException
      ' derives from it. The original exception survives only as text in the message, not as an
      ' inner exception.
      Throw New ArgumentOutOfRangeException("dbType", dbType, e.ToString())
    End Try
  End Function

#End Region

#Region "3.2. OleDb Types"

  '* Converts database type string to a OleDbType enumerated value.
  '* Note that the database type being passed in may already be a OleDbType enum value.
  Public Shared Function ToOleDbType(ByVal dbType As String, ByVal adapterType As SQLAdapterType, ByVal bParseLenient As Boolean) As OleDbType
    Dim result As OleDbType

    If bParseLenient Then
      Dim lenientDbTypeString As String = InvariantUCase(dbType)

      Select Case lenientDbTypeString
        '* Meta Data rules:
        Case "DBTYPE_I8"
          Return OleDbType.BigInt
        Case "DBTYPE_BINARY", "RAW"
          Return OleDbType.Binary
        Case "DBTYPE_BOOL", "BIT", "YES/NO"
          Return OleDbType.Boolean
        Case "DBTYPE_CHAR", "DBTYPE_STR"
          Return OleDbType.Char
        ' SQL Server and Access names are accepted alongside the DBTYPE_ names, so the same
        ' lenient table serves every adapter.
        Case "DBTYPE_CY", "MONEY", "SMALLMONEY"
          Return OleDbType.Currency
        Case "DBTYPE_DATE", "DATETIME", "SMALLDATETIME", "DATE/TIME"
          Return OleDbType.Date
        Case "DBTYPE_DBDATE"
          Return OleDbType.DBDate
        Case "DBTYPE_DBTIME"
          Return OleDbType.DBTime
        Case "DBTYPE_DBTIMESTAMP"
          Return OleDbType.DBTimeStamp
        Case "DBTYPE_DECIMAL"
          Return OleDbType.Decimal
        Case "DBTYPE_R8", "FLOAT"
          Return OleDbType.Double
        Case "DBTYPE_GUID", "UNIQUEIDENTIFIER", "REPLICATION ID"
          Return OleDbType.Guid
        Case "DBTYPE_I4", "INT", "LONG INTEGER"
          Return OleDbType.Integer
        Case "DBTYPE_LONGVARCHAR", "LONG", "CLOB"
          Return OleDbType.LongVarChar
        Case "DBTYPE_WLONGVARCHAR", "NTEXT", "MEMO", "NCLOB"   'in access MEMO seems to be 130 and 203.
          Return OleDbType.LongVarWChar
        Case "DBTYPE_NUMERIC"
          Return OleDbType.Numeric
        Case "NUMBER"
          Return OleDbType.VarNumeric
        Case "DBTYPE_PROP_VARIANT"
          Return OleDbType.PropVariant
        Case "DBTYPE_R4", "REAL"
          Return OleDbType.Single
        ' This Select runs before the enum parse, so "INTEGER" yields SmallInt here. The enum
        ' parse alone would give OleDbType.Integer, and OleDbTypeToSystemTypeCode maps "integer"
        ' to Int32.
        Case "DBTYPE_I2", "INTEGER"
          Return OleDbType.SmallInt
        Case "DBTYPE_I1"
          Return OleDbType.TinyInt
        Case "DBTYPE_UI8"
          Return OleDbType.UnsignedBigInt
        Case "DBTYPE_UI4"
          Return OleDbType.UnsignedInt
        Case "DBTYPE_UI2"
          Return OleDbType.UnsignedSmallInt
        Case "DBTYPE_UI1", "BYTE"
          Return OleDbType.UnsignedTinyInt
        ' Plain "VARCHAR" is not listed; it reaches VarChar through the enum parse below.
        Case "DBTYPE_VARCHAR", "VARCHAR2"
          Return OleDbType.VarChar
        Case "DBTYPE_VARIANT", "SQL_VARIANT"
          Return OleDbType.Variant
        Case "DBTYPE_WVARCHAR", "NVARCHAR", "NVARCHAR2"
          Return OleDbType.VarWChar
        Case "DBTYPE_WCHAR", "DBTYPE_WSTR", "NCHAR"
          Return OleDbType.WChar
        Case "HYPERLINK"
          Return OleDbType.WChar
        Case "IMAGE", "OLE OBJECT", "BLOB", "BFILE"
          Return OleDbType.LongVarBinary
        Case "LONG RAW"    '* added for oracle support.
          Return OleDbType.VarBinary
        Case "ROWID", "UROWID"
          Return OleDbType.VarChar
        Case "TEXT"
          ' Access TEXT maps to VarWChar and other adapters' TEXT to LongVarChar. This choice also
          ' decides whether the column counts as exportable and sortable.
          If adapterType = SQLAdapterType.Access Then
            Return OleDbType.VarWChar
          Else
            Return OleDbType.LongVarChar
          End If
        ' SQL Server's timestamp is a binary row version, while Oracle's is a date and time. For
        ' Access or any other adapter neither branch returns, so "TIMESTAMP" goes on to the strict
        ' parse below. No OleDbType member has that name, so an ArgumentException results.
        Case "TIMESTAMP"
          If adapterType = SQLAdapterType.SQLServer Then
            Return OleDbType.Binary
          ElseIf adapterType = SQLAdapterType.Oracle Then
            Return OleDbType.Date
          End If
        Case "TIMESTAMP WITH TIME ZONE", "TIMESTAMP WITH LOCAL TIME ZONE"
          Return OleDbType.Date
        Case "INTERVAL DAY TO SECOND"
          Return OleDbType.VarChar
        Case "INTERVAL YEAR TO MONTH"
          Return OleDbType.Integer
        Case "XMLTYPE"
          Return OleDbType.VarChar
      End Select
    End If

    Try
      result = CType([Enum].Parse(GetType(OleDbType), dbType, ignoreCase:=True), OleDbType)
      Return result
    Catch e As Exception
      Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(OleDbType)), "dbType", e)
    End Try
  End Function

  Public Shared Function DbTypeToOleDbType(ByVal dbType As String, ByVal dbServerType As ServerType) As OleDbType
    Dim result As OleDbType
    Try
      ' There is no Case Else. For any unlisted value no conversion runs, and
      ' result stays at its default, OleDbType.Empty (zero).
      Select Case dbServerType
        Case ServerType.MS_ACCESS
          result = ToOleDbType(dbType, adapterType:=SQLAdapterType.Access, bParseLenient:=True)
        Case ServerType.MS_SQL_SERVER
          result = ToOleDbType(dbType, adapterType:=SQLAdapterType.SQLServer, bParseLenient:=True)
          If result = OleDbType.Numeric Then  '* this is only for schema fill operations of the SqlClient Adapter bug.  The adapter
            result = OleDbType.Decimal        '  thinks the column is Numeric when it should be decimal.
          End If
        Case ServerType.ORACLE
          result = ToOleDbType(dbType, adapterType:=SQLAdapterType.Oracle, bParseLenient:=True)
      End Select
      Return result
    Catch e As Exception
      ' Every failure inside ToOleDbType surfaces here as ArgumentOutOfRangeException, with the
      ' original exception carried only as message text.
      Throw New ArgumentOutOfRangeException("dbType", dbType, e.ToString())
    End Try
  End Function

#End Region

#Region "3.3. OracleClient Types"

  '* Converts database type string to a OracleType enumerated value.
  Public Shared Function ToOracleType(ByVal s As String, ByVal bParseLenient As Boolean) As OracleType
    Dim result As OracleType
    Dim lenientDbTypeString As String
    If bParseLenient Then
      lenientDbTypeString = InvariantUCase(s)

      Select Case lenientDbTypeString
        '* Meta Data rules:
        Case "DATE"
          Return OracleType.DateTime
        Case "INTERVAL DAY TO SECOND"
          Return OracleType.IntervalDayToSecond
        Case "INTERVAL YEAR TO MONTH"
          Return OracleType.IntervalYearToMonth
        Case "LONG"
          Return OracleType.LongVarChar
        Case "LONG RAW"
          Return OracleType.LongRaw
        Case "NVARCHAR2"
          Return OracleType.NVarChar
        Case "TIMESTAMP WITH LOCAL TIME ZONE"
          Return OracleType.TimestampLocal
        Case "TIMESTAMP WITH TIME ZONE"
          Return OracleType.TimestampWithTZ
        Case "VARCHAR2"
          Return OracleType.VarChar
        Case "XMLTYPE"
          Return OracleType.VarChar
      End Select
    End If

    Try
      result = CType([Enum].Parse(GetType(OracleType), s, ignoreCase:=True), OracleType)
      Return result
    Catch e As Exception
      Throw New ArgumentException(RU.GetErrMsg_InvalidEnumValueString(GetType(OracleType)), "s", e)
    End Try
  End Function

  Public Shared Function DbTypeToOracleType(ByVal dbType As String) As OracleType
    ' Unlike the SqlDbType and OleDbType wrappers, a parse failure leaves as the ArgumentException
    ' from ToOracleType, not as ArgumentOutOfRangeException.
    Return ToOracleType(dbType, True)
  End Function

#End Region

#End Region

#Region "4. Methods to test specific properties of given CLR database type enumeration"

  '*************************************************************************************************
  ' These methods test if the given SQL, OleDb, Oralce type is exportable or not.
  '*************************************************************************************************

#Region "OLE DB import/export functions"

#Region "SQL"

  Public Shared Function IsValuesExportable(ByVal t As System.Data.SqlDbType) As Boolean
    Select Case t
      Case SqlDbType.Binary _
        , SqlDbType.Image _
        , SqlDbType.NText _
        , SqlDbType.Text _
        , SqlDbType.VarBinary _
        , SqlDbType.Variant
        Return False
      Case Else
        Return True
    End Select
  End Function

#End Region

#Region "OleDb"

  Public Shared Function IsValuesExportable(ByVal t As System.Data.OleDb.OleDbType) As Boolean
    ' Blob is not exportable.
    Select Case t
      Case OleDbType.Binary, OleDbType.VarBinary _
         , OleDbType.LongVarChar, OleDbType.LongVarWChar _
         , OleDbType.LongVarBinary _
         , OleDbType.PropVariant, OleDbType.Variant
        Return False

      Case Else
        Return True
    End Select
  End Function

#End Region

#Region "Oracle"

  Public Shared Function IsValuesExportable(ByVal t As System.Data.OracleClient.OracleType) As Boolean
    Select Case t
      Case OracleType.BFile, OracleType.Blob, OracleType.Clob, OracleType.LongRaw, OracleType.NClob, OracleType.Raw
        Return False
      Case Else
        Return True
    End Select
  End Function

  Public Shared Function IsValuesExportable(ByVal dbType As String, ByVal adapterType As SQLAdapterType) As Boolean
    Select Case adapterType
      Case SQLAdapterType.SQLServer
        Try
          If Not IsValuesExportable(ToSqlDbType(dbType, True)) Then
            Return False
          End If
        Catch ex As Exception
          ' A name that fails to parse reports not exportable.
          Return False
        End Try
      Case SQLAdapterType.Access
        Try
          ' Passing the Access adapter through matters here. "TEXT" then becomes VarWChar and
          ' counts as exportable, whereas the LongVarChar given for other adapters would not.
          If Not IsValuesExportable(ToOleDbType(dbType, adapterType, True)) Then
            Return False
          End If
        Catch ex As Exception
          Return False
        End Try
      Case SQLAdapterType.Oracle
        Try
          If Not IsValuesExportable(ToOracleType(dbType, True)) Then
            Return False
          End If
        Catch ex As Exception
          Return False
        End Try
    End Select
    ' An adapter type not listed above skips every check and reports exportable.
    Return True
  End Function

#End Region

#End Region

#Region "OLE DB sort functions"

#Region "SQL"
  Public Shared Function IsValuesSortable(ByVal t As System.Data.SqlDbType) As Boolean
    Select Case t
      Case SqlDbType.Binary _
        , SqlDbType.Image _
        , SqlDbType.NText _
        , SqlDbType.Text _
        , SqlDbType.VarBinary _
        , SqlDbType.Variant
        Return False
      Case Else
        Return True
    End Select
  End Function
#End Region

#Region "OleDb"

  ''' <summary>
  ''' The sortable sets equal the exportable sets for each provider.
  ''' </summary>
  Public Shared Function IsValuesSortable(ByVal t As System.Data.OleDb.OleDbType) As Boolean
    Select Case t
      Case OleDbType.Binary, OleDbType.VarBinary _
         , OleDbType.LongVarChar, OleDbType.LongVarWChar _
         , OleDbType.LongVarBinary _
         , OleDbType.PropVariant, OleDbType.Variant
        Return False

      Case Else
        Return True
    End Select
  End Function

#End Region

#Region "Oracle"
  Public Shared Function IsValuesSortable(ByVal t As System.Data.OracleClient.OracleType) As Boolean
    Select Case t
      Case OracleType.BFile, OracleType.Blob, OracleType.Clob, OracleType.LongRaw, OracleType.NClob, OracleType.Raw
        Return False
      Case Else
        Return True
    End Select
  End Function
#End Region

  Public Shared Function IsValuesSortable(ByVal dbType As String, ByVal adapterType As SQLAdapterType) As Boolean

    Select Case adapterType
      Case SQLAdapterType.SQLServer
        Try
          If Not IsValuesSortable(ToSqlDbType(dbType, True)) Then
            Return False
          End If
        Catch ex As Exception
          ' A name that fails to parse reports not sortable.
          Return False
        End Try
      Case SQLAdapterType.Access
        Try
          ' As with export, the Access adapter is passed so that "TEXT" becomes VarWChar, which
          ' counts as sortable.
          If Not IsValuesSortable(ToOleDbType(dbType, adapterType, True)) Then
            Return False
          End If
        Catch ex As Exception
          Return False
        End Try
      Case SQLAdapterType.Oracle
        Try
          If Not IsValuesSortable(ToOracleType(dbType, True)) Then
            Return False
          End If
        Catch ex As Exception
          Return False
        End Try
    End Select
    ' An adapter type not listed above skips every check and reports sortable.
    Return True
  End Function

#End Region

#End Region

End Class
End Namespace
