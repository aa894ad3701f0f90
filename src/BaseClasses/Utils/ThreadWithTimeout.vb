Imports System.Threading
Imports System.Security.Principal

Namespace BaseClasses.Utils
    ''' <summary>
    ''' Runs a method on a separate thread and aborts it if it runs longer than the time limit. Run
    ''' returns at once and never reports whether the limit was hit.
    ''' </summary>
    Public Class ThreadWithTimeout

        'The Method we are going to run on a sperate thread.
        Private fMethod As ThreadStart

        'How long before we kill the method.
        Private fTimeout As Integer
        Private fPriority As ThreadPriority

        'This is used to sync the two threads in Main
        Private evnt As AutoResetEvent

        Private fPrincipal As IPrincipal = Nothing

        ''' <summary>
        ''' One instance per run. A second Run replaces fMethod, fTimeout and evnt while the first
        ''' run may still be using them.
        ''' </summary>
        Public Sub Run(method As ThreadStart, timeoutInSeconds As Integer, Optional priority As ThreadPriority = ThreadPriority.Normal)
            fMethod = method
            fTimeout = timeoutInSeconds
            fPriority = priority
            Dim t As New Thread(AddressOf Main)

            t.Priority = fPriority
            t.Name = "Timeout Thread - 1st-"
            ' SetPrincipalOnThread must be called before Run to take effect. The calling thread's
            ' principal is restored once the thread has started.
            Dim previousPrincipal As IPrincipal = Thread.CurrentPrincipal
            If (Not IsNothing(fPrincipal)) Then
                Thread.CurrentPrincipal = fPrincipal
            End If
            Try
                t.Start()
            Finally
                Thread.CurrentPrincipal = previousPrincipal
            End Try
        End Sub
        Public Sub SetPrincipalOnThread(p As IPrincipal)
            fPrincipal = p
        End Sub

        Private Sub Main()
            evnt = New AutoResetEvent(False)

            Dim t As New Thread(AddressOf SecondMain)

            t.Priority = fPriority
            t.Name = "Timeout Thread - 2nd-"

            evnt.Reset()
            If (Not IsNothing(fPrincipal)) Then
                Thread.CurrentPrincipal = fPrincipal
            End If
            t.Start()

            ' A timeout of 0 aborts the worker unless it has already signalled. Abort raises
            ' ThreadAbortException inside fMethod.
            If (Not evnt.WaitOne(TimeSpan.FromSeconds(fTimeout), False)) Then
                t.Abort()
            End If

        End Sub

        Private Sub SecondMain()
            Me.fMethod.Invoke()
            ' Set is reached only when fMethod returns without throwing. Otherwise Main waits the
            ' full timeout.
            evnt.Set()
        End Sub

    End Class
End Namespace
