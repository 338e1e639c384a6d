' Holds one panel and door record as public fields, and gives it two "width x length" size strings
' and a comma-separated text form.
Option Strict On
Option Explicit On

Imports RenleTro.Utility

Public Class CWSRFIDRecord

  Public WareHouse As String
  Public RunNumber As String
  Public MasterRunNumber As String
  Public SequenceNumber As Integer
  Public ResourceNumber As String
  Public ItemNumber As String
  Public Quantity As Integer
  Public PanelWidth As Double
  Public PanelLength As Double
  Public PanelWidthASCII As String
  Public PanelLengthASCII As String
  Public OrderNumberLow As Double
  Public OrderNumberHigh As Double
  Public Customer As String
  Public Component As String
  Public Model As String
  Public DoorWidth As Double
  Public DoorLength As Double
  Public JobNumber As Integer
  Public CreateDate As Integer
  Public CreateTime As Integer
  Public ProcessCode As Integer
  Public LoadTimestamp As DateTime
  Public PanelRaiseCutDepth As Double
  Public UnderCutDepth As Double
  Public UnderCutElevation As Double

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Built from the text width and length fields, not the Double ones, so the text appears exactly
  ''' as stored; for example "12.5" and "30" give "12.5x30".
  ''' </summary>
  Public ReadOnly Property PanelSize() As String
    Get
      Return String.Format("{0}x{1}", PanelWidthASCII, PanelLengthASCII)
    End Get
  End Property

  Public ReadOnly Property DoorSize() As String
    Get
      ' Built from the Double fields with current-culture formatting, so 12.5 by 30 gives
      ' "12.5x30", or "12,5x30" where the culture uses a decimal comma.
      Return String.Format("{0}x{1}", DoorWidth, DoorLength)
    End Get
  End Property

  ''' <summary>
  ''' Comma-separated values in field declaration order. Numbers and LoadTimestamp use
  ''' current-culture formatting. A Nothing warehouse is written as empty text, since Join gives
  ''' nothing at all when its first value is Nothing.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return String.Join(", ",
                       If(WareHouse, ""), RunNumber, MasterRunNumber, SequenceNumber,
                       ResourceNumber, ItemNumber, Quantity, PanelWidth, PanelLength,
                       PanelWidthASCII, PanelLengthASCII, OrderNumberLow, OrderNumberHigh,
                       Customer, Component, Model, DoorWidth, DoorLength, JobNumber,
                       CreateDate, CreateTime, ProcessCode, LoadTimestamp, PanelRaiseCutDepth,
                       UnderCutDepth, UnderCutElevation)
  End Function
End Class
