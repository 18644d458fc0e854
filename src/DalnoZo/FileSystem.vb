Namespace Global.DalnoZo
	''' <summary>
	''' A virtual tree over mounted physical folders. A path is a mount's name followed by the
	''' "/"-separated names below it. Example: with "GamePath" mounted on C:\Game,
	''' "GamePath/Mods/a.txt" is C:\Game\Mods\a.txt. IgnoreCase lets each name match without
	''' regard to case where no exact match exists; ForWriting refuses a read-only mount.
	''' </summary>
	Public Class FileSystem
		Public Class Mount
			Public [ReadOnly] As Boolean
			Public Attributes As IO.FileAttributes
			Public PhysicalPath As String
		End Class
		Public Mounts As New Dictionary(Of String, Mount)
		''' <summary>
		''' Attributes are those of the mount itself. Create makes the physical folder if it is
		''' missing. Mounting a name again throws unless Replace is set.
		''' </summary>
		Public Sub MountPhysicalDirectory(ByVal Name As String, ByVal [ReadOnly] As Boolean, ByVal Attributes As IO.FileAttributes, ByVal Create As Boolean, ByVal PhysicalPath As String, ByVal Replace As Boolean)
			If Create Then
				IO.Directory.CreateDirectory(PhysicalPath)
			End If
			Dim Mount As New Mount With {.ReadOnly = [ReadOnly], .Attributes = Attributes, .PhysicalPath = PhysicalPath}
			If Replace Then
				Me.Mounts(Name) = Mount
			Else
				Me.Mounts.Add(Name, Mount)
			End If
		End Sub
		Public Function FindMount(ByVal Name As String, ByVal IgnoreCase As Boolean) As Mount
			For Each Pair As KeyValuePair(Of String, Mount) In Me.Mounts
				If String.Compare(Pair.Key, Name, IgnoreCase) = 0 Then
					Return Pair.Value
				End If
			Next Pair
			Return Nothing
		End Function
		Public Function GetPhysicalPath(ByVal Path As String, ByVal IgnoreCase As Boolean, ByVal ForWriting As Boolean) As String
			Dim Names() As String = Path.Split("/"c)
			Dim Mount As Mount = Me.FindMount(Names(0), IgnoreCase)
			If Mount Is Nothing Then
				Throw New IO.DirectoryNotFoundException("Not mounted: " & Names(0))
			ElseIf ForWriting AndAlso Mount.ReadOnly Then
				Throw New UnauthorizedAccessException("Mounted read-only: " & Names(0))
			End If
			Dim PhysicalPath As String = Mount.PhysicalPath
			For Index As Integer = 1 To Names.Length - 1
				Dim NextPath As String = IO.Path.Combine(PhysicalPath, Names(Index))
				If IgnoreCase AndAlso Not IO.File.Exists(NextPath) AndAlso Not IO.Directory.Exists(NextPath) AndAlso IO.Directory.Exists(PhysicalPath) Then
					Dim Name As String = Names(Index)
					NextPath = If(IO.Directory.GetFileSystemEntries(PhysicalPath).FirstOrDefault(Function(Entry As String) String.Compare(IO.Path.GetFileName(Entry), Name, True) = 0), NextPath)
				End If
				PhysicalPath = NextPath
			Next Index
			Return PhysicalPath
		End Function
		''' <summary>
		''' The names of the files and folders directly inside a folder.
		''' </summary>
		Public Function GetEntries(ByVal Path As String, ByVal IgnoreCase As Boolean, ByVal ForWriting As Boolean) As String()
			Return IO.Directory.GetFileSystemEntries(Me.GetPhysicalPath(Path, IgnoreCase, ForWriting)).Select(Function(Entry As String) IO.Path.GetFileName(Entry)).ToArray
		End Function
		''' <summary>
		''' True for a file when Files is set and for a folder when Directories is set. A mount is
		''' a folder when its attributes say so.
		''' </summary>
		Public Function Exists(ByVal Path As String, ByVal Files As Boolean, ByVal Directories As Boolean, ByVal IgnoreCase As Boolean, ByVal ForWriting As Boolean) As Boolean
			Dim Mount As Mount = Me.FindMount(Path.Split("/"c)(0), IgnoreCase)
			If Mount Is Nothing OrElse (ForWriting AndAlso Mount.ReadOnly) Then
				Return False
			ElseIf Not Path.Contains("/") Then
				Return If((Mount.Attributes And IO.FileAttributes.Directory) <> 0, Directories, Files)
			Else
				Dim PhysicalPath As String = Me.GetPhysicalPath(Path, IgnoreCase, ForWriting)
				Return (Files AndAlso IO.File.Exists(PhysicalPath)) OrElse (Directories AndAlso IO.Directory.Exists(PhysicalPath))
			End If
		End Function
	End Class
End Namespace
