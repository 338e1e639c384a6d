' Stand-in for the maker's RenleTro.Utility library: the Misc file-name member that 004 and 006 call,
' written from their callers. Other Misc members are in other files (Partial).
Imports System.IO

Namespace RenleTro.Utility

    Partial Public Class Misc

        ''' <summary>Name with each character that a file name may not hold replaced by Replacement.</summary>
        Public Shared Function RemoveIllegalCharsInFileName(Name As String, Optional Replacement As String = "") As String
            For Each c As Char In Path.GetInvalidFileNameChars()
                Name = Name.Replace(c.ToString(), Replacement)
            Next
            Return Name
        End Function

    End Class

End Namespace
