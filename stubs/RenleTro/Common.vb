' Stand-in for the maker's RenleTro.Common library: the defaults that 001's StationControl reaches as
' Common.X, written from their caller.
Namespace RenleTro.Common

    Public Module Defaults
        ''' <summary>Station name of an observation whose message names none.</summary>
        Public Const DefaultStationName As String = "Unknown"
        ''' <summary>Empty: the Core fills in its own default warehouse.</summary>
        Public Const DefaultWarehouse As String = ""
    End Module

End Namespace
