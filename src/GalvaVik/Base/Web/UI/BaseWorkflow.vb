' Holds only the three workflow outcome codes, numbered 1 to 3.
Namespace GalvaVik.Base.Web.UI
Public MustInherit Class BaseWorkflow
    Public Enum WorkflowState
        STATE_NEXT = 1
        STATE_PREVIOUS = 2
        STATE_EXCEPTION = 3
    End Enum

End Class
End Namespace
