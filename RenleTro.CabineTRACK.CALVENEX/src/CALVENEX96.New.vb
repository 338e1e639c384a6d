Option Strict On
Imports System.Globalization

Partial Public Class CALVENEX96

    ''' <summary>
    ''' Builds a CALVENEX-96 tag from its field values; each setter checks its own range.
    ''' </summary>
    Public Sub New(FilterValue As FilterValues, ProcCode As ProcessCodes, ItemNumber As String, ProcCodeCheck As ProcessCodes, _
                   MfrCode As Byte, PlantCode As Byte, StationId As Byte, ShiftDate As Date, Shift As Byte, SerialNumber As UInt16)
        MyBase.New(NumBits, FilterValueToAFI(FilterValue))
        Me.FilterValue = FilterValue
        Me.ProcCode = ProcCode
        Me.ItemNumber = ItemNumber
        Me.ProcCodeCheck = ProcCodeCheck
        Me.MfrCode = MfrCode
        Me.PlantCode = PlantCode
        Me.StationId = StationId
        Me.ShiftDate = ShiftDate
        Me.Shift = Shift
        Me.SerialNumber = SerialNumber
    End Sub

    ''' <summary>
    ''' As above, with the shift date as URI text "yyyy-M-d"; a date that does not exist throws FormatException.
    ''' </summary>
    Public Sub New(FilterValue As FilterValues, ProcCode As ProcessCodes, ItemNumber As String, ProcCodeCheck As ProcessCodes, _
                   MfrCode As Byte, PlantCode As Byte, StationId As Byte, ShiftDate As String, Shift As Byte, SerialNumber As UInt16)
        Me.New(FilterValue, ProcCode, ItemNumber, ProcCodeCheck, MfrCode, PlantCode, StationId, _
               Date.ParseExact(ShiftDate, "yyyy-M-d", CultureInfo.InvariantCulture), Shift, SerialNumber)
    End Sub

End Class
