Namespace Global.DalnoZo
	''' <summary>
	''' The standard CRC-32: reflected polynomial EDB88320, initial value and final xor FFFFFFFF.
	''' Example: the bytes of "123456789" give CBF43926.
	''' </summary>
	Public Class CRC32Hash
		Public Shared ReadOnly Table As UInteger() = CreateTable()
		Public Value As UInteger = &HFFFFFFFFUI
		Private Shared Function CreateTable() As UInteger()
			Dim Table(0 To 255) As UInteger
			For Index As UInteger = 0 To 255
				Dim Value As UInteger = Index
				For Bit As Integer = 0 To 7
					Value = If((Value And 1UI) <> 0, (Value >> 1) Xor &HEDB88320UI, Value >> 1)
				Next Bit
				Table(Index) = Value
			Next Index
			Return Table
		End Function
		''' <summary>
		''' Adds one byte, given in the low 8 bits.
		''' </summary>
		Public Sub AddChar(ByVal Value As UInteger)
			Me.Value = Table((Me.Value Xor Value) And &HFFUI) Xor (Me.Value >> 8)
		End Sub
		Public Function GetHash() As UInteger
			Return Not Me.Value
		End Function
	End Class
End Namespace
