Namespace Global.DalnoZo
	Public Class Util
		''' <summary>
		''' Eight hex digits, such as "CBF43926".
		''' </summary>
		Public Shared Function FormatHash(ByVal Hash As UInteger) As String
			Return Hash.ToString("X8")
		End Function
		''' <summary>
		''' Two hex digits a byte, which ParseHash reads back.
		''' </summary>
		Public Shared Function FormatHash(ByVal Hash As Byte()) As String
			Return BitConverter.ToString(Hash).Replace("-", "")
		End Function
		Public Shared Function ParseHash(ByVal Text As String) As Byte()
			Dim Hash(0 To Text.Length \ 2 - 1) As Byte
			For Index As Integer = 0 To Hash.Length - 1
				Hash(Index) = Convert.ToByte(Text.Substring(Index * 2, 2), 16)
			Next Index
			Return Hash
		End Function
		Public Shared Function IsValidGameEXEPath(ByVal GameEXEPath As String) As Boolean
			Return IO.File.Exists(GameEXEPath)
		End Function
		''' <summary>
		''' Asks for the game EXE. On OK it sets the EXE path and the game folder, the EXE's folder,
		''' and returns True; on Cancel it changes nothing and returns False.
		''' </summary>
		Public Shared Function BrowseForGame(ByRef GamePath As String, ByRef GameEXEPath As String, ByVal Owner As IWin32Window) As Boolean
			Using OpenFileDialog As New OpenFileDialog
				OpenFileDialog.Filter = "Game EXE (*.exe)|*.exe"
				OpenFileDialog.DefaultExt = "exe"
				OpenFileDialog.FileName = GameEXEPath
				If OpenFileDialog.ShowDialog(Owner) = DialogResult.OK Then
					GameEXEPath = OpenFileDialog.FileName
					GamePath = IO.Path.GetDirectoryName(GameEXEPath)
					Return True
				Else
					Return False
				End If
			End Using
		End Function
	End Class
End Namespace
