Imports System.Web.UI

Namespace BaseClasses
  '''	Implemented by components that have a page-defined binding hierarchy Parent control
  '''	(typically, the ParentControl property). This includes field valued components,
  '''	table components, and record components.
  Public Interface IDataBoundComponent

    ''' <summary>
    ''' The control that binding resolves against, which can differ from the parent in the control
    ''' tree.
    ''' </summary>
    ReadOnly Property BindingHierarchyParent() As Control

  End Interface

End Namespace
