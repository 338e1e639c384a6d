' Holds one station's record on the central station: its configuration, its controller, its
' last-known status and the latest transaction with its time. Name, description, alias and address
' are read through from the StationMaster, so assigning a new StnMaster changes them at once. The
' log-on, log-off and transaction methods stamp the current local time.
Imports System.Runtime.Serialization

''' <summary>
''' The StationInfo object is used to store the various parts of a station 
''' definition on the central station.
''' </summary>
<DataContract>
Public Class StationInfo

    <DataMember>
    Public StnMaster As StationMaster                ' .. station master configuration info

    ''' <summary>
    ''' Left without DataMember, so the controller is not part of the data contract and is Nothing
    ''' after deserialization.
    ''' </summary>
    Public StnCtrl As StationControl                 ' .. station controller object

    <DataMember>
    Public StnStatus As StationStatus                ' .. last-known station status

    <DataMember>
    Public LastTxTime As DateTime                    ' .. time of the last transaction
    <DataMember>
    Public LastTransaction As String                 ' .. last transaction with the station
    <DataMember>
    Public LoggedOn As DateTime                      ' time the station was logged on
    <DataMember>
    Public LoggedOff As DateTime                     ' time the station was logged off

    Public Sub New(StnMaster As StationMaster, StnStatus As StationStatus, StnCtrl As StationControl)
        Me.StnMaster = StnMaster
        Me.StnCtrl = StnCtrl
        Me.StnStatus = StnStatus
    End Sub

    Public Sub StationLoggedOn()
        Me.LoggedOn = DateTime.Now
        Me.LastTransaction = "SYSTEM STARTED"
        ' Uses the same instant as LoggedOn, so the record shows the start as its latest
        ' transaction.
        Me.LastTxTime = Me.LoggedOn
    End Sub

    Public Sub StationLoggedOff()
        Me.LoggedOff = DateTime.Now
        Me.LastTransaction = "SHUTTING DOWN"
        Me.LastTxTime = Me.LoggedOff
    End Sub

    Public Sub LogTransaction(TransactionType As String)
        Me.LastTxTime = DateTime.Now
        Me.LastTransaction = TransactionType
    End Sub

    ''' <summary>
    ''' The key is the station's IP address, which StationMaster stores in normalized form, or as
    ''' Nothing when the text did not parse.
    ''' </summary>
    Public ReadOnly Property UniqueID As String
        Get
            Return Me.IPAddress
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Me.StnMaster.Name
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return Me.StnMaster.Description
        End Get
    End Property

    Public ReadOnly Property StationAlias As String
        Get
            Return Me.StnMaster.StationAlias
        End Get
    End Property

    Public ReadOnly Property IPAddress As String
        Get
            Return StnMaster.IPAddress
        End Get
    End Property

    Public ReadOnly Property IsOnLine As Boolean
        Get
            ' A station with no status yet counts as off line.
            Return Me.StnStatus IsNot Nothing AndAlso Me.StnStatus.IsOnLine
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' A time that was never set prints as DateTime.MinValue.
        Return String.Format("{0}, {1}, {2}, {3}, {4}, {5}, {6}",
                             Name,
                             IPAddress,
                             IsOnLine.ToString,
                             LastTxTime.ToString,
                             LastTransaction,
                             LoggedOn.ToString,
                             LoggedOff.ToString)
    End Function

End Class
