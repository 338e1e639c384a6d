' Stand-in for the maker's RenleTro.Utility library: XmlHelper, the XmlSerializer-based helpers that 006's
' messages call, written from their callers.
Imports System.IO
Imports System.Xml.Serialization

Namespace RenleTro.Utility

    Public Class XmlHelper

        ''' <summary>The short name of Obj's class.</summary>
        Public Shared Function GetClassName(Obj As Object) As String
            Return Obj.GetType().Name
        End Function

        Public Shared Function XmlSerialize(Of T)(Obj As T) As String
            Using Writer As New StringWriter()
                Dim Serializer As New XmlSerializer(GetType(T))
                Serializer.Serialize(Writer, Obj)
                Return Writer.ToString()
            End Using
        End Function

        Public Shared Function XmlDeserialize(Of T)(Reader As TextReader) As T
            Return CType(New XmlSerializer(GetType(T)).Deserialize(Reader), T)
        End Function

        Public Shared Function XmlDeserialize(Of T)(Xml As String) As T
            Return XmlDeserialize(Of T)(New StringReader(Xml))
        End Function

        ''' <summary>Throws when Xml is not a serialized ObjType (its root element differs).</summary>
        Public Shared Function XmlDeserialize(Xml As String, ObjType As Type) As Object
            Return New XmlSerializer(ObjType).Deserialize(New StringReader(Xml))
        End Function

    End Class

End Namespace
