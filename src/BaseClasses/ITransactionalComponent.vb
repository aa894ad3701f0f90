Namespace BaseClasses
  '''	Implemented by a component that writes to the database inside the page's transaction.
  '''	The page raises the write and commit events on each such component and commits when
  '''	one of them says it should.
  Public Interface ITransactionalComponent

    Event PreWriteDatabase(ByVal sender As Object, ByVal e As EventArgs)
    Event PostWriteDatabase(ByVal sender As Object, ByVal e As EventArgs)
    Event PreCommitTransaction(ByVal sender As Object, ByVal e As EventArgs)
    Event PostCommitTransaction(ByVal sender As Object, ByVal e As EventArgs)

    '''	Commit even when no record value has changed.
    Property ForceCommit() As Boolean

    '''	True when the component's changes are to be committed.
    Function ShouldCommit() As Boolean

  End Interface

End Namespace
