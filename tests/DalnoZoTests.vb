' The rules of the DalnoZo library that the jobs rest on.
Public Class DalnoZoTests
	''' <summary>
	''' The bytes of "123456789" must give the standard check value CBF43926, and each hash format
	''' must read back.
	''' </summary>
	<Fact>
	Public Sub CRC32IsTheStandardOneAndHashTextReadsBack()
		Dim CRC32Hash As New CRC32Hash
		For Each Character As Char In "123456789"
			' Each character is ASCII, so AscW gives its byte value, and AddChar uses only the low
			' 8 bits of it.
			CRC32Hash.AddChar(AscW(Character))
		Next Character
		Assert.Equal("CBF43926", Util.FormatHash(CRC32Hash.GetHash()))
		' FormatHash of a UInteger is plain hex that UInteger.Parse with HexNumber reads back as
		' the same value.
		Assert.Equal(&HCBF43926UI, UInteger.Parse(Util.FormatHash(&HCBF43926UI), Globalization.NumberStyles.HexNumber))
		' Small values are padded to eight digits: 255 is "FF", so five zeros come before it.
		Assert.Equal("000000FF", Util.FormatHash(255UI))
		Dim Hash As Byte() = {0, 1, 171, 255}
		' Bytes 0, 1, 171 and 255 give "00", "01", "AB" and "FF", joined with the dashes of
		' BitConverter.ToString removed.
		Assert.Equal("0001ABFF", Util.FormatHash(Hash))
		' ParseHash reads the eight digits two at a time, so it gives back four bytes.
		Assert.Equal(Hash, Util.ParseHash(Util.FormatHash(Hash)))
	End Sub

	<Fact>
	Public Sub FileSystemListsAndMapsNestedFolders()
		Dim PhysicalPath As String = Helpers.NewFolder()
		Directory.CreateDirectory(Path.Combine(PhysicalPath, "a", "b"))
		File.WriteAllText(Path.Combine(PhysicalPath, "a", "b", "c.txt"), "c")
		File.WriteAllText(Path.Combine(PhysicalPath, "d.txt"), "d")
		Dim FileSystem As New DalnoZo.FileSystem
		' The mount is read-only and has the Directory attribute. Create is False because the
		' folder already exists.
		FileSystem.MountPhysicalDirectory("GamePath", True, FileAttributes.Directory, False, PhysicalPath, False)
		' GetFileSystemEntries gives no fixed order, so the names are sorted. The nested "a/b" is
		' listed only as "a".
		Assert.Equal({"a", "d.txt"}, FileSystem.GetEntries("GamePath", False, False).OrderBy(Function(Name) Name))
		Assert.Equal({"c.txt"}, FileSystem.GetEntries("GamePath/a/b", False, False))
		' A path without "/" is decided by the mount's attributes alone. Here they include
		' Directory, so asking for folders gives True.
		Assert.True(FileSystem.Exists("GamePath", False, True, False, False))
		Assert.True(FileSystem.Exists("GamePath/a/b", False, True, False, False))
		' c.txt is a file and Files is False, so the answer is False.
		Assert.False(FileSystem.Exists("GamePath/a/b/c.txt", False, True, False, False))
		Assert.False(FileSystem.Exists("GamePath/missing", False, True, False, False))
		Assert.Equal(Path.Combine(PhysicalPath, "a", "b", "c.txt"), FileSystem.GetPhysicalPath("GamePath/a/b/c.txt", False, False))
		Using Reader As New StreamReader(New FileSystemStreamable(FileSystem, "GamePath/a/b/c.txt", False, False).Open(True, False))
			Assert.Equal("c", Reader.ReadToEnd)
		End Using
		' d.txt exists, but asking ForWriting on a read-only mount throws before any name below
		' the mount is resolved.
		Assert.Throws(Of UnauthorizedAccessException)(Sub() FileSystem.GetPhysicalPath("GamePath/d.txt", False, True))
		Assert.Throws(Of DirectoryNotFoundException)(Sub() FileSystem.GetPhysicalPath("Other/d.txt", False, False))
	End Sub

	<Fact>
	Public Sub ReleasableDisposesWithTheLastReference()
		Dim Stream As New MemoryStream({1, 2, 3})
		' The Releasable starts with one reference, held by the test.
		Dim Releasable As New Releasable(Of Stream)(Stream)
		' The StreamStreamable adds its own reference, which makes two.
		Dim StreamStreamable As New StreamStreamable(Releasable)
		' Only the StreamStreamable's reference remains, so the stream stays open.
		Releasable.Release()
		Assert.True(Stream.CanRead)
		' Each Open copies from position 0 and then puts the position back, so both copies hold
		' all three bytes and start with 1.
		For Each Attempt As Integer In {1, 2}
			Using Copy As Stream = StreamStreamable.Open(True, False)
				Assert.Equal(3, Copy.Length)
				Assert.Equal(1, Copy.ReadByte())
			End Using
		Next Attempt
		Assert.True(Stream.CanRead)
		' This releases the last reference, so the MemoryStream is disposed and can no longer be
		' read.
		StreamStreamable.Dispose()
		Assert.False(Stream.CanRead)
	End Sub

	<Fact>
	Public Sub SavedPackageReadsBackByItsLayout()
		' Version 5, UTF-8 names, little-endian and alignment 512 are the settings ReadPackage
		' checks.
		Dim Archive As New LSPArchive(5, False, False, 0, 512, LSPArchive.NameFormats.None)
		Dim Folder As New LSPArchive.DirectoryLSPEntry(Archive, False, Nothing, "GamePath")
		Archive.Root.Entries.Add(Folder)
		Dim ModifiedDate As New Date(2020, 5, 6, 7, 8, 9, DateTimeKind.Utc)
		Folder.Entries.Add(New LSPArchive.FileLSPEntry(Archive, True, False, False, True, ModifiedDate, "a.txt", New StreamStreamable(New Releasable(Of Stream)(New MemoryStream({65, 66})))))
		Archive.Root.Entries.Add(New LSPArchive.FileLSPEntry(Archive, False, True, True, False, Nothing, "b.bin", New StreamStreamable(New Releasable(Of Stream)(New MemoryStream()))))
		' With IgnoreCase set, "GAMEPATH" matches the folder named "GamePath".
		Assert.Same(Folder, Archive.Root.FindEntry("GAMEPATH", True, False))
		' Recursive is False, so a.txt inside GamePath is not searched for.
		Assert.Null(Archive.Root.FindEntry("a.txt", True, False))
		Dim Package As New MemoryStream
		Archive.Save(Package)
		Archive.Dispose()
		Dim Entries As List(Of Helpers.PackageEntry) = Helpers.ReadPackage(Package.ToArray)
		' Entries are written depth-first: the root, then GamePath and its file, then the root's
		' second entry.
		Assert.Equal({"", "GamePath", "GamePath/a.txt", "b.bin"}, Entries.Select(Function(Entry) Entry.Path))
		Assert.Equal({True, True, False, False}, Entries.Select(Function(Entry) Entry.IsFolder))
		' a.txt is hidden (1) and system (8), so its flags byte is 9.
		Assert.Equal(1 Or 8, Entries(2).Flags)
		' b.bin is read-only (2) and compressed (4), so its flags byte is 6.
		Assert.Equal(2 Or 4, Entries(3).Flags)
		' The date is already in UTC, so ToUniversalTime leaves its ticks as they are.
		Assert.Equal(ModifiedDate.Ticks, Entries(2).ModifiedTicks)
		' With no date, the marker byte is 0 and no ticks follow it.
		Assert.Null(Entries(3).ModifiedTicks)
		Assert.Equal({65, 66}, Entries(2).Content)
		' A file of length 0 still gets its padding up to 512, which ReadPackage checks before it
		' reads nothing.
		Assert.Empty(Entries(3).Content)
	End Sub
End Class
