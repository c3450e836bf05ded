''' <summary>
''' Plain data structures for file statistics and for how many rows an extended insert added.
''' </summary>
Public Class Globals
  Public Structure StatInfo
    Public RecordLength As Int16
    Public PageSize As Int16
    Public NrOfIndexes As Byte
    Public FileVersion As Byte
    Public RecordCount As Int32
  End Structure
  Public Structure StatExtended
    Public AmountInserted As Int16
  End Structure
End Class
