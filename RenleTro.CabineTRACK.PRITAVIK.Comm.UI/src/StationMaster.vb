Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' DataContract governs DataContractSerializer output, and the Order values fix the element
''' order.
''' </summary>
<Serializable>
<DataContract>
<DebuggerDisplay("{ToString(),nq}")>
Public Class StationMaster

    Inherits CoreMessage

    <DataMember(Order:=0)>
    Public Name As String
    <DataMember(Order:=1)>
    Public Description As String
    <DataMember(Order:=2)>
    Public StationAlias As String

    ''' <summary>
    ''' The IP address is serialized through this property, so deserialized values pass through
    ''' FormatIPAddress as well.
    ''' </summary>
    <DataMember(Order:=3)>
    Public Property IPAddress As String
        Get
            Return mIPAddress
        End Get
        Set(value As String)
            ' Stores the normalized form, e.g. "0:0:0:0:0:0:0:1" becomes "::1". Invalid or
            ' Nothing input stores Nothing instead of throwing.
            mIPAddress = FormatIPAddress(value)
        End Set
    End Property
    ''' <summary>
    ''' Writing this field directly skips normalization.
    ''' </summary>
    Protected mIPAddress As String

    <DataMember(Order:=4)>
    Public StationId As Integer
    <DataMember(Order:=5)>
    Public MfrCode As Integer

    ''' <summary>
    ''' This is a simple constructor with no parameters.
    ''' </summary>
    Public Sub New()
        Name = Nothing
        Description = Nothing
        StationAlias = Nothing
        mIPAddress = Nothing
    End Sub

    ''' <summary>
    ''' This constructor creates a station master carrying an error code and message.
    ''' </summary>
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        Name = Nothing
        Description = Nothing
        StationAlias = Nothing
        mIPAddress = Nothing
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    ''' <summary>
    ''' This is a constructor.
    ''' </summary>
    Public Sub New(Name As String, Description As String, IPAddress As String)
        Me.Name = Nothing
        Me.Description = Nothing
        StationAlias = Nothing
        mIPAddress = Nothing
        ' IPAddress is set through the property so the value is normalized. Name and
        ' Description are stored as given.
        Me.Name = Name
        Me.Description = Description
        Me.IPAddress = IPAddress
    End Sub

    ''' <summary>
    ''' This copy-constructor will duplicate a station master.
    ''' </summary>
    ''' <param name="StnMaster">The station master to be copied.</param>
    Public Sub New(StnMaster As StationMaster)
        Name = Nothing
        Description = Nothing
        StationAlias = Nothing
        mIPAddress = Nothing
        Name = StnMaster.Name
        Description = StnMaster.Description
        ' Copies the already normalized field without parsing it again.
        mIPAddress = StnMaster.mIPAddress
        StationAlias = StnMaster.StationAlias
        StationId = StnMaster.StationId
        MfrCode = StnMaster.MfrCode
        ' The error fields are copied but take no part in Compare.
        ErrCode = StnMaster.ErrCode
        ErrMsg = StnMaster.ErrMsg
    End Sub

    ''' <summary>
    ''' This method creates a string representation from the information in the station master.
    ''' </summary>
    ''' <returns>Returns a string containing the station master information.</returns>
    Public Overrides Function ToString() As String
        Return String.Join(":", New String() {Name, Description, IPAddress})
    End Function

    ''' <summary>
    ''' This method compares two station master objects for equality.
    ''' </summary>
    Public Overloads Shared Function Compare(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        ' Uses And, so all six fields are always evaluated. VB string "=" treats Nothing and
        ' "" as equal. ErrCode and ErrMsg are not compared, and a Nothing argument throws.
        Compare = sc1.Name = sc2.Name And
            sc1.Description = sc2.Description And
            sc1.IPAddress = sc2.IPAddress And
            sc1.StationAlias = sc2.StationAlias And
            sc1.StationId = sc2.StationId And
            sc1.MfrCode = sc2.MfrCode
    End Function

    ''' <summary>
    ''' This method compares two station master objects for equality.
    ''' </summary>
    Public Overloads Function CompareTo(StnConfig As StationMaster) As Boolean
        Return StationMaster.Compare(Me, StnConfig)
    End Function

    ''' <summary>
    ''' This method overrides the equality operator for the station master object.
    ''' </summary>
    Public Overloads Shared Operator =(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        ' A Nothing operand on either side throws. Test for a missing station master with Is
        ' Nothing, not "=".
        Return sc1.CompareTo(sc2)
    End Operator

    ''' <summary>
    ''' This method overrides the inequality operator for the station master object.
    ''' </summary>
    Public Overloads Shared Operator <>(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        Return Not sc1.CompareTo(sc2)
    End Operator

    ''' <summary>
    ''' This is a simple function to format an IP Address to be 123.123.123.123. This also provides
    ''' an error check on the IP address formatting.
    ''' </summary>
    Protected Shared Function FormatIPAddress(IPAddress As String) As String
        Try
            Return System.Net.IPAddress.Parse(IPAddress).ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class

''' <summary>
''' Records which of the four tracked states changed, together with the station and its new
''' status.
''' </summary>
Public Class StationStatusEvent
    Public Timestamp As DateTime
    Public StnMaster As StationMaster
    Public NewStatus As StationStatus
    Public IsOnLineChanged As Boolean
    Public IsEnabledChanged As Boolean
    Public IsRunningChanged As Boolean
    Public ReaderOnLineChanged As Boolean

    Public Sub New()
        ' The time the change was detected on this station, not when the remote station sent
        ' it.
        Me.Timestamp = DateTime.Now
    End Sub

    Public Sub New(StnMaster As StationMaster)
        Me.Timestamp = DateTime.Now
        Me.StnMaster = StnMaster
    End Sub

    ''' <summary>
    ''' Compares the old status with the new one now, so the caller may overwrite the old status
    ''' right after. NewStatus is a copy of the new status.
    ''' </summary>
    Public Sub New(StnMaster As StationMaster, OldStatus As StationStatus, NewStatus As StationStatus)
        Me.New(StnMaster)
        Me.NewStatus = New StationStatus
        Me.NewStatus.Copy(NewStatus)
        Me.IsOnLineChanged = OldStatus.IsOnLine <> NewStatus.IsOnLine
        Me.IsEnabledChanged = OldStatus.IsEnabled <> NewStatus.IsEnabled
        Me.IsRunningChanged = OldStatus.IsRunning <> NewStatus.IsRunning
        Me.ReaderOnLineChanged = OldStatus.ReaderIsOnLine <> NewStatus.ReaderIsOnLine
    End Sub

    Public Function AnyStateChanges() As Boolean
        ' An UpTime change alone does not count, so it never produces an event.
        Return IsOnLineChanged OrElse IsEnabledChanged OrElse IsRunningChanged OrElse ReaderOnLineChanged
    End Function
End Class
