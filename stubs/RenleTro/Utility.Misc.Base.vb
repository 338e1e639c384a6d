' Stand-in for the maker's RenleTro.Utility library: the Misc number-base members that CabineTRACK's parts
' call, written from their callers. Other Misc members are in other files (Partial).
Namespace RenleTro.Utility

    Partial Public Class Misc
        Private Const Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        ''' <summary>The value of Text read as a number in Base (2 to 36; digits 0-9 then A-Z).</summary>
        Public Shared Function ConvertToBase(Text As String, Base As Integer) As Long
            If String.IsNullOrEmpty(Text) Then Throw New FormatException("No digits to convert.")
            Dim v As Long = 0
            For Each c As Char In Text
                Dim d As Integer = Digits.IndexOf(c)
                If d < 0 OrElse d >= Base Then Throw New FormatException(String.Format("'{0}' is not a base-{1} digit.", c, Base))
                v = v * Base + d
            Next
            Return v
        End Function

        ''' <summary>The digits of Value in Base (2 to 36), upper case.</summary>
        Public Shared Function ConvertFromBase(Value As Long, Base As Integer) As String
            Dim s As String = ""
            Do
                s = Digits(CInt(Value Mod Base)) & s
                Value \= Base
            Loop While Value > 0
            Return s
        End Function
    End Class

End Namespace
