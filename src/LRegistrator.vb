''' <summary>
''' Checks a user name against a 12-character password. The name becomes a product of character
''' codes modulo 845603153. The password is read as two 30-bit numbers, and each is raised to the
''' power 27817 under the same modulus. The first result must equal the name value and the second
''' that value plus one. LS and RS are the shift helpers for the split, and any exception makes the
''' result False.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
Friend Class LRegistrator

	Public Function LS(ByVal Val As Long, ByVal Sh As Integer) As Long
		LS = Val * CLng(2 ^ Sh)
	End Function

	Public Function RS(ByVal Val As Long, ByVal Sh As Integer) As Long
		RS = Val \ 2 ^ Sh
	End Function

	Public Function Verify(ByVal User As String, ByVal Password As String) As Boolean

		Dim pwd() As Integer
		Dim i, c, d, e As Integer
		Dim f, g As Long
		Dim k As Integer
		Dim bits() As Boolean
		Dim pows() As Long
		Dim n As Long
		Dim s As String
		Dim m As Integer

		Try
			' Calculate of the first hash:
			g = 1

			s = User.ToUpper
			' Short names are padded with "A" to twelve characters, so "BOB" is hashed as
			' "BOBAAAAAAAAA".
			While s.Length < 12
				s = s & "A"
			End While

			For i = 0 To s.Length - 1
				m = Asc(s.Chars(i))
				g = g * (m Mod 256)
				' Reducing whenever g passes the modulus keeps g below 845603153 times 255, which
				' fits easily in a Long.
				If g > 845603153 Then g = g Mod 845603153
			Next i

			ReDim pwd(Password.Length - 1)
			For i = 0 To pwd.Length - 1
				pwd(i) = Asc(Password.Chars(i))
			Next i

			c = CInt(g)
			d = 0
			e = 0
			f = 0
			If Password.Length = 12 Then
				For i = 11 To 0 Step -1
					If pwd(i) > 57 Then pwd(i) = pwd(i) - 7
					f = LS(f, 5)
					' Each character is taken as a 5-bit digit. Codes above "9" drop by 7 first,
					' so "0" gives 0, "A" gives 10 and "V" gives 31. pwd(11) is loaded first and
					' ends in the highest bits.
					f = f + (pwd(i) - 48 And 31)
				Next i
				' d holds the upper 30 bits and e the lower 30 bits. When the password is not 12
				' characters long, both stay zero.
				d = RS(f, 30)
				e = f - LS(d, 30)
			End If


			k = 0
			n = 27817

			' k becomes the bit length of the exponent, 15 for 27817, which sets the size of bits
			' and pows.
			While n > 0
				k = k + 1
				n = n \ 2
			End While

			ReDim bits(k - 1), pows(k - 1)
			i = 0
			n = 27817
			While i < k
				' bits is filled least significant bit first, so bits(i) matches pows(i), the base
				' squared i times.
				If (n Mod 2) = 1 Then bits(i) = True Else bits(i) = False
				i += 1
				n = n \ 2
			End While
			pows(0) = d Mod 845603153
			For i = 1 To k - 1
				' Each value stays below the modulus, so the product of two of them stays under
				' about 7.2E17 and does not overflow a Long.
				pows(i) = pows(i - 1) * pows(i - 1) Mod 845603153
			Next i
			f = 0
			For i = 0 To k - 1
				If bits(i) = True Then
					If f = 0 Then f = 1
					f = f * pows(i) Mod 845603153
				End If
			Next i
			d = CInt(f)

			i = 0
			n = 27817
			While i < k
				If (n Mod 2) = 1 Then bits(i) = True Else bits(i) = False
				i += 1
				n = n \ 2
			End While
			pows(0) = e Mod 845603153
			For i = 1 To k - 1
				pows(i) = pows(i - 1) * pows(i - 1) Mod 845603153
			Next i
			f = 0
			For i = 0 To k - 1
				If bits(i) = True Then
					If f = 0 Then f = 1
					f = f * pows(i) Mod 845603153
				End If
			Next i
			e = CInt(f)

			If (d <> CInt(g)) Or (e <> CInt(g + 1)) Then Return False

			Return True

		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
