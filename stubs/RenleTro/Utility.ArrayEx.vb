' Stand-in for the maker's RenleTro.Utility library: the array helpers that CabineTRACK's parts call,
' written from their callers.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace RenleTro.Utility

    Public Module ArrayEx
        ''' <summary>Length elements of Arr from StartIndex on.</summary>
        <Extension()>
        Public Function GetSubset(Of T)(Arr As T(), StartIndex As Integer, Length As Integer) As T()
            Dim Result(Length - 1) As T
            Array.Copy(Arr, StartIndex, Result, 0, Length)
            Return Result
        End Function

        ''' <summary>Each element formatted with Format (invariant culture), Separator between them.</summary>
        <Extension()>
        Public Function AsString(Of T As IFormattable)(Arr As T(), Format As String, Separator As String) As String
            Dim sb As New StringBuilder()
            For i As Integer = 0 To Arr.Length - 1
                If i > 0 Then sb.Append(Separator)
                sb.Append(Arr(i).ToString(Format, CultureInfo.InvariantCulture))
            Next
            Return sb.ToString()
        End Function
    End Module

End Namespace
