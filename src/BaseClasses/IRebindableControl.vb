Namespace BaseClasses
  '''	Marks a control whose DataBind reloads its own data and its children's: the page's
  '''	ReDataBind stops at such a control instead of descending into it.
  Public Interface IRebindableControl

  End Interface

End Namespace
