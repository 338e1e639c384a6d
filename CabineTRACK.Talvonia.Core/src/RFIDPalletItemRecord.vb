' Holds one pallet-item row built from a scanned tag, split into two partial parts. The first part
' sets the stored values, filling TagId from the tag's full hex string and ItemNumber only for an
' IAWCTag. The second part re-exposes those same values read-only under the names the insert uses.
' Because those properties just return the stored fields, changing a field also changes what the
' insert sees.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX

Namespace CabineTRACK.Talvonia.Core
Partial Public Class RFIDPalletItemRecord

    Sub New()
    End Sub

    Sub New(CreateTime As DateTime, TagId As EPCEncoding)
        ' Leaves station, warehouse and user Nothing, sets skid and order to 0 through the
        ' constants, and sets ShipTo to an empty string.
        Me.New(CreateTime, TagId, Nothing, Nothing, Nothing, RFIDPalletItemRecord.NO_SKID, RFIDPalletItemRecord.NO_ORDER, "")
    End Sub
    Sub New(CreateTime As DateTime, TagId As EPCEncoding, StationNumber As String, Warehouse As String, UserId As String, SkidNumber As Double, OrderNumber As Double, ShipTo As String)

        Me.Warehouse = Warehouse
        Me.StationNumber = StationNumber
        Me.UserId = UserId
        'Easier to check for nothing than to extract an empty string!
        If TagId IsNot Nothing Then
            Dim calvenexTag = TryCast(TagId, IAWCTag)
            ' Without an IAWCTag the item number stays Nothing, whereas a missing tag gives an
            ' empty string.
            If calvenexTag IsNot Nothing Then
                Me.ItemNumber = calvenexTag.ItemNumber
            End If
            Me.TagId = TagId.GetHexStringFull()
        Else
            Me.ItemNumber = ""
            Me.TagId = ""
        End If

        Me.CreateTime = CreateTime
        Me.SkidNumber = SkidNumber
        Me.OrderNumber = OrderNumber
        Me.ShipTo = ShipTo

    End Sub

    Public Property Warehouse As String
    Public Property StationNumber As String
    Public Property ItemNumber As String
    Public Property TagId As String
    Public Property UserId As String
    Public Property CreateTime As DateTime
    Public Property SkidNumber As Double
    Public Property OrderNumber As Double
    Public Property ShipTo As String

    Public Overrides Function ToString() As String
        ' Prints the stored fields, not the insert-side aliases, so LocReadType does not appear.
        Return String.Format("Whse: {0}, StationNumber: {1}, Item: {2}, Tag: {3}, User: {4}, Time: {5}, Skid: {6}, Order: {7}, ShipTo: {8}",
                             Me.Warehouse, Me.StationNumber, Me.ItemNumber, Me.TagId, Me.UserId, Me.CreateTime, Me.SkidNumber, Me.OrderNumber, Me.ShipTo)
    End Function

End Class

''' <summary>
''' The part of the record that the RFIDPT_PALLETITEM insert reads: its columns under the
''' record's fields.
''' </summary>
Partial Public Class RFIDPalletItemRecord
    ''' <summary>No skid and no order: 0, as the record's numbers default.</summary>
    Public Const NO_SKID As Double = 0
    Public Const NO_ORDER As Double = 0

    Public ReadOnly Property CurWarehouse As String
        Get
            Return Warehouse
        End Get
    End Property
    ''' <summary>
    ''' Feeds the item number to the location column.
    ''' </summary>
    Public ReadOnly Property CurrentLocation As String
        Get
            Return ItemNumber
        End Get
    End Property
    Public ReadOnly Property PalletId As String
        Get
            Return TagId
        End Get
    End Property
    Public ReadOnly Property TimeStamp As DateTime
        Get
            Return CreateTime
        End Get
    End Property
    ''' <summary>
    ''' Station number and user id are passed on as the source type and source id.
    ''' </summary>
    Public ReadOnly Property SourceType As String
        Get
            Return StationNumber
        End Get
    End Property
    Public ReadOnly Property SourceId As String
        Get
            Return UserId
        End Get
    End Property
    ''' <summary>The observation letter of a pallet item.</summary>
    Public ReadOnly Property LocReadType As Char
        Get
            ' Every record gives the same letter, the one TagObservation assigns to PalletItemAdd,
            ' whatever tag was read.
            Return TagObservation.ObservationTypeToChar(TagObservation.ObservationType.PalletItemAdd)
        End Get
    End Property
End Class
End Namespace
