''' <summary>
''' Byte-backed tag filter values: SingleItem 0, Grouping 1, Pallet 2, with 3 through 7 reserved.
''' </summary>
Public Enum FilterValues As Byte
  SingleItem = 0
  Grouping
  Pallet

  _Reserved_3
  _Reserved_4
  _Reserved_5
  _Reserved_6
  _Reserved_7
End Enum
