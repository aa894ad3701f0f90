Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Collections
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports GalvaVik.Base
Imports GalvaVik.Base.Web
Imports GalvaVik.Base.Web.UI
Imports GalvaVik.Base.Configuration
Imports GalvaVik.Base.Data
Imports GalvaVik.Base.Utils

Namespace GalvaVik.Base.Utils

''' <summary>
''' Miscellaneous utility functions.
''' </summary>
Public Module MiscUtils

   ''' <summary>
   ''' Deep-copies a given object using serialization (actually, via
   ''' an in-memory stream). Note that this will only work if the object
   ''' is serializable.
   ''' </summary>
   Public Function CloneObject(ByVal obj As Object) As Object
        ' Nothing clones to Nothing. Any object in the graph that is not serializable makes
        ' BinaryFormatter throw SerializationException.
        If IsNothing(obj) Then
            Return Nothing
        End If
        Return DeserializeObject(SerializeObject(obj))
    End Function

   ''' <summary>
   ''' Serializes a given serializable object into an in-memory byte array.
   ''' </summary>
   Public Function SerializeObject(ByVal obj As Object) As Byte()
        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        formatter.Serialize(stream, obj)
        ' ToArray copies only the written bytes, not the stream's whole buffer.
        Return stream.ToArray()
   End Function

   ''' <summary>
   ''' Deserializes a byte array (obtained via <c>SerializeObject()</c>)
   ''' to an object that must then be casted appropriately.
   ''' </summary>
   Public Function DeserializeObject(ByVal bytes() As Byte) As Object
        Dim stream As New MemoryStream(bytes)
        Dim formatter As New BinaryFormatter()
        Return formatter.Deserialize(stream)
   End Function

   Private Function GetEventLog(ByVal logName As String) As EventLog
        Try
            Const MachineName = "ASP.NET 1.0.3705.288"
            Return New EventLog(EventLog.LogNameFromSourceName(MachineName, ""), ".", MachineName)
        Catch e As Exception
            Try
                Dim msg As String = "Unable to create EventLog object (" & logName & ")." & vbNewLine & e.ToString()
                Dim eventLog As New EventLog()
                eventLog.Source = "Platform" 'Any source from a registered event source
                eventLog.WriteEntry(msg, EventLogEntryType.Error)
            Finally
                Throw e
            End Try
        End Try
    End Function

   Private Function GetGalvaVikEventLog() As EventLog
      Return New EventLog("", ".", "GalvaVik")
   End Function

   Public Sub LogGalvaVikEvent(ByVal message As String, ByVal type As EventLogEntryType)
      ' The comparison ignores case, so "True" and "TRUE" turn logging on. Any other value turns
      ' it off.
      If StringUtils.InvariantLCase(ApplicationSettings.Current.LogEvents) <> "true" Then
         Return
      End If

      'Log the information into the Windows event log
      Try
         ' This names the assembly holding this module, not the calling web application.
         Dim appName As String = Assembly.GetExecutingAssembly().GetName().Name
         Dim version As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
         Dim msg As String = message & vbNewLine & appName & ", version " & version
         ' The log name is empty, so the target log is taken from the registration of the
         ' "GalvaVik" source.
         Dim evlog As System.Diagnostics.EventLog = GetGalvaVikEventLog()
         ' The two leading blank lines separate the message from the text Windows puts before it
         ' in the event viewer.
         msg = vbNewLine & vbNewLine & msg
         Try
            evlog.WriteEntry(msg, type)
         Finally
            evlog.Dispose()
         End Try
      Catch e As Exception
         ' If we are seeing the same error repeatedly and this is 
         ' "LogEvents : True", then this error indicates that the 
         ' account running the webserver does not have permission
         ' to write to the GalvaVik event log. To solve this problem, 
         ' log on as the user running the webserver, then go into
         ' GalvaVik.config in GalvaVik/Projects/[ProjectName] and 
         ' set LogEvents to False.
      End Try
   End Sub

   Public Sub LogGalvaVikLoginEvent(ByVal message As String, ByVal type As EventLogEntryType, ByVal category As Short)
      ' Do nothing
   End Sub

   Public Sub RegisterJScriptAlert(ByVal sourceControl As Control, ByVal scriptKey As String, ByVal messageString As String, ByVal bDoNotEncodeMessage As Boolean, ByVal bEmitAtTopOfForm As Boolean)
      ' The flag is inverted here, so the default of False gives an HTML-encoded message.
      Dim script As String = AspxTextWriter.CreateJScriptAlertScript(messageString, Not bDoNotEncodeMessage)
      ' A client script block is written near the top of the form. A startup script is written at
      ' its end, after the form's controls, so the alert shows once the page has loaded. A key
      ' already registered on the page keeps its first script.
      If bEmitAtTopOfForm Then
         sourceControl.Page.RegisterClientScriptBlock(scriptKey, script)
      Else
         sourceControl.Page.RegisterStartupScript(scriptKey, script)
      End If
   End Sub

   Public Sub RegisterJScriptAlert(ByVal sourceControl As Control, ByVal scriptKey As String, ByVal messageString As String)
      RegisterJScriptAlert(sourceControl, scriptKey, messageString, False, False)
   End Sub

   ''' <summary>
   ''' Throws ArgumentNullException when c or typeOfParent is Nothing. A Nothing containerOfParent
   ''' means the whole page. Returns Nothing when c is not inside the container or no control on the
   ''' path has the exact type.
   ''' </summary>
   Friend Function GetOuterMostParent(ByVal c As Control, ByVal typeOfParent As Type, ByVal containerOfParent As Control) As Control
      If IsNothing(c) Then
         Throw New ArgumentNullException("c")
      End If
      If IsNothing(typeOfParent) Then
         Throw New ArgumentNullException("typeOfParent")
      End If

      If IsNothing(containerOfParent) Then
         containerOfParent = c.Page
      End If

      ' The trailing ":" stops a sibling with a longer ID from matching by prefix. "Form10:x" is
      ' not inside "Form1". The Page has an empty UniqueID, so any control counts as inside it.
      If containerOfParent.UniqueID.Length > 0 AndAlso Not c.UniqueID.StartsWith(containerOfParent.UniqueID & ":") Then
         Return Nothing
      End If

      Dim subControlUniqueIDs() As String
      If containerOfParent.UniqueID.Length > 0 Then
         ' Skips the container's own ID and the separator. Container "Form1" with c =
         ' "Form1:Grid:_ctl2:Name" gives segments Grid, _ctl2, Name, which are walked top-down.
         subControlUniqueIDs = c.UniqueID.Substring(containerOfParent.UniqueID.Length + 1).Split(":".ToCharArray())
      Else
         subControlUniqueIDs = c.UniqueID.Split(":".ToCharArray())
      End If

      Dim subC As Control
      Dim current As Control = containerOfParent
      ' Walks downward from the container, so the first match is the outermost one. Type equality
      ' is exact, so subclasses of typeOfParent are not matched. c itself is returned when no
      ' ancestor matches and its own type does.
      For Each id As String In subControlUniqueIDs
         subC = current.FindControl(id)
         If IsNothing(subC) Then
            Return Nothing
         ElseIf subC.GetType().Equals(typeOfParent) Then
            Return subC
         Else
            current = subC
         End If
      Next
      Return Nothing
   End Function

   Friend Function GetFieldValueComponentContainer(ByVal c As Control) As IFieldValueComponentContainer
      While Not IsNothing(c)
         ' c itself is tested first, and the climb uses only control parents, never the binding
         ' hierarchy.
         If TypeOf c Is IFieldValueComponentContainer Then
            Return c
         End If
         c = c.Parent
      End While
      Return Nothing
   End Function

   Friend Function GetRecordComponentContainer(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As IRecordComponentContainer
      While Not IsNothing(c)
         ' c itself counts as a match.
         If TypeOf c Is IRecordComponentContainer Then
            Return c
         End If
         If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
            c = CType(c, IDataBoundComponent).BindingHierarchyParent
         Else
            c = c.Parent
         End If
      End While
      Return Nothing
   End Function

   Friend Function GetRecordComponent(ByVal c As Control) As IRecordComponent
      ' Climbs control parents only and ignores the binding hierarchy.
      Return GetRecordComponent(c, False)
   End Function

   Friend Function GetRecordComponent(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As IRecordComponent
      While Not IsNothing(c)
         If TypeOf c Is IRecordComponent Then
            Return CType(c, IRecordComponent)
         End If
         If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
            c = CType(c, IDataBoundComponent).BindingHierarchyParent
         Else
            c = c.Parent
         End If
      End While
      Return Nothing
   End Function

   Friend Function GetTableComponent(ByVal c As Control) As ITableComponent
      ' Climbs control parents only and ignores the binding hierarchy.
      Return GetTableComponent(c, False)
   End Function

   Friend Function GetTableComponent(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As ITableComponent
      While Not IsNothing(c)
         If TypeOf c Is ITableComponent Then
            Return CType(c, ITableComponent)
         End If
         If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
            c = CType(c, IDataBoundComponent).BindingHierarchyParent
         Else
            c = c.Parent
         End If
      End While
      Return Nothing
   End Function

   Friend Function GetEventConsumerComponent(ByVal c As Control) As IEventConsumer
      While Not IsNothing(c)
         ' c itself is tested first, and the climb uses only control parents.
         If TypeOf c Is IEventConsumer Then
            Return c
         End If
         c = c.Parent
      End While
      Return Nothing
   End Function

   Friend Function GetEventConsumerComponent(ByVal producer As Control, ByVal consumerId As String) As IEventConsumer
      If Not IsNothing(producer) Then
         Dim c As Control = producer
         Do
            ' The first ancestor with this ID decides the result. If it is not an IEventConsumer,
            ' Nothing is returned and the page-wide search below is never tried. The producer
            ' itself is tested first.
            If c.ID = consumerId Then
               If TypeOf c Is IEventConsumer Then
                  Return c
               Else
                  Return Nothing
               End If
            End If
            c = c.Parent
         Loop While Not IsNothing(c)

         ' Only reached when no ancestor has the ID. The page must derive from BasePage, or the
         ' cast throws InvalidCastException.
         c = CType(producer.Page, GalvaVik.Base.Web.UI.BasePage).FindControlInPage(consumerId)
         If Not IsNothing(c) AndAlso TypeOf c Is IEventConsumer Then
            Return c
         End If
      End If
      Return Nothing
   End Function

   Friend Function GetRecordSource(ByVal c As Control, ByVal controlToFindId As String) As IRecordSource
      ' Returns the first match that is an IRecordSource, in the order FindControlsByID produces.
      ' Controls with the same ID that are not record sources are passed over.
      For Each ctrl As Control In FindControlsByID(c, controlToFindId)
         If TypeOf ctrl Is IRecordSource Then
            Return CType(ctrl, IRecordSource)
         End If
      Next

      Return Nothing
   End Function

   Friend Function GetRecordSource(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean, ByVal table As TableAccess) As IRecordSource
      While Not IsNothing(c)
         If TypeOf c Is IRecordSource Then
            Dim rs As IRecordSource = CType(c, IRecordSource)
            ' A Nothing table accepts the nearest record source. Otherwise sources bound to other
            ' tables are skipped and the climb continues. GetRecord(False) is called on every
            ' record source passed on the way.
            If IsNothing(table) OrElse table.Equals(rs.GetRecord(False).TableAccess) Then
               Return rs
            End If
         End If
         ' When following the binding hierarchy, an IDataBoundComponent's binding parent replaces
         ' its control parent. This can lead outside the control tree's own ancestors.
         If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
            c = CType(c, IDataBoundComponent).BindingHierarchyParent
         Else
            c = c.Parent
         End If
      End While
      Return Nothing
   End Function

   Friend Function GetRecordSource(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean, ByVal tableType As TableDefinition.TableTypes) As IRecordSource
      While Not IsNothing(c)
         If TypeOf c Is IRecordSource Then
            Dim rs As IRecordSource = CType(c, IRecordSource)
            ' There is no Nothing check on the record, its TableAccess or its TableDefinition
            ' here. Unlike the overload above, every record source met must have all three.
            If rs.GetRecord(False).TableAccess.TableDefinition.TableType = tableType Then
               Return rs
            End If
         End If
         If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
            c = CType(c, IDataBoundComponent).BindingHierarchyParent
         Else
            c = c.Parent
         End If
      End While
      Return Nothing
   End Function

   Friend Function GetTableSource(ByVal c As Control, ByVal bFollowBindingHierarchy As Boolean) As ITableSource
      While Not IsNothing(c)
         ' Returns the nearest ITableSource, including c itself.
         If TypeOf c Is ITableSource Then
            Return c
         End If
         If bFollowBindingHierarchy AndAlso TypeOf c Is IDataBoundComponent Then
            c = CType(c, IDataBoundComponent).BindingHierarchyParent
         Else
            c = c.Parent
         End If
      End While
      Return Nothing
   End Function

   ' Do a tree traversal of Controls, calling UpdateData() on each IDataUpdater found.
   ' The children of an IDataUpdater are not visited; it does the updating for them.
   Friend Sub UpdateDataHelper(ByVal c As Control)

      ' An IDataUpdater is trusted to update its whole subtree, so nested updaters below it are
      ' not called from here.
      If TypeOf c Is IDataUpdater Then
            CType(c, IDataUpdater).UpdateData()
      Else
         For Each ctrl As Control In c.Controls
            UpdateDataHelper(ctrl)
         Next
      End If
   End Sub

   ''' <summary>
   ''' Returns the first HtmlForm found in the children heirarchy of this container. 
   ''' Null is returned if no form can be found.
   ''' </summary>
   Public Function GetHtmlForm(ByVal c As Control) As HtmlForm
      ' All direct children are checked before any descent, so a form closer to c wins over one
      ' deeper in an earlier child.
      For Each subC As Control In c.Controls
         If TypeOf subC Is HtmlForm Then
            Return CType(subC, HtmlForm)
         End If
      Next
      For Each subC As Control In c.Controls
         Dim form As HtmlForm = GetHtmlForm(subC)
         If Not IsNothing(form) Then
            Return form
         End If
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' An improvement over Control.FindControl(), this function looks for the control
   ''' with the specified unique id, whether or not it lies in a different context.
   ''' </summary> 
   Public Function FindControlsByID(ByVal container As Control, ByVal id As String) As Control()
      Dim result As New ArrayList()
      Dim c As Control
      ' The direct hit comes first, then hits inside each nested naming container in depth-first
      ' order. An empty array means no control with this ID was found.
      c = container.FindControl(id)
      If Not IsNothing(c) Then
         result.Add(c)
      End If
      Dim list As New ArrayList
      FindContainedNamingContainers(container, True, list)
      For Each container2 As Control In list
         c = container2.FindControl(id)
         If Not IsNothing(c) Then
            result.Add(c)
         End If
      Next
      Return CType(result.ToArray(GetType(Control)), Control())
   End Function

   ''' <summary>
   ''' Finds all naming containers in controls contained within <c>c</c>, looking all the way
   ''' down in the hierarchy if <c>bRecursive</c> is set to true. Each time a naming container
   ''' is found, it is added to the end of <c>list</c>.
   ''' </summary> 
   Public Sub FindContainedNamingContainers(ByVal c As Control, ByVal bRecursive As Boolean, ByVal list As IList)
      For Each subC As Control In c.Controls
         If TypeOf subC Is INamingContainer Then
            list.Add(subC)
         End If
         If bRecursive Then
            FindContainedNamingContainers(subC, True, list)
         End If
      Next
   End Sub


   ''' <summary>
   ''' Returns the control that triggered the postback if one was triggered, or null 
   ''' if this was not a postback.
   ''' </summary>
   Function GetPostBackEventTarget(ByVal p As System.Web.UI.Page) As Control
      Dim c As Control
      ' __EVENTTARGET is filled by the __doPostBack script. Plain submit buttons leave it empty,
      ' so Nothing can be returned on a postback too.
      Dim target As String = p.Request.Params.Get("__EVENTTARGET")
      If Not IsNothing(target) Then
         c = p.FindControl(target)
      End If
      Return c
   End Function


   ' WORKAROUNDS below - they are IIFFs (immediate inline functions), with manual overloads expanded for ArrayList,
   ' Array, arrays, custom objects. Otherwise, they would be resolved to System.Object.

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As Object, ByVal falsePart As Object) As Object
      ' Both parts are evaluated before the call, so neither can guard the other. IIff(x Is
      ' Nothing, 0, x.Length) still fails when x is Nothing.
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As ArrayList, ByVal falsePart As ArrayList) As ArrayList
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As Control, ByVal falsePart As Control) As Control
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [Array], ByVal falsePart As [Array]) As [Array]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As [Object], ByVal falsePart() As [Object]) As [Object]()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Boolean, ByVal falsePart() As Boolean) As Boolean()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Byte, ByVal falsePart() As Byte) As Byte()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Char, ByVal falsePart() As Char) As Char()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As DateTime, ByVal falsePart() As DateTime) As DateTime()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Decimal, ByVal falsePart() As Decimal) As Decimal()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Double, ByVal falsePart() As Double) As Double()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Short, ByVal falsePart() As Short) As Short()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Integer, ByVal falsePart() As Integer) As Integer()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Long, ByVal falsePart() As Long) As Long()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As SByte, ByVal falsePart() As SByte) As SByte()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As Single, ByVal falsePart() As Single) As Single()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As String, ByVal falsePart() As String) As String()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As TimeSpan, ByVal falsePart() As TimeSpan) As TimeSpan()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As UInt16, ByVal falsePart() As UInt16) As UInt16()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As UInt32, ByVal falsePart() As UInt32) As UInt32()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart() As UInt64, ByVal falsePart() As UInt64) As UInt64()
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As Boolean, ByVal falsePart As Boolean) As Boolean
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [Byte], ByVal falsePart As [Byte]) As [Byte]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [Char], ByVal falsePart As [Char]) As [Char]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As DateTime, ByVal falsePart As DateTime) As DateTime
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [Decimal], ByVal falsePart As [Decimal]) As [Decimal]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [Double], ByVal falsePart As [Double]) As [Double]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As Short, ByVal falsePart As Short) As Short
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As Integer, ByVal falsePart As Integer) As Integer
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As Long, ByVal falsePart As Long) As Long
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [SByte], ByVal falsePart As [SByte]) As [SByte]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [Single], ByVal falsePart As [Single]) As [Single]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As [String], ByVal falsePart As [String]) As [String]
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As TimeSpan, ByVal falsePart As TimeSpan) As TimeSpan
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As UInt16, ByVal falsePart As UInt16) As UInt16
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As UInt32, ByVal falsePart As UInt32) As UInt32
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As UInt64, ByVal falsePart As UInt64) As UInt64
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlBinary, ByVal falsePart As SqlTypes.SqlBinary) As SqlTypes.SqlBinary
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlBoolean, ByVal falsePart As SqlTypes.SqlBoolean) As SqlTypes.SqlBoolean
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlByte, ByVal falsePart As SqlTypes.SqlByte) As SqlTypes.SqlByte
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlDateTime, ByVal falsePart As SqlTypes.SqlDateTime) As SqlTypes.SqlDateTime
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlDecimal, ByVal falsePart As SqlTypes.SqlDecimal) As SqlTypes.SqlDecimal
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlDouble, ByVal falsePart As SqlTypes.SqlDouble) As SqlTypes.SqlDouble
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlGuid, ByVal falsePart As SqlTypes.SqlGuid) As SqlTypes.SqlGuid
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlInt16, ByVal falsePart As SqlTypes.SqlInt16) As SqlTypes.SqlInt16
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlInt32, ByVal falsePart As SqlTypes.SqlInt32) As SqlTypes.SqlInt32
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlInt64, ByVal falsePart As SqlTypes.SqlInt64) As SqlTypes.SqlInt64
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlMoney, ByVal falsePart As SqlTypes.SqlMoney) As SqlTypes.SqlMoney
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlSingle, ByVal falsePart As SqlTypes.SqlSingle) As SqlTypes.SqlSingle
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary>If b is true, returns truePart, else falsePart.</summary>
   Public Function IIff(ByVal b As Boolean, ByVal truePart As SqlTypes.SqlString, ByVal falsePart As SqlTypes.SqlString) As SqlTypes.SqlString
      If b Then
         Return truePart
      Else
         Return falsePart
      End If
   End Function

   ''' <summary> Returns the maximum of two DateTime values.</summary>
   Public Function Max(ByVal val1 As DateTime, ByVal val2 As DateTime) As DateTime
      If val1 > val2 Then
         Return val1
      Else
         Return val2
      End If
   End Function

   ''' <summary> Returns the minimum of two DateTime values.</summary>
   Public Function Min(ByVal val1 As DateTime, ByVal val2 As DateTime) As DateTime
      If val1 < val2 Then
         Return val1
      Else
         Return val2
      End If
   End Function

   ''' <summary>
   ''' Returns long or 64 bit integer representation of underlying value
   ''' </summary>
   Public Function ToInt64(ByVal o As SqlTypes.SqlInt64) As Int64
      ' A null SqlInt64 has no value to return, so it throws instead of giving zero.
      If IsNothing(o) OrElse o.IsNull Then
         Throw New ArgumentNullException
      End If
      Return CType(o, Int64)
   End Function

   ''' <summary>
   ''' Returns a SqlInt64 which contains information from o
   ''' </summary>
   ''' <exception cref="ArgumentOutOfRangeException">If o cannot be encoded in the Int64 range.</exception>
   Public Function ToSqlInt64(ByVal o As String) As SqlTypes.SqlInt64
      If IsNothing(o) OrElse o = "" Then
         Return SqlTypes.SqlInt64.Null
      Else
         ' CLng rounds rather than truncates, using banker's rounding. "2.5" gives 2 and "3.5"
         ' gives 4. Nothing or "" gives SqlInt64.Null, not zero.
         Return New SqlTypes.SqlInt64(CLng(o))
      End If
   End Function

   ''' <summary>
   ''' Returns decimal representation of underlying value
   ''' </summary>
   Public Function ToDecimal(ByVal o As SqlTypes.SqlDecimal) As [Decimal]
      ' A null SqlDecimal throws instead of giving zero.
      If IsNothing(o) OrElse o.IsNull Then
         Throw New ArgumentNullException
      End If
      Return CType(o, [Decimal])
   End Function

   ''' <summary>
   ''' Returns a SqlDecimal with the given precision and scale which contains the value of o
   ''' </summary>
   ''' <exception cref="ArgumentOutOfRangeException">If a loss of information is detected</exception>
   Public Function ToSqlDecimal(ByVal o As [Decimal], ByVal precision As Short, ByVal scale As Short) As SqlTypes.SqlDecimal
      Dim value As SqlTypes.SqlDecimal
      Dim converted As SqlTypes.SqlDecimal
      ' Rejects any value with more fractional digits than scale. Decimal.Round uses banker's
      ' rounding, so 1.235 at scale 2 becomes 1.24, which differs from 1.235 and throws. Trailing
      ' zeros pass, since 1.20 equals 1.2.
      If o <> [Decimal].Round(o, scale) Then
         Throw New ArgumentOutOfRangeException("o", o, "value cannot be converted without loss of data")
      End If

      Dim truncated As Boolean = False
      Try
         ' The value is already exact at this scale, so rounding here only fixes its scale.
         ' ConvertToPrecScale then fails with SqlTruncateException when the integer digits do not
         ' fit. For example, 123.45 needs precision 5, so precision 4 with scale 2 cannot hold it.
         value = New SqlTypes.SqlDecimal([Decimal].Round(o, scale))
         converted = SqlTypes.SqlDecimal.ConvertToPrecScale(value, precision, scale)
      Catch ex As SqlTypes.SqlTruncateException
         truncated = True
      End Try

      ' Both a truncation and any change seen by the equality check end in the same
      ' ArgumentOutOfRangeException below. Callers therefore only need to handle one exception
      ' type.
      If Not truncated Then
         If SqlTypes.SqlDecimal.Equals(value, converted).IsTrue Then
            Return converted
         End If
      End If
      Throw New ArgumentOutOfRangeException("o", o, "value cannot be converted without loss of data")
   End Function

   ''' <summary>
   ''' Returns a SqlDecimal with the given precision and scale which contains information from o
   ''' </summary>
   Public Function ToSqlDecimal(ByVal o As String, ByVal precision As Short, ByVal scale As Short) As SqlTypes.SqlDecimal
      If IsNothing(o) OrElse o = "" Then
         Return SqlTypes.SqlDecimal.Null
      End If
      ' Nothing or "" gives SqlDecimal.Null. Otherwise CDec parses using the current culture
      ' before the precision and scale checks.
      Return ToSqlDecimal(CDec(o), precision, scale)
   End Function

   ''' <summary>
   ''' Returns value of the string encoded as a SqlDouble.
   ''' </summary>
   Public Function ToSqlDouble(ByVal o As String) As SqlTypes.SqlDouble
      If IsNothing(o) OrElse o = "" Then
         Return SqlTypes.SqlDouble.Null
      End If

      Dim ret As SqlTypes.SqlDouble
      Try
         ' Any parse failure, including overflow, is rethrown as ArgumentOutOfRangeException
         ' carrying the original text.
         ret = SqlTypes.SqlDouble.Parse(o)
      Catch
         Throw New ArgumentOutOfRangeException("o", o, Nothing)
      End Try
      Return ret
   End Function

   ''' <summary>
   ''' Returns DateTime representation of underlying value
   ''' </summary>
   ''' <remarks>
   ''' throws ArgumentNullException if o is Nothing or null
   ''' throws ArgumentOutOfRangeException if the object was a SqlDateTime but has a value that can't
   ''' be represented by a .Net DateTime instance.
   ''' </remarks>
   Public Function ToDateTime(ByVal o As SqlTypes.SqlDateTime) As DateTime
      ' A null SqlDateTime throws instead of giving DateTime.MinValue.
      If IsNothing(o) OrElse o.IsNull Then
         Throw New ArgumentNullException
      End If
      Return CType(o, DateTime)
   End Function

   ''' <summary>
   ''' Returns the SqlDateTime equivalent of o:
   ''' Null if o = to the value of DateTime.MinValue literal,
   ''' value otherwise.
   ''' </summary>
   Public Function ToSqlDateTime(ByVal o As DateTime) As SqlTypes.SqlDateTime
      ' CDate(Nothing) is DateTime.MinValue, the default of an unset DateTime, and it maps to SQL
      ' NULL. Other dates outside SqlDateTime's range, which starts in 1753, make the SqlDateTime
      ' constructor throw.
      If Equals(o, CDate(Nothing)) Then
         Return SqlTypes.SqlDateTime.Null
      Else
         Return New SqlTypes.SqlDateTime(o)
      End If
   End Function

   ''' <summary>
   ''' Returns a SqlDateTime which contains information from o
   ''' </summary>
   ''' <exception cref="FormatException">If o cannot be encoded in a SqlDateTime data type.</exception>
   Public Function ToSqlDateTime(ByVal o As String) As SqlTypes.SqlDateTime
      If IsNothing(o) OrElse o = "" Then
         Return SqlTypes.SqlDateTime.Null
      Else
         ' Parsing uses VB's string-to-date conversion for the current culture. The same text can
         ' therefore give different dates on servers with different cultures.
         Return ToSqlDateTime(CType(o, DateTime))
      End If
   End Function

   ''' <summary>
   ''' Sets Process.MaximumWorkingSet and Process.MinimumWorkingSet of the 
   ''' the current process.
   ''' </summary>
   ''' <param name="minSize">Minimum working set size in bytes</param>
   ''' <param name="maxSize">Maximum working set size in bytes</param>
   Public Sub SetProcessWorkingSetSizes(ByVal minSize As Integer, ByVal maxSize As Integer)
      Dim p As Process = Process.GetCurrentProcess()
      ' Max is set before Min because the setters need min to stay no greater than max. Raising
      ' both values in the other order would briefly put a new, larger min above the old max.
      p.MaxWorkingSet = New IntPtr(maxSize)
      p.MinWorkingSet = New IntPtr(minSize)
   End Sub


   ''' <summary>
   ''' Sets the maximum working set (physical memory) of the current process to 
   ''' the specified amount, causing the runtime to reduce its memory usage to 
   ''' that size (or higher).
   ''' </summary>
   ''' <param name="desiredSize">New maximum working set size in bytes</param>
   Public Sub ReduceProcessPhysicalMemoryUsage(ByVal desiredSize As Integer)
      Dim p As Process = Process.GetCurrentProcess()

      Dim newcap As IntPtr = New IntPtr(desiredSize)
      ' The cap is first dropped to the desired size, which makes Windows trim the working set
      ' down to it. It is then raised to the peak working set so the process can still grow later.
      ' Only the physical memory in use shrinks, not any lasting limit.
      Dim maxcap As IntPtr = New IntPtr(p.PeakWorkingSet)
      Dim mincap As IntPtr = p.MinWorkingSet

      p.MaxWorkingSet = newcap
      p.MaxWorkingSet = maxcap
      ' MinWorkingSet was read before either change and is written back last, so the process ends
      ' with the same minimum it started with.
      p.MinWorkingSet = mincap
   End Sub


   ''' <summary>
   ''' Execute the <paramref name="del"/> with the given <paramref name="invocationArguments"/>
   ''' for every <see cref="Delegate"/> that is present in <paramref name="del"/>'s 
   ''' invocationList.  The invocation order is from left to right of the <paramref name="del"/>'s
   ''' invocation list. <see cref="Exception"/> is not handled.
   ''' 
   ''' If <paramref name="del"/> is null, method return null.
   ''' </summary>
   ''' <param name="del">a <see cref="Delegate"/> to invoke</param>
   ''' <param name="invocationArguments">the arguments to be passed to <paramref name="del"/></param>
   ''' <returns>The result returned by the last <see cref="Delegate"/> in the invocationList</returns>
   Friend Function InvokeDelegateInvocationList(ByVal del As [Delegate], ByVal ParamArray invocationArguments() As Object) As Object
      If (del Is Nothing) Then
         Return Nothing
      End If

      Dim d As [Delegate], result As Object = Nothing, dels As [Delegate]() = del.GetInvocationList()
      For Each d In dels
         ' Each handler gets the same argument array, and only the last handler's result survives.
         ' DynamicInvoke wraps a handler's exception in TargetInvocationException, and the
         ' handlers after it do not run.
         result = d.DynamicInvoke(invocationArguments)
      Next
      Return result
   End Function

   ''' <summary>
   ''' Execute the the <paramref name="del"/> with the given <paramref name="invocationArguments"/>
   ''' for every <see cref="Delegate"/> that is present in <paramref name="del"/>'s 
   ''' invocationList.  The invocation order is from left to right of the <paramref name="del"/>'s
   ''' invocation list. <see cref="Exception"/> is not handled.
   ''' 
   ''' There are two voiding conditions, one, the <paramref name="e"/> being passed in explicitly
   ''' has been set with the <see cref="CancelEventArgs.Cancel"/> flag being true, or 
   ''' the caller of this method has set the Cancel flag during its invocation.  On either
   ''' condition, object returned by the last executed <see cref="Delegate"/> in the invocationList is 
   ''' returned.
   ''' 
   ''' If <paramref name="del"/> is null, method return null.
   ''' </summary>
   ''' <param name="del">a <see cref="Delegate"/> to invoke</param>
   ''' <param name="e">The <see cref="CancelEventArgs"/> to track the cancel condition</param>
   ''' <param name="invocationArguments">the arguments to be passed to <paramref name="del"/></param>
   ''' <returns>The result returned by the last executing <see cref="Delegate"/> in the invocationList</returns>
   Friend Function InvokeCancellableDelegateInvocationList(ByVal del As [Delegate], ByVal e As CancelEventArgs, ByVal ParamArray invocationArguments() As Object) As Object
      If (del Is Nothing) Then
         Return Nothing
      End If
      ' Only checked after del, so a Nothing delegate returns Nothing even when e is Nothing.
      If (e Is Nothing) Then
         Throw New ArgumentNullException("e")
      End If

      Dim d As [Delegate], result As Object = Nothing, dels As [Delegate]() = del.GetInvocationList()
      ' Cancel is checked before each handler. A handler that sets Cancel still completes, its
      ' result is returned, and the handlers after it do not run. If e is already cancelled, no
      ' handler runs and Nothing is returned.
      If Not e.Cancel Then 'the e passed in itself could be a cancel condition
         For Each d In dels
            If e.Cancel Then
               Exit For
            Else
               result = d.DynamicInvoke(invocationArguments)
            End If
         Next
      End If

      Return result
   End Function

   Private Function FormatFvcValue(ByVal fvc As IFieldValueComponent, ByVal value As String) As String
      If Not IsNothing(fvc) Then
         Dim field As BaseColumn = fvc.GetField()
         If Not IsNothing(field) Then
            ' Round-trips the text through the field's parser and formatter, so equal values
            ' always come back in the DataFormat's layout. Without a field, the text is returned
            ' unchanged.
            Return field.FormatValue(field.ParseValue(value, fvc.DataFormat), fvc.DataFormat)
         End If
      End If

      Return value
   End Function

   Public Function FormatFvcValue(ByVal container As Control, ByVal fvcId As String, ByVal value As String) As String
      ' A Nothing container or an ID that is not found leaves the value unchanged.
      If Not IsNothing(container) Then
         Dim fvc As IFieldValueComponent = container.FindControl(fvcId)
         Return FormatFvcValue(fvc, value)
      End If

      Return value
   End Function

End Module

End Namespace
