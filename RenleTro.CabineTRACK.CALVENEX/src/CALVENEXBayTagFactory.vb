Option Strict On
Option Explicit On
Option Infer Off

Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Sub-factory that connects bay tags to the non-EPC tag factory; all parsing and validation is
''' delegated to CALVENEXBayTag.
''' </summary>
Public Class CALVENEXBayTagFactory
	Inherits NonEPCTagSubFactory

#Region "Singleton"

	''' <summary>
	''' Created once per process; Register passes this same object, so Instance and the
	''' registered factory are always the same object.
	''' </summary>
	Protected Shared mInstance As New CALVENEXBayTagFactory
	Public Shared ReadOnly Property Instance() As CALVENEXBayTagFactory
		Get
			Return CALVENEXBayTagFactory.mInstance
		End Get
	End Property

#End Region

#Region "Registration"

	''' <summary>
	''' Register this factory so that the enclosing framework is aware of its presence
	''' </summary>
	Public Shared Sub Register()
		NonEPCTagFactory.Register(CALVENEXBayTagFactory.mInstance)
	End Sub

#End Region

	''' <summary>
	''' Is the AFI valid?
	''' </summary>
	''' <param name="AFI">byte</param>
	Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
		' Only AFI 7 is accepted. CALVENEXEmployeeFactory also accepts 7, so AFI alone does not
		' separate the two; the PC and content checks in Create do.
		Select Case AFI
			Case 7
				Return True
			Case Else
				Return False
		End Select
	End Function

	''' <summary>
	''' Is the Raw URI a valid EPCglobal Tag Encoding URI in this subfactory's scheme?
	''' </summary>
	''' <param name="Uri">String</param>
	Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
		Return System.Text.RegularExpressions.Regex.IsMatch(Uri, CALVENEXBayTag.UriRegexPatternTag)
	End Function

	''' <summary>
	''' Return a NonEPCTag implementing this scheme
	''' </summary>
	''' <param name="Gen2PC">UInt16</param>
	''' <param name="EPCData">UInt16[]</param>
	''' <returns>NonEPCTag</returns>
	Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
		' NumBits is never read by the overload below, so -1 has no effect.
		Return Me.Create(-1, Gen2PC, EPCData)
	End Function

	''' <summary>
	''' Return a NonEPCTag implementing this scheme
	''' </summary>
	''' <param name="NumBits">Int32</param>
	''' <param name="Gen2PC">UInt16</param>
	''' <param name="EPCData">UInt16[]</param>
	''' <returns>NonEPCTag</returns>
	Public Overrides Function Create(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
		' A PC that does not fit gives Nothing rather than an exception, and nothing is
		' constructed.
		If (Not CALVENEXBayTag.IsValidGen2PC(Gen2PC)) Then
			Return Nothing
		Else
			Dim Ret As New CALVENEXBayTag(Gen2PC, EPCData)
			' The PC can pass while the tag content is still invalid; such a tag is dropped,
			' and Nothing is returned.
			If (Not Ret.IsValid) Then
				Ret = Nothing
			End If
			Return Ret
		End If
	End Function

	''' <summary>
	''' Return a NonEPCTag implementing this scheme from the given Raw URI
	''' </summary>
	''' <param name="Uri">URI as String</param>
	Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
		Return CALVENEXBayTag.ParseTagEncodingURI(Uri)
	End Function

	''' <summary>
	''' Protected so that instances come from the shared singleton rather than being created
	''' elsewhere.
	''' </summary>
	Protected Sub New()
		MyBase.New()
	End Sub

End Class
