' Exposes one record as an IRecord, requested with a read-write flag.
Imports BaseClasses.Data

Namespace BaseClasses
  Public Interface IRecordSource
    Function GetRecordData(ByVal bReadWrite As Boolean) As IRecord
  End Interface

End Namespace
