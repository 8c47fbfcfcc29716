' Holds message-building types for the payment module. Token records a token kind and an XML
' format string. Data builds its shared tokens and the FS string entirely from carriage-return
' strings. The other classes here are declared with no members.
Imports System.Collections.Specialized
Imports System.Security.Cryptography

Module ISO
	Public Class Token
		Public Enum enumTokenType
			[Single]
			[Class]
			[Namespace]
			Root
		End Enum

		Private ReadOnly _tokenType As enumTokenType

		Private ReadOnly _attributeAndValue As StringDictionary

		Private ReadOnly _XmlFormat As String

		Public ReadOnly Property XmlFormat As String
			Get
				Return _XmlFormat
			End Get
		End Property

		''' <summary>
		''' Only a two-argument call sets any state: args(0) is cast to enumTokenType and args(1) to
		''' String, so a wrong argument type throws InvalidCastException. With three or any other
		''' count of arguments, both fields keep their defaults, which are Single and Nothing.
		''' </summary>
		Public Sub New(ParamArray args As Object())
			If args.Length = 2 Then
				_tokenType = CType(args(0), enumTokenType)
				_XmlFormat = CType(args(1), String)
			ElseIf args.Length = 3 Then
			End If
		End Sub
	End Class
	Public Class Data
		Public Shared ReadOnly Member_Carriage_Start As Token
		Public Shared ReadOnly Member_Carriage_End As Token
		Public Shared ReadOnly Member_Fs_Start As Token
		Public Shared ReadOnly Member_Fs_End As Token
		Public Shared ReadOnly Member_Record_Start As Token
		Public Shared ReadOnly Member_Record_End As Token

		Public Shared ReadOnly Member_Start As Token
		Public Shared ReadOnly Member_End As Token
		''' <summary>
		''' The shared field initializers below run before this body, so each CHR_ string is already
		''' set when the tokens are built. Member_Start and Member_End refer to the same instances
		''' as the carriage tokens rather than to new ones.
		''' </summary>
		Shared Sub New()
			Member_Carriage_Start = New Token(Token.enumTokenType.[Single], CHR_CARRIAGE_START)
			Member_Carriage_End = New Token(Token.enumTokenType.[Single], CHR_CARRIAGE_END)

			Member_Fs_Start = New Token(Token.enumTokenType.[Single], CHR_FS_START)
			Member_Fs_End = New Token(Token.enumTokenType.[Single], CHR_FS_END)
			Member_Record_Start = New Token(Token.enumTokenType.[Single], CHR_RECORD_START)
			Member_Record_End = New Token(Token.enumTokenType.[Single], CHR_RECORD_END)

			Member_Start = Member_Carriage_Start
			Member_End = Member_Carriage_End
		End Sub

		Public Shared ReadOnly CHR_CARRIAGE_START As String = vbCr
		Public Shared ReadOnly CHR_CARRIAGE_END As String = vbCr

		Public Shared ReadOnly CHR_FS_START As String = ControlChars.Cr

		Public Shared ReadOnly CHR_FS_END As String = vbCr

		Public Shared ReadOnly CHR_RECORD_START As String = vbCr

		Public Shared ReadOnly CHR_RECORD_END As String = vbCr

		''' <summary>
		''' Concatenates the two FS strings, so FS holds two carriage returns.
		''' </summary>
		Public Shared FS As String = String.Format("{0}{1}", CHR_FS_START, CHR_FS_END)
	End Class

	Public Class Head

	End Class

	Public Class XmlRequestComContent
	End Class

	Public Class XmlResponseComContent
	End Class

	Public Class XmlPosRequest
	End Class

	Public Class PosHeader
	End Class

	Public Class SVT
	End Class
End Module
