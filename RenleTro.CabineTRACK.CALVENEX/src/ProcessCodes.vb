''' <summary>
''' Byte-backed process codes: Whitewood through Glazed are 0 to 3, InsertPanel is 7, and 4 to 6 are
''' reserved.
''' </summary>
Public Enum ProcessCodes As Byte
  Whitewood = 0
  Stained
  Finished
  Glazed
  InsertPanel = 7

  _Reserved_4 = 4
  _Reserved_5 = 5
  _Reserved_6 = 6
End Enum
