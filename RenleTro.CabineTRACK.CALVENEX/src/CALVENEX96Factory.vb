Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Linq
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Singleton sub-factory that hands tags of this type to NonEPCTagFactory. Callers reach it only
''' through Instance and Register.
''' </summary>
Public Class CALVENEX96Factory
    Inherits NonEPCTagSubFactory

#Region "Factory"

    Protected Shared mInstance As CALVENEX96Factory

    ''' <summary>
    ''' Runs once, before the first use of Instance or Register, so both always see the same object.
    ''' </summary>
    Shared Sub New()
        mInstance = New CALVENEX96Factory()
    End Sub

    ''' <summary>
    ''' Protected so outside code cannot build a second factory. Only the shared constructor and
    ''' subclasses can create one.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Use Instance to reference the factory instance
    ''' </summary>
    ''' <value>Returns a reference to the class instance</value>
    ''' <remarks>
    ''' CALVENEX96Factory is a singleton pattern that will only instance the class once.
    ''' Use this property to return the instance.
    ''' </remarks>
    Public Shared ReadOnly Property Instance() As CALVENEX96Factory
        Get
            Return mInstance
        End Get
    End Property

    ''' <summary>
    ''' Must be called by the client application to register this factory.
    ''' </summary>
    ''' <remarks>
    ''' Before using this library call this method once to register the assembly 
    ''' with EPCEncodingFactory
    ''' </remarks>
    Public Shared Sub Register()
        ' Hands over the shared instance, so repeated calls always pass the same object.
        NonEPCTagFactory.Register(mInstance)
    End Sub

#End Region

#Region "Initialization"
    ''' <summary>
    ''' Determine if specified AFI value is OK for this sub factory
    ''' </summary>
    ''' <param name="AFI">Applicaton Family Identifier byte from TID memory</param>
    ''' <returns>True if this EPC type is valid for this AFI value</returns>
    Public Overrides Function IsValidAFI([AFI] As Byte) As Boolean
        ' Accepts only the three AFI values 0x08, 0x09 and 0x0A. Every other byte is rejected.
        Select Case [AFI]
            Case CByte(&H8) To CByte(&HA)
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region

#Region "Encoding"
    ''' <summary>
    ''' Determine if URI is valid for this SubFactory
    ''' </summary>
    ''' <param name="Uri">Tag Encoding URI being tested</param>
    ''' <returns>True if this URI is of the proper type for this SubFactory</returns>
    Public Overrides Function IsValidTagEncoding(Uri As String) As Boolean
        ' All short URI prefixes are the same for different AFI
        Return Regex.IsMatch(Uri, CALVENEX96.UriRegexPatternTagShort)
    End Function

#End Region

#Region "Parsing"

    Public Overloads Overrides Function Create(Gen2PC As UShort, EPCData As UShort()) As NonEPCTag
        ' Forwards with -1 as the bit count so both overloads go through one path.
        Return Me.Create(-1, Gen2PC, EPCData)
    End Function
    Public Overloads Overrides Function Create(NumBits As Integer, Gen2PC As UShort, EPCData As UShort()) As NonEPCTag
        Dim Tag As CALVENEX96

        ' The PC word is checked before any tag is built, so a word of the wrong type yields
        ' Nothing instead of reaching the constructor.
        If Not CALVENEX96.IsValidGen2PC(Gen2PC) Then
            Return Nothing
        End If

        Tag = New CALVENEX96(Gen2PC, EPCData)
        ' A tag whose fields fail IsValid is dropped too. Callers get Nothing for both a bad PC
        ' word and bad content.
        If Not Tag.IsValid() Then
            Tag = Nothing
        End If
        Return Tag

    End Function

    Public Overrides Function ParseTagEncodingUri(Uri As String) As NonEPCTag
        Return CALVENEX96.ParseTagEncodingURI(Uri)
    End Function


#End Region

End Class
