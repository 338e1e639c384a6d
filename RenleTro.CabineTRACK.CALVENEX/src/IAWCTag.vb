''' <summary>
''' Every member must be bound with an explicit Implements clause. An ordinary ToString override
''' does not satisfy the shadowed ToString below.
''' </summary>
Public Interface IAWCTag
  ''' <summary>
  ''' Get or set the tag filter value. 
  ''' </summary>
  Property FilterValue() As FilterValues

  ''' <summary>
  ''' Set the process code from the original TagData process code, and from the final TagData process code.
  ''' The processCode cannot be changed again after the second time it is set, so this sub calls only works once.
  ''' </summary>
  WriteOnly Property ProcCodes() As ProcessCodes
  ''' <summary>
  ''' The enum is Byte-backed, so this can hold any value from 0 to 255, including reserved and
  ''' unnamed codes.
  ''' </summary>
  Property ProcCode() As ProcessCodes


  Property ItemNumber() As String

  Property ProcCodeCheck() As RenleTro.CabineTRACK.CALVENEX.ProcessCodes

  ''' <summary>
  ''' Each of these codes fits one byte (0 to 255). SerialNumber allows 0 to 65535.
  ''' </summary>
  Property MfrCode() As Byte
  Property PlantCode() As Byte
  Property StationId() As Byte
  Property ShiftDate() As Date
  Property Shift() As Byte
  Property SerialNumber() As UShort

  ReadOnly Property UniqueId() As ULong

#Region " Get String Methods "

  ''' <summary>
  ''' This string is the entire salable unit, which includes Process Code, General ID Data, and everything
  ''' else until the end of the data.
  ''' </summary>
  ReadOnly Property ItemData() As String

  ''' <summary>
  ''' This string is everything after the Process Code and General ID Data.
  ''' </summary>
  ReadOnly Property UniqueData() As String

  ''' <summary>
  ''' This string is the Item Code contained in the first 10 digits of the ItemData string.
  ''' </summary>
  ReadOnly Property ItemCode() As String

#End Region

#Region " Check Methods "

  ''' <summary>
  ''' This method checkes if the two process codes of the tag match, returning a boolean.
  ''' An alternative is to use the ProcCodeCheck property which returns the difference between the two.
  ''' </summary>
  Function ProcessCodesMatch() As Boolean

  ''' <summary>
  ''' Returns a string that is the complete and unique TagURI string for the current object.
  ''' Processed by the toString function, it is the original string that was passed into this object.
  ''' </summary>
  Function GetTagUriString() As String

  ''' <summary>
  ''' Similar to the UriTagString function, but does not cast the variables to another form.
  ''' </summary>
  Function GetEncodingString() As String

  Function GetDisplayString() As String
  Function GetFullDataAsBytes() As Byte()
  ''' <summary>
  ''' Returns 16-bit words, unlike GetFullDataAsBytes, so the two arrays are not interchangeable.
  ''' </summary>
  Function GetEPCData() As UInt16()

  Function GetHexStringFull() As String

  ReadOnly Property UriTagPrefix() As String

#End Region

  ''' <summary>
  ''' Returns the full data string of the tag. This is equivalent to the ToString Method overload.
  ''' </summary>
  Shadows Function ToString() As String

End Interface
