Namespace Global.DalnoZo
	''' <summary>
	''' A package of folders and files. Save writes this layout:
	''' - Numbers are Int32 unless named Int64 or Byte, little-endian unless BigEndian is set.
	''' - A name is its byte count, then its bytes: UTF-16 when UnicodeNames is set, else UTF-8.
	''' - A date is a Byte, 1 when a date follows and 0 when none is given, then the Int64 ticks
	'''   of the date in UTC.
	''' - The header: the ASCII bytes "LSP", Version, Byte UnicodeNames, Byte BigEndian, Reserved,
	'''   Alignment and NameFormat, as given to New. Then the root folder, whose name is empty.
	''' - An entry: Byte 0 for a folder or 1 for a file, then its name.
	''' - A folder: Byte Hidden, its date, its entry count, then each entry.
	''' - A file: Byte flags (1 hidden, 2 read-only, 4 compressed, 8 system), its date, its Int64
	'''   length, zero bytes up to the next multiple of Alignment from the package's start, then
	'''   its content.
	''' </summary>
	Public Class LSPArchive
		Implements IDisposable
		Public Enum NameFormats As Integer
			None = 0
		End Enum
		Public Version As Integer
		Public UnicodeNames As Boolean
		Public BigEndian As Boolean
		Public Reserved As Integer
		Public Alignment As Integer
		Public NameFormat As NameFormats
		Public Root As DirectoryLSPEntry
		Public Sub New(ByVal Version As Integer, ByVal UnicodeNames As Boolean, ByVal BigEndian As Boolean, ByVal Reserved As Integer, ByVal Alignment As Integer, ByVal NameFormat As NameFormats)
			Me.Version = Version
			Me.UnicodeNames = UnicodeNames
			Me.BigEndian = BigEndian
			Me.Reserved = Reserved
			Me.Alignment = Alignment
			Me.NameFormat = NameFormat
			Me.Root = New DirectoryLSPEntry(Me, False, Nothing, "")
		End Sub
		Public MustInherit Class LSPEntry
			Public Archive As LSPArchive
			Public Name As String
			Public Sub New(ByVal Archive As LSPArchive, ByVal Name As String)
				Me.Archive = Archive
				Me.Name = Name
			End Sub
		End Class
		Public Class DirectoryLSPEntry
			Inherits LSPEntry
			Public Hidden As Boolean
			Public ModifiedDate As Nullable(Of DateTime)
			Public Entries As New List(Of LSPEntry)
			Public Sub New(ByVal Archive As LSPArchive, ByVal Hidden As Boolean, ByVal ModifiedDate As Nullable(Of DateTime), ByVal Name As String)
				MyBase.New(Archive, Name)
				Me.Hidden = Hidden
				Me.ModifiedDate = ModifiedDate
			End Sub
			''' <summary>
			''' The entry of that name in this folder, or with Recursive in the folders below it
			''' too, or Nothing.
			''' </summary>
			Public Function FindEntry(ByVal Name As String, ByVal IgnoreCase As Boolean, ByVal Recursive As Boolean) As LSPEntry
				For Each Entry As LSPEntry In Me.Entries
					If String.Compare(Entry.Name, Name, IgnoreCase) = 0 Then
						Return Entry
					End If
				Next Entry
				If Recursive Then
					For Each Entry As LSPEntry In Me.Entries
						If TypeOf Entry Is DirectoryLSPEntry Then
							Dim Found As LSPEntry = DirectCast(Entry, DirectoryLSPEntry).FindEntry(Name, IgnoreCase, True)
							If Found IsNot Nothing Then
								Return Found
							End If
						End If
					Next Entry
				End If
				Return Nothing
			End Function
		End Class
		Public Class FileLSPEntry
			Inherits LSPEntry
			Public Hidden As Boolean
			Public [ReadOnly] As Boolean
			Public Compressed As Boolean
			Public System As Boolean
			Public ModifiedDate As Nullable(Of DateTime)
			Public Streamable As IStreamable
			Public Sub New(ByVal Archive As LSPArchive, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal Compressed As Boolean, ByVal System As Boolean, ByVal ModifiedDate As Nullable(Of DateTime), ByVal Name As String, ByVal Streamable As IStreamable)
				MyBase.New(Archive, Name)
				Me.Hidden = Hidden
				Me.ReadOnly = [ReadOnly]
				Me.Compressed = Compressed
				Me.System = System
				Me.ModifiedDate = ModifiedDate
				Me.Streamable = Streamable
			End Sub
			Public Function Open(ByVal Read As Boolean, ByVal Write As Boolean) As IO.Stream
				Return Me.Streamable.Open(Read, Write)
			End Function
		End Class

		Public Sub Save(ByVal Output As IO.Stream)
			Dim Start As Long = Output.Position
			Output.Write(Text.Encoding.ASCII.GetBytes("LSP"), 0, 3)
			Me.WriteNumber(Output, BitConverter.GetBytes(Me.Version))
			Output.WriteByte(If(Me.UnicodeNames, 1, 0))
			Output.WriteByte(If(Me.BigEndian, 1, 0))
			Me.WriteNumber(Output, BitConverter.GetBytes(Me.Reserved))
			Me.WriteNumber(Output, BitConverter.GetBytes(Me.Alignment))
			Me.WriteNumber(Output, BitConverter.GetBytes(CInt(Me.NameFormat)))
			Me.SaveEntry(Output, Start, Me.Root)
		End Sub
		Private Sub SaveEntry(ByVal Output As IO.Stream, ByVal Start As Long, ByVal Entry As LSPEntry)
			Dim Name As Byte() = If(Me.UnicodeNames, Text.Encoding.Unicode, Text.Encoding.UTF8).GetBytes(Entry.Name)
			Output.WriteByte(If(TypeOf Entry Is FileLSPEntry, 1, 0))
			Me.WriteNumber(Output, BitConverter.GetBytes(Name.Length))
			Output.Write(Name, 0, Name.Length)
			If TypeOf Entry Is DirectoryLSPEntry Then
				Dim Directory As DirectoryLSPEntry = DirectCast(Entry, DirectoryLSPEntry)
				Output.WriteByte(If(Directory.Hidden, 1, 0))
				Me.WriteDate(Output, Directory.ModifiedDate)
				Me.WriteNumber(Output, BitConverter.GetBytes(Directory.Entries.Count))
				For Each Child As LSPEntry In Directory.Entries
					Me.SaveEntry(Output, Start, Child)
				Next Child
			Else
				Dim File As FileLSPEntry = DirectCast(Entry, FileLSPEntry)
				Output.WriteByte(If(File.Hidden, 1, 0) Or If(File.ReadOnly, 2, 0) Or If(File.Compressed, 4, 0) Or If(File.System, 8, 0))
				Me.WriteDate(Output, File.ModifiedDate)
				Using Content As IO.Stream = File.Open(True, False)
					Me.WriteNumber(Output, BitConverter.GetBytes(Content.Length))
					Dim Padding As Integer = CInt((Me.Alignment - (Output.Position - Start) Mod Me.Alignment) Mod Me.Alignment)
					Output.Write(New Byte(0 To Padding - 1) {}, 0, Padding)
					Content.CopyTo(Output)
				End Using
			End If
		End Sub
		Private Sub WriteDate(ByVal Output As IO.Stream, ByVal ModifiedDate As Nullable(Of DateTime))
			Output.WriteByte(If(ModifiedDate.HasValue, 1, 0))
			If ModifiedDate.HasValue Then
				Me.WriteNumber(Output, BitConverter.GetBytes(ModifiedDate.Value.ToUniversalTime.Ticks))
			End If
		End Sub
		Private Sub WriteNumber(ByVal Output As IO.Stream, ByVal Bytes As Byte())
			If BitConverter.IsLittleEndian = Me.BigEndian Then
				Array.Reverse(Bytes)
			End If
			Output.Write(Bytes, 0, Bytes.Length)
		End Sub

		''' <summary>
		''' Disposes the streamables of every file entry that holds something.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			Me.DisposeEntry(Me.Root)
		End Sub
		Private Sub DisposeEntry(ByVal Entry As LSPEntry)
			If TypeOf Entry Is DirectoryLSPEntry Then
				For Each Child As LSPEntry In DirectCast(Entry, DirectoryLSPEntry).Entries
					Me.DisposeEntry(Child)
				Next Child
			ElseIf TypeOf DirectCast(Entry, FileLSPEntry).Streamable Is IDisposable Then
				DirectCast(DirectCast(Entry, FileLSPEntry).Streamable, IDisposable).Dispose()
			End If
		End Sub
	End Class
End Namespace
