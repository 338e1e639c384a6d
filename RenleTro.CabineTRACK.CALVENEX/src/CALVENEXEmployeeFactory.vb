Option Strict On
Option Explicit On
Option Infer Off

Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Sub-factory that connects CALVENEXEmployee to the non-EPC tag factory; all parsing and
''' validation is delegated to CALVENEXEmployee.
''' </summary>
Public Class CALVENEXEmployeeFactory
	Inherits NonEPCTagSubFactory

#Region "Singleton"

	''' <summary>
	''' Created once per process; Register passes this same object, so Instance and the
	''' registered factory are always the same object.
	''' </summary>
	Protected Shared mInstance As New CALVENEXEmployeeFactory
	Public Shared ReadOnly Property Instance() As CALVENEXEmployeeFactory
		Get
			Return CALVENEXEmployeeFactory.mInstance
		End Get
	End Property

#End Region

#Region "Registration"

	''' <summary>
	''' Register this factory so that the enclosing framework is aware of its presence
	''' </summary>
	Public Shared Sub Register()
		NonEPCTagFactory.Register(CALVENEXEmployeeFactory.mInstance)
	End Sub

#End Region

	''' <summary>
	''' Is the AFI valid?
	''' </summary>
	''' <param name="AFI">byte</param>
	Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
		' Only AFI 7 is accepted. The bay factory accepts 7 as well, so Create's PC and
		' content checks decide which factory applies.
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
		Return System.Text.RegularExpressions.Regex.IsMatch(Uri, CALVENEXEmployee.UriRegexPatternTag)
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
		' IsValidGen2PC also requires AFI 7, so the constructor's ArgumentException for a
		' wrong AFI is not reached from here.
		If (Not CALVENEXEmployee.IsValidGen2PC(Gen2PC)) Then
			Return Nothing
		Else
			Dim Ret As New CALVENEXEmployee(Gen2PC, EPCData)
			' A tag whose fields fail IsValid is dropped, and Nothing is returned.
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
		' A non-matching URI throws EPCUriInvalidException rather than returning Nothing.
		Return CALVENEXEmployee.ParseTagEncodingURI(Uri)
	End Function

	''' <summary>
	''' Protected so that instances come from the shared singleton rather than being created
	''' elsewhere.
	''' </summary>
	Protected Sub New()
		MyBase.New()
	End Sub

End Class
