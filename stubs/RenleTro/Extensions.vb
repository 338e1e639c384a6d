' Stand-in for the maker's RenleTro.Extensions library: the string test that 005's frmEditStation
' calls (StrEmpty), written from its caller.
Namespace RenleTro.Extensions

    Public Module StringExtensions
        ''' <summary>True for Nothing or "".</summary>
        Public Function StrEmpty(Text As String) As Boolean
            Return String.IsNullOrEmpty(Text)
        End Function
    End Module

End Namespace
