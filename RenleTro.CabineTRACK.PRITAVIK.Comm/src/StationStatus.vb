' Holds one station's state and its reader's state as public fields that DataContract serializes
' in a fixed order. The constructors chain from fewest to most arguments, so the larger ones only
' add version strings on top of the four-flag one. Copy and Reset overwrite an existing instance
' in place rather than making a new one. Equality through Compare, CompareTo and the = and <>
' operators looks only at uptime and the four flags.
Imports System.Runtime.Serialization

''' <summary>Status of a station and of its reader.</summary>
<Serializable(), DataContract(), DebuggerDisplay("{ToString(),nq}")> _
Public Class StationStatus
    <DataMember(order:=0)> Public UpTime As TimeSpan
    <DataMember(order:=1)> Public IsOnLine As Boolean
    <DataMember(order:=2)> Public IsEnabled As Boolean
    <DataMember(order:=3)> Public IsRunning As Boolean
    <DataMember(order:=4)> Public ReaderIsOnLine As Boolean
    <DataMember(order:=5)> Public SoftwareVersion As String
    <DataMember(order:=6)> Public FirmwareVersion As String

    ''' <summary>Root element names of a station's status message and of its going-offline message.</summary>
    Public Const TagName As String = "StationStatus"
    Public Const TagOffline As String = "StationOffline"

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
        Me.New()
        ' A status built from reported values counts as online; the parameterless constructor and
        ' Reset leave IsOnLine False.
        Me.IsOnLine = True
        Me.UpTime = UpTime
        Me.IsEnabled = IsEnabled
        Me.IsRunning = IsRunning
        Me.ReaderIsOnLine = ReaderOnLine
    End Sub
    Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean, ByVal SoftwareVer As String)
        ' Chaining keeps IsOnLine and the four flags set in one place; each longer overload adds
        ' one more value.
        Me.New(UpTime, IsEnabled, IsRunning, ReaderOnLine)
        SoftwareVersion = SoftwareVer
    End Sub
    Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnline As Boolean, ByVal SoftwareVer As String, ByVal FirmwareVer As String)
        Me.New(UpTime, IsEnabled, IsRunning, ReaderOnline, SoftwareVer)
        FirmwareVersion = FirmwareVer
    End Sub

    ''' <summary>Copies all members from StnStatus to Me.</summary>
    Public Sub Copy(ByVal StnStatus As StationStatus)
        UpTime = StnStatus.UpTime
        IsOnLine = StnStatus.IsOnLine
        IsEnabled = StnStatus.IsEnabled
        IsRunning = StnStatus.IsRunning
        ReaderIsOnLine = StnStatus.ReaderIsOnLine
        SoftwareVersion = StnStatus.SoftwareVersion
        FirmwareVersion = StnStatus.FirmwareVersion
    End Sub

    ''' <summary>
    ''' Puts every member back to the values a parameterless constructor gives, so a reset status
    ''' reads "OnLine=no,Enabled=no,Running=no,RdrOnLine=no".
    ''' </summary>
    Public Sub Reset()
        UpTime = TimeSpan.Zero
        IsOnLine = False
        IsEnabled = False
        IsRunning = False
        ReaderIsOnLine = False
        SoftwareVersion = Nothing
        FirmwareVersion = Nothing
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("OnLine={0},Enabled={1},Running={2},RdrOnLine={3}", _
                             If(IsOnLine, "yes", "no"), _
                             If(IsEnabled, "yes", "no"), _
                             If(IsRunning, "yes", "no"), _
                             If(ReaderIsOnLine, "yes", "no"))
    End Function

    ''' <summary>
    ''' The version strings are not compared: two statuses that differ only in SoftwareVersion, say
    ''' "1.0" and "2.0", return True. Both arguments must be non-Nothing because their members are
    ''' read directly.
    ''' </summary>
    Public Shared Function Compare(ByVal ss1 As StationStatus, ByVal ss2 As StationStatus) As Boolean
        Return ss1.UpTime = ss2.UpTime _
           And ss1.IsOnLine = ss2.IsOnLine _
           And ss1.IsEnabled = ss2.IsEnabled _
           And ss1.IsRunning = ss2.IsRunning _
           And ss1.ReaderIsOnLine = ss2.ReaderIsOnLine
    End Function
    Public Function CompareTo(ByVal StnStatus As StationStatus) As Boolean
        Return Compare(Me, StnStatus)
    End Function
    ''' <summary>
    ''' The call goes through ss1, so the left operand must be non-Nothing, and equality follows the
    ''' rules of Compare.
    ''' </summary>
    Public Shared Operator =(ByVal ss1 As StationStatus, ByVal ss2 As StationStatus) As Boolean
        Return ss1.CompareTo(ss2)
    End Operator
    Public Shared Operator <>(ByVal ss1 As StationStatus, ByVal ss2 As StationStatus) As Boolean
        Return Not ss1.CompareTo(ss2)
    End Operator
End Class
