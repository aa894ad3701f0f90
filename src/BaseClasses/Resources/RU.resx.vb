' Looks up localized text and typed values for the base library through one lazily built resource
' manager. Every shared accessor first gets the singleton from GetInstance. It returns Nothing, or
' the type's default, when the singleton could not be built. Message enums become resource names
' through GetResourceName. Text lookups then go through GetInternalResourceValue, which asks a
' page object for the application's resx entry before falling back to the manager's base name.
' Typed getters instead read the manager directly and fall back to the ASP.NET global resource
' class "BaseClasses", while message helpers pass name/value pairs that GetStringWithNamedParams
' turns into positional format arguments.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Globalization
Imports System.Resources
Imports System.IO

Namespace BaseClasses.Resources

    Partial Public NotInheritable Class RU

        ''' <summary>
        ''' Set once in the constructor and only read afterwards through RM; every lookup shares it
        ''' through the singleton.
        ''' </summary>
        Private _RM As System.Resources.ResourceManager
        ''' <summary>
        ''' Lazily created singleton; it stays Nothing while construction keeps failing, and every
        ''' shared accessor checks for that.
        ''' </summary>
        Private Shared _Instance As RU = Nothing

#Region "MessageResourceKeys"

        ''' <summary>
        ''' Standard messages use the bare enum member name as the resource key, e.g.
        ''' StdMsg.MaskedPasswordText is looked up as "MaskedPasswordText".
        ''' </summary>
        Public Shared Overloads Function GetResourceName(key As StdMsg) As String
            Return key.ToString()
        End Function

        ''' <summary>
        ''' Error keys carry an "Err:" prefix, so ErrRes.InvalidFKValue is looked up as
        ''' "Err:InvalidFKValue"; renaming an enum member therefore changes the key it reads.
        ''' </summary>
        Public Shared Overloads Function GetResourceName(key As ErrRes) As String
            Return "Err:" + key.ToString()
        End Function

        ''' <summary>
        ''' Warning keys carry a "Warn:" prefix, e.g. WrnRes.MissingUrlParam becomes
        ''' "Warn:MissingUrlParam".
        ''' </summary>
        Public Shared Overloads Function GetResourceName(key As WrnRes) As String
            Return "Warn:" + key.ToString()
        End Function

#End Region

        Public ReadOnly Property RM() As System.Resources.ResourceManager
            Get
                Return Me._RM
            End Get
        End Property

        ''' <summary>
        ''' Private, so instances come only from GetInstance. Points the manager at the
        ''' App_GlobalResources folder under the application root, with base name BaseClasses.
        ''' </summary>
        Private Sub New()
            Dim resources As String = "BaseClasses"
            Dim rootFolder As String = ""
            ' MapPath needs a current request. Outside one, the exception is caught and the
            ' application's physical root folder is used instead.
            Try
                rootFolder = System.Web.HttpContext.Current.Server.MapPath(Configuration.ApplicationSettings.Current.AppRootPath)
            Catch ex As System.Exception
                rootFolder = HttpRuntime.AppDomainAppPath
            End Try
            ' Adds a trailing separator so the folder name can be appended directly. An empty root
            ' becomes the separator alone here.
            If Not (IsNothing(rootFolder) OrElse rootFolder.EndsWith(Path.DirectorySeparatorChar, StringComparison.InvariantCulture)) Then
                rootFolder = rootFolder + Path.DirectorySeparatorChar
            End If

            ' If both root lookups gave Nothing, the separator check above is skipped, and VB
            ' string concatenation treats Nothing as empty, so only the relative folder name
            ' remains.
            Dim resourceFolder As String = rootFolder + "App_GlobalResources"
            Me._RM = ResxResourceManager.Create(resources, resourceFolder, Nothing)
        End Sub

        ''' <summary>
        ''' Double-checked creation. The outer test skips the lock once the instance exists. The
        ''' inner test, under a lock on the RU type, stops two threads that both saw Nothing from
        ''' building two instances. A constructor exception is swallowed, so this returns Nothing
        ''' and the next call tries again.
        ''' </summary>
        Private Shared Function GetInstance() As RU
            If IsNothing(_Instance) Then
                SyncLock GetType(RU)
                    Try
                        If IsNothing(_Instance) = True Then _Instance = New RU
                    Catch ex As Exception
                        'not sure what to do here
                    End Try
                End SyncLock
            End If
            Return _Instance
        End Function

        ''' <summary>
        ''' Returns the shared manager, or Nothing when the singleton could not be created, so
        ''' callers must check the result.
        ''' </summary>
        Public Shared Function GetResourceManager() As ResourceManager
            Dim rui As RU = RU.GetInstance
            If IsNothing(rui) Then
                Return Nothing
            Else
                Return rui.RM
            End If
        End Function

        ''' <summary>
        ''' Shorter alias with the same result as GetResourceManager.
        ''' </summary>
        Public Shared Function GetRM() As ResourceManager
            Return RU.GetResourceManager
        End Function

        ''' <summary>
        ''' Returns the resource name of each StdMsg, ErrRes and WrnRes member whose message lookup
        ''' gives Nothing or throws. Names appear group by group in enum order, and an empty array
        ''' means every key resolved. Failures are recorded rather than raised, so one missing key
        ''' does not hide the others.
        ''' </summary>
        Public Shared Function ValidatePredefinedResources() As String()
            Dim keyNames As New ArrayList

            'we need to use reflection to load the values.
            Dim eValues As Array = [Enum].GetValues(GetType(RU.StdMsg))
            Dim eValue As RU.StdMsg
            For Each eValue In eValues
                Try
                    Dim msg As String = RU.GetStdMsg(eValue)
                    If IsNothing(msg) Then
                        keyNames.Add(RU.GetResourceName(eValue))
                    End If
                Catch ex As Exception
                    keyNames.Add(RU.GetResourceName(eValue))
                End Try
            Next

            ' Same check for error keys; the names reported here carry the Err: prefix.
            eValues = [Enum].GetValues(GetType(RU.ErrRes))
            Dim eeValue As RU.ErrRes
            For Each eeValue In eValues
                Try
                    Dim msg As String = RU.GetErrMsg(eeValue)
                    If IsNothing(msg) Then
                        keyNames.Add(RU.GetResourceName(eeValue))
                    End If
                Catch ex As Exception
                    keyNames.Add(RU.GetResourceName(eeValue))
                End Try
            Next

            ' Same check for warning keys; the names reported here carry the Warn: prefix.
            eValues = [Enum].GetValues(GetType(RU.WrnRes))
            Dim ewValue As RU.WrnRes
            For Each ewValue In eValues
                Try
                    Dim msg As String = RU.GetWrnMsg(ewValue)
                    If IsNothing(msg) Then
                        keyNames.Add(RU.GetResourceName(ewValue))
                    End If
                Catch ex As Exception
                    keyNames.Add(RU.GetResourceName(ewValue))
                End Try
            Next

            Return keyNames.ToArray(GetType(String))
        End Function

#Region "Standard Message Group"

        ''' <summary>
        ''' No culture is passed on, so the lookup runs in the thread's current UI culture.
        ''' </summary>
        Public Shared Overloads Function GetStdMsg(key As StdMsg) As String
            Return GetString(GetResourceName(key))
        End Function

        ''' <summary>
        ''' Looks the text up under the given culture; GetString switches the thread's UI culture
        ''' for the duration of the lookup.
        ''' </summary>
        Public Shared Overloads Function GetStdMsg(key As StdMsg, culture As CultureInfo) As String
            Return GetString(GetResourceName(key), culture)
        End Function

        ''' <summary>
        ''' Takes name/value pairs such as "Column", "Title" and fills them through
        ''' GetStringWithNamedParams in the current culture.
        ''' </summary>
        Private Shared Overloads Function GetStdMsg(key As StdMsg, ByVal ParamArray args() As Object) As String
            Return GetStringWithNamedParams(GetResourceName(key), Nothing, args)
        End Function

#End Region

#Region "Error Message Group"

        ''' <summary>
        ''' Error text in the thread's current UI culture.
        ''' </summary>
        Public Shared Overloads Function GetErrMsg(key As ErrRes) As String
            Return GetString(GetResourceName(key))
        End Function

        ''' <summary>
        ''' Error text under the given culture, through the same temporary culture switch in
        ''' GetString.
        ''' </summary>
        Public Shared Overloads Function GetErrMsg(key As ErrRes, culture As CultureInfo) As String
            Return GetString(GetResourceName(key), culture)
        End Function

        ''' <summary>
        ''' A call such as GetErrMsg(key, "Table", name) cannot match the CultureInfo overload, so
        ''' the strings bind to this ParamArray as name/value pairs.
        ''' </summary>
        Private Shared Overloads Function GetErrMsg(key As ErrRes, ByVal ParamArray args() As Object) As String
            Return GetStringWithNamedParams(GetResourceName(key), Nothing, args)
        End Function

#End Region

#Region "Warning Message Group"

        ''' <summary>
        ''' Warning text in the thread's current UI culture.
        ''' </summary>
        Public Shared Overloads Function GetWrnMsg(key As WrnRes) As String
            Return GetString(GetResourceName(key))
        End Function

        ''' <summary>
        ''' Warning text under the given culture.
        ''' </summary>
        Public Shared Overloads Function GetWrnMsg(key As WrnRes, culture As CultureInfo) As String
            Return GetString(GetResourceName(key), culture)
        End Function

        ''' <summary>
        ''' Name/value pairs for warnings, used by the MissingUrlParam helpers below.
        ''' </summary>
        Private Shared Overloads Function GetWrnMsg(key As WrnRes, ByVal ParamArray args() As Object) As String
            Return GetStringWithNamedParams(GetResourceName(key), Nothing, args)
        End Function

#End Region

#Region "Specific Error Messages"

        ''' <summary>
        ''' Each helper below passes fixed placeholder names, each followed by its value, to the
        ''' private ParamArray overload; here "Type" is paired with the result of
        ''' enumType.ToString().
        ''' </summary>
        Public Shared Function GetErrMsg_InvalidEnumValueString(enumType As System.Type) As String

            Return GetErrMsg(ErrRes.InvalidEnumValueString, _
                                        "Type", enumType.ToString())
        End Function


        Public Shared Function GetErrMsg_InvalidFKValue(key As Data.ForeignKey) As String

            Return GetErrMsg(ErrRes.InvalidFKValue, _
                                        "Key", key.ToString())
        End Function

        ''' <summary>
        ''' Reads column.Name, so a Nothing column raises NullReferenceException before any lookup;
        ''' the string overload below takes the name directly.
        ''' </summary>
        Public Shared Overloads Function GetErrMsg_InvalidColumnValue(column As Data.BaseColumn) As String

            Return GetErrMsg(ErrRes.InvalidColumnValue, _
                                        "Column", column.Name)

        End Function

        Public Shared Overloads Function GetErrMsg_InvalidColumnValue(columnName As String) As String

            Return GetErrMsg(ErrRes.InvalidColumnValue, _
                                        "Column", columnName)

        End Function

        ''' <summary>
        ''' Four arguments form two pairs: for a column named Title and a size of 50, the args are
        ''' Column, Title, CharNumber, "50", and the values keep that order.
        ''' </summary>
        Public Shared Function GetErrMsg_InvalidColumnSize(column As Data.BaseColumn, size As Integer) As String

            Return GetErrMsg(ErrRes.InvalidColumnValueSize, _
                                "Column", column.Name, _
                                "CharNumber", size.ToString())
        End Function

        ''' <summary>
        ''' t.Name fills the Table value; the deletion and update helpers below follow the same
        ''' shape with their own keys.
        ''' </summary>
        Public Shared Function GetErrMsg_TableDoesNotAllowNewRecords(t As BaseClasses.Data.TableDefinition) As String
            Return GetErrMsg(ErrRes.TableDoesNotAllowNewRecords, _
                "Table", t.Name)
        End Function

        Public Shared Function GetErrMsg_TableDoesNotAllowRecordDeletion(t As BaseClasses.Data.TableDefinition) As String
            Return GetErrMsg(ErrRes.TableDoesNotAllowRecordDeletion, _
                "Table", t.Name)
        End Function

        Public Shared Function GetErrMsg_TableDoesNotAllowRecordUpdate(t As BaseClasses.Data.TableDefinition) As String
            Return GetErrMsg(ErrRes.TableDoesNotAllowRecordUpdate, _
                "Table", t.Name)
        End Function

        Public Shared Function GetErrMsg_MissingConnectionString(connectionName As String) As String
            Return GetErrMsg(ErrRes.MissingConnectionString, _
                "ConnectionName", connectionName)

        End Function

        Public Shared Function GetErrMsg_RecordMissingFK(keyName As String) As String
            Return GetErrMsg(ErrRes.RecordMissingFK, _
                "Key", keyName)
        End Function

        Public Shared Function GetErrMsg_RecordMissingColumn(columnName As String) As String
            Return GetErrMsg(ErrRes.RecordMissingColumn, _
                "Column", columnName)
        End Function

        Public Shared Function GetErrMsg_InvalidRecordExpression(s As String) As String
            Return GetErrMsg(ErrRes.InvalidRecordExpression, _
                "Expression", s)
        End Function

        Public Shared Function GetErrMsg_InvalidRecordId(s As String) As String
            Return GetErrMsg(ErrRes.InvalidRecordId, _
                "ID", s)
        End Function

        ''' <summary>
        ''' Takes the table name as a string, unlike the TableDefinition helpers above.
        ''' </summary>
        Public Shared Function GetErrMsg_DbConcurrency_Table(ByVal tableName As String) As String
            Return GetErrMsg(ErrRes.DbConcurrency_Table, _
                "Table", tableName)
        End Function

        Public Shared Function GetErrMsg_DbConcurrency_RecordDeleted_Table(ByVal tableName As String) As String
            Return GetErrMsg(ErrRes.DbConcurrency_RecordDeleted_Table, _
                "Table", tableName)
        End Function

        ''' <summary>
        ''' Two pairs, ValueString then ValueFormat, so the values are passed in that order.
        ''' </summary>
        Public Shared Function GetErrMsg_InvalidValueForFormattedFvc(valueString As String, valueFormat As String) As String
            Return GetErrMsg(ErrRes.InvalidValueForFormattedFvc, _
                "ValueString", valueString, _
                "ValueFormat", valueFormat)
        End Function

#End Region

#Region "Specific Warning Messages"

        ''' <summary>
        ''' The warning helpers all use the ParamName placeholder and differ only in the key: the
        ''' plain, _Int or _Num variant.
        ''' </summary>
        Public Shared Function GetWrnMsg_MissingUrlParam(paramName As String) As String

            Return GetWrnMsg(WrnRes.MissingUrlParam, "ParamName", paramName)

        End Function

        Public Shared Function GetWrnMsg_MissingUrlParam_Int(paramName As String) As String

            Return GetWrnMsg(WrnRes.MissingUrlParam_Int, "ParamName", paramName)

        End Function

        Public Shared Function GetWrnMsg_MissingUrlParam_Num(paramName As String) As String

            Return GetWrnMsg(WrnRes.MissingUrlParam_Num, "ParamName", paramName)

        End Function

#End Region

#Region "GetString"

        ''' <summary>
        ''' The typed Nothing makes the target unambiguous: culture first, then the argument array
        ''' passed on as is.
        ''' </summary>
        Public Shared Overloads Function GetString(name As String, ByVal ParamArray args() As Object) As String
            Return GetString(name, CType(Nothing, CultureInfo), args)
        End Function

        ''' <summary>
        ''' Fills positional placeholders with String.Format when arguments are given, e.g. "Row
        ''' {0}" with 5 gives "Row 5". With no arguments the text comes back unformatted, so literal
        ''' braces survive. If the lookup finds nothing while arguments are given, String.Format
        ''' raises ArgumentNullException.
        ''' </summary>
        Public Shared Overloads Function GetString(name As String, culture As CultureInfo, ByVal ParamArray args() As Object) As String

            Dim rui As RU = RU.GetInstance
            If IsNothing(rui) Then
                Return Nothing
            End If

            Dim resourceValue = GetInternalResourceValue(name, rui)

            If args IsNot Nothing AndAlso args.Length > 0 Then
                Return String.Format(resourceValue, args)
            Else
                Return resourceValue
            End If

        End Function

        ''' <summary>
        ''' Delegates with a typed Nothing culture, so the lookup runs in whatever UI culture the
        ''' thread already has.
        ''' </summary>
        Public Shared Overloads Function GetString(name As String) As String
            Return GetString(name, CType(Nothing, CultureInfo))
        End Function

        ''' <summary>
        ''' Returns Nothing when the singleton is unavailable; otherwise it returns the lookup
        ''' result unformatted.
        ''' </summary>
        Public Shared Overloads Function GetString(name As String, culture As CultureInfo) As String
            Dim rui As RU = RU.GetInstance
            If IsNothing(rui) Then
                Return Nothing
            End If

            Dim resourceValue As String
            If culture Is Nothing Then
                resourceValue = GetInternalResourceValue(name, rui)
            Else
                ' The lookup takes no culture argument, so the requested culture can reach it only
                ' through the thread's UI culture. Finally restores the previous culture even if
                ' the lookup throws, so later code on this thread keeps its culture.
                Dim previousCulture As CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
                Try
                    System.Threading.Thread.CurrentThread.CurrentUICulture = culture
                    resourceValue = GetInternalResourceValue(name, rui)
                Finally
                    System.Threading.Thread.CurrentThread.CurrentUICulture = previousCulture
                End Try
            End If

            Return resourceValue
        End Function

        ''' <summary>
        ''' Turns name/value pairs into positional format arguments. For example, args Column,
        ''' Title, CharNumber, 50 give paramNames {Column, CharNumber} and params {Title, 50}. The
        ''' text passes through ReplaceNamedFormatSpecifiers with the names in pair order and is
        ''' then formatted with the values in that same order, so names and values share indexes.
        ''' </summary>
        Public Shared Function GetStringWithNamedParams(name As String, culture As CultureInfo, ByVal ParamArray args() As Object) As String

            Dim rui As RU = RU.GetInstance
            If IsNothing(rui) Then
                Return Nothing
            End If
            Dim resourceValue = GetInternalResourceValue(name, rui)

            If args IsNot Nothing AndAlso args.Length > 0 Then
                ' Pairs are required: an odd count, such as a trailing name with no value, throws
                ' before any formatting.
                If ((args.Length Mod 2) <> 0) Then
                    Throw New ArgumentOutOfRangeException("args", "args.Length Mod 2 <> 0")
                End If

                ' / is floating division in VB; with an even length the half is exact, and it only
                ' sets the initial capacity.
                Dim paramNames As ArrayList = New ArrayList(args.Length / 2)
                Dim params As ArrayList = New ArrayList(args.Length / 2)
                Dim i As Integer
                For i = 0 To args.Length - 1 Step 2
                    ' Names are trimmed, so " Column " and "Column" are treated alike; values are
                    ' kept exactly as given.
                    paramNames.Add(Trim(args(i)))
                    params.Add(args(i + 1))
                Next
                Dim formatStr As String = _
                    Utils.StringUtils.ReplaceNamedFormatSpecifiers(resourceValue, True, True, _
                        CType(paramNames.ToArray(GetType(String)), String()))
                Return String.Format(formatStr, params.ToArray())
            Else
                Return resourceValue
            End If

        End Function

        ''' <summary>
        ''' Looks first under the resx named by the ApplicationName setting, then under the
        ''' manager's base name. VB's = treats Nothing and an empty string as equal, so an empty
        ''' entry also triggers the fallback. A new BasePage is created for every lookup.
        ''' </summary>
        Private Shared Function GetInternalResourceValue(name As String, rui As RU) As String
            Dim resourceValue As String

            Dim appName As String = Configuration.ApplicationSettings.Current.GetAppSetting(Configuration.ApplicationSettings.ConfigurationKey.ApplicationName)
            Dim bp As New BaseClasses.Web.UI.BasePage
            resourceValue = bp.GetResxValue(appName, name)
            If resourceValue = Nothing Then
                Dim resourceFileName As String = rui.RM.BaseName.ToString()

                resourceValue = bp.GetResxValue(resourceFileName, name)
            End If
            Return resourceValue
        End Function

        ''' <summary>
        ''' A Nothing culture lets ResourceManager.GetObject use the thread's current UI culture;
        ''' the other typed single-argument getters below work the same way.
        ''' </summary>
        Public Shared Overloads Function GetBoolean(name As String) As Boolean
            Return GetBoolean(name, Nothing)
        End Function

        ''' <summary>
        ''' Reads the manager first and, when it has no entry, the ASP.NET global resource class
        ''' BaseClasses, ignoring any error there. The value is used only if the stored object is a
        ''' Boolean. A string "true", a missing entry or an unavailable singleton all give False.
        ''' </summary>
        Public Shared Overloads Function GetBoolean(name As String, culture As CultureInfo) As Boolean
            Dim defaultValue As Boolean = False
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Boolean Then
                    defaultValue = CBool(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetChar(name As String) As Char
            Return GetChar(name, Nothing)
        End Function

        ''' <summary>
        ''' Same lookup order as GetBoolean; anything that is not a stored Char, including a
        ''' one-letter string, returns Chr(0).
        ''' </summary>
        Public Shared Overloads Function GetChar(name As String, culture As CultureInfo) As Char
            Dim defaultValue As Char = Chr(0)
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Char Then
                    defaultValue = CChar(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetByte(name As String) As Byte
            Return GetByte(name, Nothing)
        End Function

        ''' <summary>
        ''' Only a boxed Byte is accepted: an Integer resource of 7 returns 0, because TypeOf checks
        ''' the boxed type, not whether the value would fit.
        ''' </summary>
        Public Shared Overloads Function GetByte(name As String, culture As CultureInfo) As Byte
            Dim defaultValue As Byte = 0
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Byte Then
                    defaultValue = CByte(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetShort(name As String) As Short
            Return GetShort(name, Nothing)
        End Function

        ''' <summary>
        ''' Short likewise: boxed Integer or Byte values fall through to 0.
        ''' </summary>
        Public Shared Overloads Function GetShort(name As String, culture As CultureInfo) As Short
            Dim defaultValue As Short = 0
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Short Then
                    defaultValue = CShort(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetInt(name As String) As Integer
            Return GetInt(name, Nothing)
        End Function

        ''' <summary>
        ''' Accepts only a boxed Integer; a resource stored as Long, or as the text "42", gives 0.
        ''' </summary>
        Public Shared Overloads Function GetInt(name As String, culture As CultureInfo) As Integer
            Dim defaultValue As Integer = 0
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Integer Then
                    defaultValue = CInt(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetLong(name As String) As Long
            Return GetLong(name, Nothing)
        End Function

        ''' <summary>
        ''' An Integer 5 requested here returns 0, since a boxed Integer is not a Long.
        ''' </summary>
        Public Shared Overloads Function GetLong(name As String, culture As CultureInfo) As Long
            Dim defaultValue As Long = 0
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Long Then
                    defaultValue = CLng(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetFloat(name As String) As Single
            Return GetFloat(name, Nothing)
        End Function

        ''' <summary>
        ''' Single only: a Double resource such as 1.5 yields 0.0 rather than being narrowed.
        ''' </summary>
        Public Shared Overloads Function GetFloat(name As String, culture As CultureInfo) As Single
            Dim defaultValue As Single = 0.0
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Single Then
                    defaultValue = CSng(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetDouble(name As String) As Double
            Return GetDouble(name, Nothing)
        End Function

        ''' <summary>
        ''' Double only: a Single or Decimal resource yields 0.0.
        ''' </summary>
        Public Shared Overloads Function GetDouble(name As String, culture As CultureInfo) As Double
            Dim defaultValue As Double = 0.0
            Dim rui As RU = RU.GetInstance

            If Not IsNothing(rui) Then
                Dim resourceObject As Object = rui.RM.GetObject(name, culture)
                If resourceObject Is Nothing Then
                    Try
                        resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                    Catch
                        'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                    End Try
                End If
                If TypeOf resourceObject Is Double Then
                    defaultValue = CDbl(resourceObject)
                End If
            End If

            Return defaultValue
        End Function

        Public Shared Overloads Function GetObject(name As String) As Object
            Return GetObject(name, Nothing)
        End Function

        ''' <summary>
        ''' Untyped variant with the same two-step lookup. It returns the raw object, or Nothing
        ''' when the singleton is missing or neither source has the name, and leaves type checks to
        ''' the caller.
        ''' </summary>
        Public Shared Overloads Function GetObject(name As String, culture As CultureInfo) As Object
            Dim rui As RU = RU.GetInstance

            If IsNothing(rui) Then
                Return Nothing
            End If

            Dim resourceObject As Object = rui.RM.GetObject(name, culture)

            If resourceObject Is Nothing Then
                Try
                    resourceObject = GetGlobalResourceObject("BaseClasses", name, culture)
                Catch
                    'of the global resource object fails for any reason, just eat the exception so that the default value is returned
                End Try
            End If

            Return resourceObject

        End Function

#End Region

    End Class

End Namespace
