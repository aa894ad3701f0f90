Imports System.IO
Imports System.Web
Imports BaseClasses.Utils

Public Class TraceTests

    ' The switches that need page tracing return before they read any setting when it is off.
    <Fact>
    Public Sub NothingIsTracedOutsideARequestOrWithPageTracingOff()
        ' With no current request both switches read False, and the data-access trace call is
        ' expected to pass through without throwing.
        HttpContext.Current = Nothing
        Assert.False(TraceUtils.IsTraceEnabled())
        Assert.False(TraceUtils.IsTraceDataAccessMethodsEnabled())
        TraceUtils.Trace_DataAccess(True, "GetRecords()")
        Try
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/page.aspx", ""), New HttpResponse(New StringWriter()))
            ' A live request with page tracing off: the command and cache switches must still read
            ' False, and the two trace calls after them must not throw.
            HttpContext.Current.Trace.IsEnabled = False
            Assert.False(TraceUtils.IsTraceDbCommandEnabled())
            Assert.False(TraceUtils.IsTraceTransactionCacheEnabled())
            Dim timer As New IntervalTimer()
            timer.Start()
            timer.Stop()
            TraceUtils.Trace_DbCommandExecution(True, timer.GetTimeSpan(), "SELECT 1", "Execute()")
            TraceUtils.Trace_TransactionCacheAccess(False, "GetRecord()")
            ' IsTraceEnabled reports True only once page tracing is switched on, and WriteTrace
            ' then has a page trace to write its category and message into.
            HttpContext.Current.Trace.IsEnabled = True
            Assert.True(TraceUtils.IsTraceEnabled())
            TraceUtils.WriteTrace("Data Access", "Begin GetRecords()")
        Finally
            ' Reset even when an assertion fails, so later tests start without a current request.
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' Run in an application domain of its own, whose Web.config holds these settings.
    <Fact>
    Public Sub SwitchesAreOnOnlyForASettingThatParsesAsTrue()
        ' Only spellings that parse as a Boolean switch a setting on: "True" and "true" do, while
        ' "yes" leaves database-command tracing off. Transaction-cache tracing has no setting here
        ' and stays off.
        If RunHosted(Me, NameOf(SwitchesAreOnOnlyForASettingThatParsesAsTrue), "TraceDataAccessMethods", "True", "TraceDatabaseCommands", "yes", "LogDatabaseCommands", "true") Then Return
        ' Command logging is checked before any request exists, so it does not depend on page
        ' tracing.
        Assert.True(TraceUtils.IsLogDbCommandEnabled())
        Try
            NewRequestWithSession().Trace.IsEnabled = True
            Assert.True(TraceUtils.IsTraceDataAccessMethodsEnabled())
            Assert.False(TraceUtils.IsTraceDbCommandEnabled())
            Assert.False(TraceUtils.IsTraceTransactionCacheEnabled())
            TraceUtils.Trace_DataAccess(True, "GetRecords()")
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub
End Class
