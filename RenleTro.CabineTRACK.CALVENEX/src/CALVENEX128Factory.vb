Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Singleton sub-factory that hands CALVENEX-128 tags to NonEPCTagFactory, written as CALVENEX96Factory.
''' </summary>
Public Class CALVENEX128Factory
    Inherits NonEPCTagSubFactory

    Protected Shared mInstance As New CALVENEX128Factory()

    Protected Sub New()
    End Sub

    Public Shared ReadOnly Property Instance() As CALVENEX128Factory
        Get
            Return mInstance
        End Get
    End Property

    ''' <summary>
    ''' Must be called by the client application to register this factory.
    ''' </summary>
    Public Shared Sub Register()
        NonEPCTagFactory.Register(mInstance)
    End Sub

    ''' <summary>
    ''' AFI &H8 to &HA: filter values 0 to 2, the same AFIs as CALVENEX-96; the word count tells them apart.
    ''' </summary>
    Public Overrides Function IsValidAFI([AFI] As Byte) As Boolean
        Return [AFI] >= &H8 AndAlso [AFI] <= &HA
    End Function

    Public Overrides Function IsValidTagEncoding(Uri As String) As Boolean
        Return Regex.IsMatch(Uri, CALVENEX128.UriRegexPatternTagShort)
    End Function

    Public Overloads Overrides Function Create(Gen2PC As UShort, EPCData As UShort()) As NonEPCTag
        Return Me.Create(-1, Gen2PC, EPCData)
    End Function

    Public Overloads Overrides Function Create(NumBits As Integer, Gen2PC As UShort, EPCData As UShort()) As NonEPCTag
        If Not CALVENEX128.IsValidGen2PC(Gen2PC) Then Return Nothing
        Dim Tag As New CALVENEX128(Gen2PC, EPCData)
        If Not Tag.IsValid() Then Tag = Nothing
        Return Tag
    End Function

    Public Overrides Function ParseTagEncodingUri(Uri As String) As NonEPCTag
        Return CALVENEX128.ParseTagEncodingURI(Uri)
    End Function

End Class
