Imports System.Threading

' The windows share one UI, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Helpers
	Public Shared Function NewFolder() As String
		Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
		Directory.CreateDirectory(Folder)
		Return Folder
	End Function

	''' <summary>
	''' Hands the scan's completed files on as MainWindow.OnProcess does until the workers end,
	''' then completes each task as MainWindow.OnCompleted does, without its save dialog.
	''' </summary>
	Friend Shared Sub Complete(ByVal Window As MainWindow)
		Do While Window.Scanner.AreWorkerThreadsRunning
			Window.ProcessCompletedFiles()
			Thread.Sleep(1)
		Loop
		Window.ProcessCompletedFiles()
		For Each Task As MainWindow.Task In Window.Tasks
			Task.OnCompleted()
		Next Task
	End Sub

	Public Shared Function CRC32(ByVal Bytes As Byte()) As UInteger
		Dim CRC32Hash As New CRC32Hash
		For Each Value As Byte In Bytes
			CRC32Hash.AddChar(Value)
		Next Value
		Return CRC32Hash.GetHash()
	End Function

	''' <summary>
	''' A profile as LoadInstallProfile reads it, from entries such as "Sub\a.txt:0000ABCD".
	''' </summary>
	Public Shared Function Profile(ParamArray Entries As String()) As Xml.XmlDocument
		Dim XML As New Xml.XmlDocument
		XML.LoadXml("<Files>" & String.Concat(Entries.Select(Function(Entry) String.Format("<File Path=""{0}"" CRC32=""{1}"" ModifiedDate=""1/01/2004 12:00:00 AM +00:00"" ReadOnly=""false"" Hidden=""false"" System=""false"" Size=""1"" />", Entry.Split(":"c)))) & "</Files>")
		Return XML
	End Function

	''' <summary>
	''' A game folder with two 8 MiB files, whose scan lasts a while.
	''' </summary>
	Public Shared Function NewLargeFolder() As String
		Dim Folder As String = NewFolder()
		For Index As Integer = 1 To 2
			File.WriteAllBytes(Path.Combine(Folder, Index & ".bin"), New Byte(0 To 8 * 1024 * 1024 - 1) {})
		Next Index
		Return Folder
	End Function

	Public Class PackageEntry
		Public Path As String
		Public IsFolder As Boolean
		Public Flags As Integer
		Public ModifiedTicks As Long?
		Public Content As Byte()
	End Class
	''' <summary>
	''' Reads a package by the layout described at the top of LSPArchive.vb, as written by the
	''' program (little-endian, UTF-8 names, alignment 512), each entry with its full path.
	''' </summary>
	Public Shared Function ReadPackage(ByVal Package As Byte()) As List(Of PackageEntry)
		Dim Reader As New BinaryReader(New MemoryStream(Package))
		Assert.Equal("LSP", Text.Encoding.ASCII.GetString(Reader.ReadBytes(3)))
		Assert.Equal(5, Reader.ReadInt32())
		Assert.Equal({0, 0}, Reader.ReadBytes(2))
		Assert.Equal({0, 512, 0}, {Reader.ReadInt32(), Reader.ReadInt32(), Reader.ReadInt32()})
		Dim Entries As New List(Of PackageEntry)
		ReadEntry(Reader, "", Entries)
		Assert.Equal(Package.Length, Reader.BaseStream.Position)
		Return Entries
	End Function
	Private Shared Sub ReadEntry(ByVal Reader As BinaryReader, ByVal Parent As String, ByVal Entries As List(Of PackageEntry))
		Dim Entry As New PackageEntry With {.IsFolder = Reader.ReadByte() = 0}
		Dim Name As String = Text.Encoding.UTF8.GetString(Reader.ReadBytes(Reader.ReadInt32()))
		Entry.Path = If(Parent = "", Name, Parent & "/" & Name)
		Entry.Flags = Reader.ReadByte()
		Entry.ModifiedTicks = If(Reader.ReadByte() = 1, Reader.ReadInt64(), New Long?)
		Entries.Add(Entry)
		If Entry.IsFolder Then
			For Index As Integer = 1 To Reader.ReadInt32()
				ReadEntry(Reader, Entry.Path, Entries)
			Next Index
		Else
			Dim Length As Long = Reader.ReadInt64()
			Reader.BaseStream.Position += (512 - Reader.BaseStream.Position Mod 512) Mod 512
			Assert.Equal(0, Reader.BaseStream.Position Mod 512)
			Entry.Content = Reader.ReadBytes(CInt(Length))
		End If
	End Sub
End Class
