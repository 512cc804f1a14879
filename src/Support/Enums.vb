Namespace Support

''' <summary>
''' Enumerations the business objects send to the procedures or compare with database IDs. No file
''' of the library gives their numbers: they are numbered from 1 in the order they are listed here.
''' </summary>
Public Class Enums
   Public Enum RecordTypes
      Mark = 1
      Item = 2
   End Enum
End Class

Public Class DatabaseOperations
   Public Enum Mode
      Start = 1
      Cancel = 2
      Complete = 3
   End Enum
End Class

Public Enum SystemObjects
   ContractMark = 1
   ContractMarkItem = 2
   ContractPrelimMark = 3
   ItemListing = 4
End Enum

Public Enum WorkOrderCreationSources
   MANUFACTURED = 1
End Enum

End Namespace
