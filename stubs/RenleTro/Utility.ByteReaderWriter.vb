' Stand-in for the maker's RenleTro.Utility library: ByteReader and ByteWriter as CabineTRACK's parts call
' them, written from their callers. Both use big-endian order, so text bytes keep their order in a number.
Imports System.Collections.Generic
Imports System.IO

Namespace RenleTro.Utility

    ''' <summary>Reads numbers from bytes, most significant byte first.</summary>
    Public Class ByteReader
        Inherits BinaryReader

        Public Sub New(Data As Byte())
            MyBase.New(New MemoryStream(Data))
        End Sub

        Public Overrides Function ReadUInt16() As UShort
            Return CUShort(ReadBigEndian(2))
        End Function
        Public Overrides Function ReadUInt32() As UInteger
            Return CUInt(ReadBigEndian(4))
        End Function
        Public Overrides Function ReadUInt64() As ULong
            Return ReadBigEndian(8)
        End Function

        Private Function ReadBigEndian(Count As Integer) As ULong
            Dim Bytes As Byte() = ReadBytes(Count)
            If Bytes.Length < Count Then Throw New EndOfStreamException()
            Dim v As ULong = 0
            For Each b As Byte In Bytes
                v = (v << 8) Or b
            Next
            Return v
        End Function
    End Class

    ''' <summary>Writes numbers as bytes, most significant byte first; Data holds what was written.</summary>
    Public Class ByteWriter
        Private ReadOnly mData As New List(Of Byte)

        Public Sub Write(Value As Byte)
            mData.Add(Value)
        End Sub
        Public Sub Write(Value As UShort)
            WriteBigEndian(Value, 2)
        End Sub
        Public Sub Write(Value As UInteger)
            WriteBigEndian(Value, 4)
        End Sub
        Public Sub Write(Value As ULong)
            WriteBigEndian(Value, 8)
        End Sub

        Public ReadOnly Property Data As Byte()
            Get
                Return mData.ToArray()
            End Get
        End Property

        Private Sub WriteBigEndian(Value As ULong, Count As Integer)
            For i As Integer = Count - 1 To 0 Step -1
                mData.Add(CByte((Value >> (8 * i)) And &HFFUL))
            Next
        End Sub
    End Class

End Namespace
