#Region "Imports statements"

Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Web.UI

Imports BaseClasses
Imports BaseClasses.Utils
Imports BaseClasses.Resources

#End Region

Namespace BaseClasses.Web.UI
    ''' <summary>
    ''' Provides an abstract class for a workflow.
    ''' </summary>
    Public MustInherit Class BaseWorkflow

#Region "Constructor"

        ''' <summary>
        ''' Holds no state of its own. WorkflowState values start at 1, so an unset value of 0
        ''' matches none of the named steps.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "WorkflowState enumeration"

        ''' <summary>
        ''' Specifies workflow actions.
        ''' </summary>
        Public Enum WorkflowState
            ''' <summary>
            ''' Specifies next workflow step.
            ''' </summary>
            STATE_NEXT = 1
            ''' <summary>
            ''' Specifies previous workflow step.
            ''' </summary>
            STATE_PREVIOUS = 2
            ''' <summary>
            ''' Specifies that an exception has occurred and the application ABEND processing
            ''' should be invoked. 
            ''' </summary>
            STATE_EXCEPTION = 3
        End Enum

#End Region

    End Class

End Namespace
