Imports System.Security.Cryptography
Imports System.Threading

' Each job of the window, through its own classes as MainWindow joins them.
Public Class JobTests
	''' <summary>
	''' Scans a real folder and then reads the profile back. The folder holds a dot-named file, a
	''' file of more than 3 MiB, an empty file and an empty folder.
	''' </summary>
	<Fact>
	Public Sub CreateInstallProfileRecordsEveryFile()
		Dim GamePath As String = Helpers.NewFolder()
		Directory.CreateDirectory(Path.Combine(GamePath, "Data", "Empty"))
		File.WriteAllText(Path.Combine(GamePath, "Game.exe"), "game")
		File.WriteAllText(Path.Combine(GamePath, ".hidden"), "hidden")
		' 3 MiB and 5 bytes of values cycling from 0 to 250, so the size is not a whole number of
		' MiB.
		File.WriteAllBytes(Path.Combine(GamePath, "Data", "Large.bin"), Enumerable.Range(0, 3 * 1024 * 1024 + 5).Select(Function(Index) CByte(Index Mod 251)).ToArray)
		File.WriteAllBytes(Path.Combine(GamePath, "Data", "Zero.bin"), {})
		Using Window As New MainWindow
			Window.Show()
			Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
			Window.Start(New MainWindow.PhysicalInstallScanner(Window, GamePath))
			' Gives the scan's finished files to the task and completes it without the save
			' dialog.
			Helpers.Complete(Window)
			' Single fails unless this task leaves exactly one root entry, and Cast fails unless
			' that entry is a file.
			Dim Entry As LSPArchive.FileLSPEntry = Window.Archive.Root.Entries.Cast(Of LSPArchive.FileLSPEntry).Single
			Assert.Equal("Files.xml", Entry.Name)
			Dim XML As New Xml.XmlDocument
			Using Stream As Stream = Entry.Open(True, False)
				XML.Load(Stream)
			End Using
			' In the profile, paths are relative to the game folder and separated by backslashes.
			Assert.NotNull(XML.SelectSingleNode("/Files/File[@Path='Data\Large.bin']"))
			Dim Files As New Dictionary(Of String, MainWindow.InstallScanner.VirtualFile)
			' The callback receives each file under its virtual path, beginning with "GamePath/".
			MainWindow.LoadInstallProfile(XML, Sub(FilePath, VirtualFile) Files.Add(FilePath, VirtualFile))
			' The empty folder Data\Empty gets no entry of its own. With ordinal order, ".hidden"
			' sorts first.
			Assert.Equal({"GamePath/.hidden", "GamePath/Data/Large.bin", "GamePath/Data/Zero.bin", "GamePath/Game.exe"}, Files.Keys.OrderBy(Function(Key) Key, StringComparer.Ordinal))
			For Each Pair As KeyValuePair(Of String, MainWindow.InstallScanner.VirtualFile) In Files
				' "GamePath/" is 9 characters long, so Substring(9) leaves the path relative to
				' the game folder.
				Dim Info As New FileInfo(Path.Combine(GamePath, Pair.Key.Substring(9)))
				Dim Bytes As Byte() = File.ReadAllBytes(Info.FullName)
				Assert.Equal(Helpers.CRC32(Bytes), Pair.Value.CRC32)
				Assert.Equal(SHA256.Create.ComputeHash(Bytes), Pair.Value.SHA256)
				Assert.Equal(MD5.Create.ComputeHash(Bytes), Pair.Value.MD5)
				Assert.Equal(Bytes.Length, Pair.Value.Size)
				' The "s" format compares only to the whole second.
				Assert.Equal(Info.LastWriteTimeUtc.ToString("s"), Pair.Value.ModifiedDate.Value.ToUniversalTime.ToString("s"))
				Assert.Equal(Info.CreationTimeUtc.ToString("s"), Pair.Value.CreatedDate.Value.ToUniversalTime.ToString("s"))
				Assert.Equal(Info.Attributes.HasFlag(FileAttributes.Hidden), Pair.Value.Hidden)
				Assert.Equal(Info.IsReadOnly, Pair.Value.ReadOnly)
			Next Pair
			Assert.True(Files("GamePath/.hidden").Hidden)
		End Using
	End Sub

	<Fact>
	Public Sub VerifyInstallLogsEachGradeAndPackagesTheMarkedFiles()
		Dim GamePath As String = Helpers.NewFolder()
		Directory.CreateDirectory(Path.Combine(GamePath, "Sub"))
		' Each file's content is its own name, so its CRC-32 is the CRC-32 of that name.
		For Each Name As String In {"Match.txt", "Mismatch.txt", "Data.rcf", "Demo.txt", "Seller.txt", "Game.exe", "Sub/Extra.txt"}
			File.WriteAllText(Path.Combine(GamePath, Name), Name)
		Next Name
		' The hex CRC-32 of a name's UTF-8 bytes. It matches the content WriteAllText wrote.
		Dim CRC32 As Func(Of String, String) = Function(Name) Util.FormatHash(Helpers.CRC32(Text.Encoding.UTF8.GetBytes(Name)))
		Using Window As New MainWindow
			Window.Show()
			Dim VerifyInstallTask As New MainWindow.VerifyInstallTask(Window)
			Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
			Window.Tasks.Add(VerifyInstallTask)
			Dim Scanner As New MainWindow.PhysicalInstallScanner(Window, GamePath)
			' In the full-install profile, Match.txt has its real hash. Mismatch.txt, Data.rcf and
			' Seller.txt have wrong ones, and Gone1 to Gone4 are not in the folder.
			Scanner.LoadXML(Helpers.Profile("Match.txt:" & CRC32("Match.txt"), "Mismatch.txt:1", "Data.rcf:2", "Seller.txt:3", "Gone1:4", "Gone2:5", "Gone3:6", "Gone4:7"), MainWindow.InstallType.FullInstall, VerifyInstallTask.CRC32s)
			' The expected lines show how a missing file is graded by the other profiles it is in.
			' Gone1, only in the full profile, is "optional/release". Gone2, also in the demo, is
			' "optional". Gone3, also in the minimum, is "release". Gone4, in all three, is plain
			' "Missing".
			Scanner.LoadXML(Helpers.Profile("Gone3:6", "Gone4:7"), MainWindow.InstallType.MinimumInstall, VerifyInstallTask.CRC32s)
			Scanner.LoadXML(Helpers.Profile("Demo.txt:" & CRC32("Demo.txt"), "Gone2:5", "Gone4:7"), MainWindow.InstallType.Demo, VerifyInstallTask.CRC32s)
			Scanner.LoadXML(Helpers.Profile("Seller.txt:" & CRC32("Seller.txt")), MainWindow.InstallType.BestSellerSeriesFullInstall, VerifyInstallTask.CRC32s)
			Scanner.LoadXML(Helpers.Profile("Seller.txt:" & CRC32("Seller.txt")), MainWindow.InstallType.BestSellerSeriesMinimumInstall, VerifyInstallTask.CRC32s)
			' The key is the numeric CRC-32 of Game.exe's content.
			VerifyInstallTask.KnownExecutables.Add(UInteger.Parse(CRC32("Game.exe"), Globalization.NumberStyles.HexNumber), "Game")
			Window.Start(Scanner)
			Helpers.Complete(Window)
			' Each line up to its details in brackets.
			Dim Lines As IEnumerable(Of String) = Window.RichTextBox2.Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(Line) Not Line.StartsWith("Loaded install profiles")).Select(Function(Line) If(Line.Contains(" ("), Line.Substring(0, Line.IndexOf(" (")), Line))
			' Match.txt is not logged. Game.exe is both recognised and unexpected. Only
			' Mismatch.txt and Sub\Extra.txt carry the "*".
			Assert.Equal({"*Hash mismatch: Mismatch.txt", "*Unexpected: Sub\Extra.txt", "Best Seller Series hash: Seller.txt", "Demo file: Demo.txt", "Demo hash: Demo.txt", "Hash mismatch: Data.rcf", "Missing optional/release: Gone1", "Missing optional: Gone2", "Missing release: Gone3", "Missing: Gone4", "Recognised executable: Game.exe", "Unexpected: Game.exe"}, Lines.OrderBy(Function(Line) Line, StringComparer.Ordinal))
			Dim Package As New MemoryStream
			Window.Archive.Save(Package)
			Dim Entries As List(Of Helpers.PackageEntry) = Helpers.ReadPackage(Package.ToArray)
			' The only game files packaged are the two marked with "*", and Sub is added as the
			' folder that holds Extra.txt.
			Assert.Equal({"", "Files.xml", "GamePath", "GamePath/Mismatch.txt", "GamePath/Sub", "GamePath/Sub/Extra.txt", "Log.txt"}, Entries.Select(Function(Entry) Entry.Path).OrderBy(Function(EntryPath) EntryPath, StringComparer.Ordinal))
			' The packaged file holds exactly the text that was written into it.
			Assert.Equal("Sub/Extra.txt", Text.Encoding.UTF8.GetString(Entries.Single(Function(Entry) Entry.Path = "GamePath/Sub/Extra.txt").Content))
			' The saved log is the shown text with CRLF line ends, in UTF-8.
			Assert.Equal(Window.RichTextBox2.Text.Replace(vbLf, vbCrLf), Text.Encoding.UTF8.GetString(Entries.Single(Function(Entry) Entry.Path = "Log.txt").Content))
		End Using
	End Sub

	''' <summary>
	''' The scan works from a profile alone, with no game folder to read.
	''' </summary>
	<Fact>
	Public Sub VerifyInstallProfileLogsEachEntryAndSavesOnlyTheLog()
		Using Window As New MainWindow
			Window.Show()
			Window.Tasks.Add(New MainWindow.VerifyInstallTask(Window))
			Window.Start(New MainWindow.ProfileInstallScanner(Window, Helpers.Profile("A.txt:1", "Sub\B.txt:2")))
			Helpers.Complete(Window)
			Dim Lines As IEnumerable(Of String) = Window.RichTextBox2.Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(Line) Line.Contains("Unexpected"))
			' A file that only a profile names, with no profile loaded to check it against, is
			' logged as Unexpected.
			Assert.Equal({"Unexpected: A.txt", "Unexpected: Sub\B.txt"}, Lines.Select(Function(Line) Line.Substring(0, Line.IndexOf(" ("))).OrderBy(Function(Line) Line))
			' No CreateInstallProfileTask was added, so the log is the only thing packaged.
			Assert.Equal("Log.txt", Window.Archive.Root.Entries.Cast(Of LSPArchive.FileLSPEntry).Single.Name)
		End Using
	End Sub

	<Fact>
	Public Sub PauseHoldsTheScanAndResumeFinishesIt()
		Using Window As New MainWindow
			Window.Show()
			Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
			Window.Start(New MainWindow.PhysicalInstallScanner(Window, Helpers.NewLargeFolder()))
			' Button3 pauses the scan, and its caption turns to "Resume".
			Window.Button3.PerformClick()
			Assert.Equal("Resume", Window.Button3.Text)
			' A worker may finish the 1 MiB block it was reading when paused, and nothing more.
			Thread.Sleep(500)
			Dim ProcessedSize As Long = Window.Scanner.ProcessedSize
			Thread.Sleep(500)
			' Two readings taken 500 ms apart must be equal, which shows the workers made no
			' progress while paused.
			Assert.Equal(ProcessedSize, Window.Scanner.ProcessedSize)
			' With two 8 MiB files, the scan must not have finished while paused.
			Assert.True(ProcessedSize < Window.Scanner.TotalSize)
			' The workers are waiting, not ended.
			Assert.True(Window.Scanner.AreWorkerThreadsRunning)
			Window.Button3.PerformClick()
			Assert.Equal("Pause", Window.Button3.Text)
			' About a second went by between pausing and resuming.
			Assert.True(Window.TimePaused >= 1)
			Helpers.Complete(Window)
			Assert.Equal(Window.Scanner.TotalSize, Window.Scanner.ProcessedSize)
			' The pause and the resume are logged on consecutive lines.
			Assert.Contains("Paused by user" & vbLf & "Unpaused by user after ", Window.RichTextBox2.Text)
		End Using
	End Sub

	<Fact>
	Public Sub ScanPastFourGibibytesShowsItsProgress()
		Dim GamePath As String = Helpers.NewFolder()
		Using Stream As New FileStream(Path.Combine(GamePath, "Large.bin"), FileMode.CreateNew)
			' SetLength makes the file 5 GiB without writing it, which is past the range of Int32
			' and of UInt32.
			Stream.SetLength(5L << 30)
		End Using
		Using Window As New MainWindow
			Window.Show()
			Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
			' Paused from the outset, the worker takes the file and reads none of it.
			Dim Scanner As New MainWindow.PhysicalInstallScanner(Window, GamePath)
			' Resetting NotPaused before Start holds the workers from the outset.
			Scanner.NotPaused.Reset()
			Window.Start(Scanner)
			Try
				' The wait lasts until a worker has taken the file.
				Do Until Scanner.ProcessingFiles.Count = 1
					Thread.Sleep(1)
				Loop
				' The scan stands as if 4.5 GiB of its 5 GiB had been read.
				Scanner.ProcessedSize = 9L << 29
				Window.OnProcess()
				' Nine tenths of Integer.MaxValue.
				Assert.Equal(1932735282, Window.ProgressBar1.Value)
				' The item keeps the full 5 GiB size as a Long.
				Assert.Equal(5L << 30, DirectCast(Window.ListBox1.Items(0), ProgressListBox.Item).ProgressMaximum)
			Finally
				' Cancelling in Finally stops the held workers even when an assertion fails.
				Window.Button1.PerformClick()
			End Try
		End Using
	End Sub

	<Fact>
	Public Sub CancelStopsEveryWorkerAndReadiesTheWindow()
		Dim GamePath As String = Helpers.NewLargeFolder()
		Using Window As New MainWindow
			Window.Show()
			Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
			Window.Start(New MainWindow.PhysicalInstallScanner(Window, GamePath))
			Dim Scanner As MainWindow.InstallScanner = Window.Scanner
			Assert.Equal("Cancel", Window.Button1.Text)
			Window.Button1.PerformClick()
			' The workers have already stopped by the time PerformClick returns.
			Assert.False(Scanner.AreWorkerThreadsRunning)
			Assert.Null(Window.Scanner)
			' Cancel empties the task list, so the next run adds its task again.
			Assert.Empty(Window.Tasks)
			Assert.Equal("Start", Window.Button1.Text)
			Assert.True(Window.SplitContainer1.Panel1Collapsed)
			Assert.EndsWith("Cancelled by user" & vbLf, Window.RichTextBox2.Text)
			Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
			' The same window can start a second scan after a cancel and finish it.
			Window.Start(New MainWindow.PhysicalInstallScanner(Window, GamePath))
			Helpers.Complete(Window)
			Assert.Equal(Window.Scanner.TotalSize, Window.Scanner.ProcessedSize)
		End Using
	End Sub

	<Fact>
	Public Sub ClosingTheWindowStopsEveryWorker()
		' There is no Using here, because Close disposes the window, as the next lines check.
		Dim Window As New MainWindow
		Window.Show()
		Window.Tasks.Add(New MainWindow.CreateInstallProfileTask(Window))
		Window.Start(New MainWindow.PhysicalInstallScanner(Window, Helpers.NewLargeFolder()))
		Dim Scanner As MainWindow.InstallScanner = Window.Scanner
		' Paused, the workers wait and stay alive until something stops them.
		Window.Button3.PerformClick()
		Assert.True(Scanner.AreWorkerThreadsRunning)
		Window.Close()
		Assert.True(Window.IsDisposed)
		Assert.False(Scanner.AreWorkerThreadsRunning)
	End Sub

	<Fact>
	Public Sub BrowsedGameIsRememberedAtTheNextStart()
		' The test command gives the tests a home folder, and so registry settings, of their own.
		Dim GameEXEPath As String = Path.Combine(Helpers.NewFolder(), "Game.exe")
		File.WriteAllText(GameEXEPath, "game")
		Using Window As New MainWindow
			' Nothing has been stored yet, so no EXE path is loaded.
			Window.OnInitialise()
			Assert.Null(Window.GameEXEPath)
			Window.GameEXEPath = GameEXEPath
			Window.GamePath = Path.GetDirectoryName(GameEXEPath)
			' With False and a valid path already set, the call is expected to return True and
			' store the path for the next window.
			Assert.True(Window.BrowseForGame(False))
		End Using
		Using Window As New MainWindow
			Window.OnInitialise()
			' A new window reads the path back from the settings, shows it, and takes the game
			' folder from it.
			Assert.Equal(GameEXEPath, Window.TextBox2.Text)
			Assert.Equal(Path.GetDirectoryName(GameEXEPath), Window.GamePath)
		End Using
	End Sub
End Class
