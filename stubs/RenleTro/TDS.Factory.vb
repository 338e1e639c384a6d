' Stand-in for the maker's RenleTro.RFID.EPCglobal.TDS library: the tag factories that CabineTRACK's parts
' call, written from their callers. Tag kinds are known through the sub-factories registered here.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>Builds one kind of non-EPC tag; registered with NonEPCTagFactory.</summary>
    Public MustInherit Class NonEPCTagSubFactory
        Public MustOverride Function IsValidAFI(AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(Uri As String) As Boolean
        Public MustOverride Function Create(Gen2PC As UShort, EPCData As UShort()) As NonEPCTag
        Public MustOverride Function Create(NumBits As Integer, Gen2PC As UShort, EPCData As UShort()) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(Uri As String) As NonEPCTag
    End Class

    ''' <summary>The process-wide list of registered sub-factories.</summary>
    Public Class NonEPCTagFactory
        Private Shared ReadOnly mSubFactories As New List(Of NonEPCTagSubFactory)

        Public Shared Sub Register(SubFactory As NonEPCTagSubFactory)
            SyncLock mSubFactories
                If SubFactory IsNot Nothing AndAlso Not mSubFactories.Contains(SubFactory) Then mSubFactories.Add(SubFactory)
            End SyncLock
        End Sub

        Friend Shared Function SubFactories() As NonEPCTagSubFactory()
            SyncLock mSubFactories
                Return mSubFactories.ToArray()
            End SyncLock
        End Function
    End Class

    ''' <summary>Turns hex text or a tag URI into the tag a registered sub-factory makes of it.</summary>
    Public Class EPCEncodingFactory
        ' PC (4 hex digits), an optional separator ("-", ":" or ByteBase16Prefix), then the EPC words.
        Private Const HexPattern As String = "^\s*([0-9A-F]{4})[-:x]?((?:[0-9A-F]{4})+)\s*$"
        Private Const UriPrefixPattern As String = "^urn:[^:]+:tag:"

        ''' <summary>Hex text or a tag URI; never throws.</summary>
        Public Shared Function TryParse(Text As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            If String.IsNullOrWhiteSpace(Text) Then Return False
            Return TryParseHex(Text, Tag) OrElse TryParseRawUri(Text, Tag)
        End Function

        Public Shared Function TryParseHex(Hex As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            Dim m As Match = Regex.Match(If(Hex, ""), HexPattern, RegexOptions.IgnoreCase)
            If Not m.Success Then Return False
            Dim PC As UShort = Convert.ToUInt16(m.Groups(1).Value, 16)
            Dim Words((m.Groups(2).Length \ 4) - 1) As UShort
            For i As Integer = 0 To Words.Length - 1
                Words(i) = Convert.ToUInt16(m.Groups(2).Value.Substring(4 * i, 4), 16)
            Next
            If GetNumWordsFromPC(PC) <> Words.Length OrElse Not GetNSIToggleBitFromPC(PC) Then Return False
            For Each f As NonEPCTagSubFactory In NonEPCTagFactory.SubFactories()
                If f.IsValidAFI(GetAFIFromPC(PC)) Then
                    Try
                        Tag = f.Create(Words.Length * 16, PC, Words)
                    Catch
                        Tag = Nothing
                    End Try
                    If Tag IsNot Nothing Then Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>A tag URI, full ("urn:nid:tag:type:body") or short ("type:body").</summary>
        Public Shared Function TryParseRawUri(Uri As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            If String.IsNullOrWhiteSpace(Uri) Then Return False
            Dim ShortForm As String = Regex.Replace(Uri, UriPrefixPattern, "", RegexOptions.IgnoreCase)
            For Each f As NonEPCTagSubFactory In NonEPCTagFactory.SubFactories()
                Try
                    If f.IsValidTagEncoding(Uri) OrElse f.IsValidTagEncoding(ShortForm) Then Tag = f.ParseTagEncodingUri(Uri)
                Catch
                    Tag = Nothing
                End Try
                If Tag IsNot Nothing Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
