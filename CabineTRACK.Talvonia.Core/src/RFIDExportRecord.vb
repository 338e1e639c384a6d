' Builds a flat export record from one scanned tag: the constructor turns the tag into its full
' hex string and, for an IAWCTag, copies its item number, and ToString prints every field on one
' line.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX

Namespace CabineTRACK.Talvonia.Core
Public Class RFIDExportRecord
    Public Warehouse As String
    Public RunNumber As String
    Public ItemNumber As String
    Public TagId As String
    Public TimeStamp As DateTime
    Public StatusType As Char
    Public R2RSN As Char

    Sub New()
    End Sub

    Sub New(TimeStamp As DateTime, TagId As EPCEncoding)
        ' Leaves run number and warehouse Nothing and uses the General status, so only the time
        ' and tag are filled.
        Me.New(TimeStamp, TagId, Nothing, ConfirmScanStatusType.General, Nothing)
    End Sub
    Sub New(TimeStamp As DateTime, TagId As EPCEncoding, RunNumber As String, StatusType As Char, Warehouse As String)

        Me.Warehouse = Warehouse
        Me.RunNumber = RunNumber
        'Easier to check for nothing than to extract an empty string!
        If TagId IsNot Nothing Then
            Dim calvenexTag = TryCast(TagId, IAWCTag)
            ' A tag that is not an IAWCTag leaves ItemNumber Nothing, while a missing tag sets it
            ' to an empty string.
            If calvenexTag IsNot Nothing Then
                Me.ItemNumber = calvenexTag.ItemNumber
            End If
            Me.TagId = TagId.GetHexStringFull()
        Else
            Me.ItemNumber = ""
            Me.TagId = ""
        End If
        Me.TimeStamp = TimeStamp
        Me.StatusType = StatusType

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Whse: {0}, Run: {1}, Item: {2}, Tag: {3}, Time: {4}, Status: {5} {6}", Warehouse, RunNumber, ItemNumber, TagId, TimeStamp, StatusType, R2RSN)
    End Function

End Class

''' <summary>Status types of an export record.</summary>
Public Class ConfirmScanStatusType
    ''' <summary>No particular status (the character 0).</summary>
    Public Const General As Char = ChrW(0)
End Class

End Namespace
