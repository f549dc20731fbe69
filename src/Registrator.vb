Imports System.Security.Cryptography

''' <summary>
''' Signs and checks text with RSA over SHA-1, using keys supplied as RSA XML strings.
''' ComputeSignature signs with EncodeKey and returns Base64 through its ByRef argument. Verify
''' checks such a signature against DecodeKey. Both turn the text into bytes with StringToArray, one
''' byte per character from Asc, so signer and checker must pass exactly the same text.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
Friend Class Registrator

	Public Property DecodeKey() As String
	Public Property EncodeKey() As String

	Public Sub New()
	End Sub

	Public Sub New(ByVal Decode As String)
		DecodeKey = Decode
	End Sub

	Public Sub New(ByVal Decode As String, ByVal Encode As String)
		DecodeKey = Decode
		EncodeKey = Encode
	End Sub

	Private Function StringToArray(ByVal Text As String) As Byte()

		Dim Bytes() As Byte
		Dim i As Integer

		ReDim Bytes(Text.Length - 1)

		For i = 0 To Text.Length - 1
			Bytes(i) = Asc(Text.Chars(i))
		Next i

		Return Bytes
	End Function

	Public Function Verify(ByVal Text As String, ByVal Signature As String) As Boolean

		Dim RSA As RSACryptoServiceProvider
		Dim SHA As SHA1CryptoServiceProvider
		Dim Bytes() As Byte
		Dim SHABytes() As Byte

		Try

			RSA = New RSACryptoServiceProvider
			RSA.FromXmlString(DecodeKey)

			SHA = New SHA1CryptoServiceProvider
			Bytes = StringToArray(Text)
			SHABytes = Convert.FromBase64String(Signature)

			' Malformed key XML and invalid Base64 both land in the catch and return False, which
			' looks the same as a real mismatch.
			Return RSA.VerifyData(Bytes, SHA, SHABytes)

		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function ComputeSignature(ByVal Text As String, ByRef Signature As String) As Boolean

		Dim RSA As RSACryptoServiceProvider
		Dim SHA As SHA1CryptoServiceProvider
		Dim Bytes() As Byte
		Dim SHABytes() As Byte

		Try
			RSA = New RSACryptoServiceProvider
			' SignData needs the private part of the key. If EncodeKey lacks it, the call throws,
			' the method returns False and Signature is left unchanged.
			RSA.FromXmlString(EncodeKey)

			SHA = New SHA1CryptoServiceProvider
			Bytes = StringToArray(Text)
			SHABytes = RSA.SignData(Bytes, SHA)

			' The signature is returned as Base64, the form Verify expects to decode.
			Signature = Convert.ToBase64String(SHABytes)
			Return True

		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
