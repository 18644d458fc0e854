' Runs a scan of either a game install folder or a saved XML profile, hashes every found file on
' one worker thread per processor, shows per-file progress in a list, and at the end saves a
' gzipped report. Main runs a custom loop that pumps window messages and calls OnProcess, which
' polls the scanner's shared collections under their locks. Worker threads move each file from
' Files to ProcessingFiles to CompletedFiles, and the UI thread drains CompletedFiles and hands
' each batch to every Task. Start must set Scanner, then run each task's Initialise, then the
' scanner's Initialise, so that reference profiles are merged into KnownFiles before files are
' sorted and queued. When no worker is alive, OnCompleted lets the tasks add archive entries, asks
' where to save, and DisposeRun clears the run.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports DalnoZo
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The form owns all run state: a run exists while Scanner is not Nothing, and the Tasks, the
''' Archive and the timers belong to that run.
''' </summary>
Friend Class MainWindow
	''' <summary>
	''' Backs the stored game paths; set by InitialiseSettings and written again each time
	''' BrowseForGame succeeds.
	''' </summary>
	Public SharedSettings As Settings
	''' <summary>
	''' Install folder that PhysicalInstallScanner mounts; GameEXEPath is the executable inside it
	''' and is the value checked before prompting.
	''' </summary>
	Public GamePath As String = Nothing
	Public GameEXEPath As String = Nothing
	''' <summary>
	''' Filled by Button1_Click just before Start, called in list order for each completed batch and
	''' once at the end, then disposed and cleared by DisposeRun.
	''' </summary>
	Public Tasks As New List(Of Task)
	''' <summary>
	''' Created fresh in Start; the tasks and AddFileToArchive add entries under Root, and
	''' DisposeRun disposes it after saving.
	''' </summary>
	Public Archive As LSPArchive

	''' <summary>
	''' Being non-Nothing means a run is active: Button1_Click then cancels instead of starting, and
	''' OnProcess polls it.
	''' </summary>
	Public WithEvents Scanner As InstallScanner = Nothing
	Public StartTime As New TimePeriod
	Public PauseTime As New TimePeriod
	''' <summary>
	''' Paused seconds summed over all pauses of the run; printed times multiply by 1000 to give
	''' milliseconds.
	''' </summary>
	Public TimePaused As Double

	''' <summary>
	''' Called only from the UI thread. Takes a snapshot of finished files, updates the progress of
	''' files still being hashed, then removes finished rows and passes the snapshot to the tasks.
	''' </summary>
	Public Sub ProcessCompletedFiles()
		Dim CompletedFiles As InstallScanner.KnownFile()
		' The queue is copied and cleared inside one lock so a worker cannot enqueue between the
		' copy and the clear and have its file lost.
		SyncLock Me.Scanner.CompletedFiles
			CompletedFiles = Me.Scanner.CompletedFiles.ToArray
			Me.Scanner.CompletedFiles.Clear()
		End SyncLock
		' Holding this lock keeps workers from adding or removing entries while the loop walks the
		' list.
		SyncLock Me.Scanner.ProcessingFiles
			If Me.Scanner.ProcessingFiles.Count > 0 Then
				Dim OverallRegion As Region = Nothing
				For Each ProcessingFile As InstallScanner.KnownFile In Me.Scanner.ProcessingFiles
					Dim FileRegion As Rectangle
					' A maximum of 0 marks the first poll that sees this file; the maximum is then
					' set from the file size and the whole bar area is repainted.
					If DirectCast(ProcessingFile.Tag, ProgressListBox.Item).ProgressMaximum = 0 Then
						DirectCast(ProcessingFile.Tag, ProgressListBox.Item).ProgressMaximum = ProcessingFile.FoundFile.File.Size
						FileRegion = Me.ListBox1.GetProgressBarRectangle(Me.ListBox1.GetItemRectangle(Me.ListBox1.Items.IndexOf(ProcessingFile.Tag)))
						' The rectangle grows by one pixel each way so the invalidated area
						' reaches past its right and bottom edges.
						FileRegion.Width += 1
						FileRegion.Height += 1
					Else
						' After the first poll only the value part of the bar is repainted, which
						' keeps each tick's repaint small.
						FileRegion = Me.ListBox1.GetProgressBarValueRectangle(Me.ListBox1.GetProgressBarRectangle(Me.ListBox1.GetItemRectangle(Me.ListBox1.Items.IndexOf(ProcessingFile.Tag))))
					End If
					' The worker adds to this count under the same lock while hashing, so the
					' value read here is whole.
					SyncLock ProcessingFile.FoundFile.ProcessedSizeLock
						DirectCast(ProcessingFile.Tag, ProgressListBox.Item).ProgressValue = ProcessingFile.FoundFile.ProcessedSize
					End SyncLock
					' All changed rectangles are merged into one region so the list is invalidated
					' once per poll rather than once per file.
					If OverallRegion Is Nothing Then
						OverallRegion = New Region(FileRegion)
					Else
						OverallRegion.Union(FileRegion)
					End If
				Next ProcessingFile
				If Not OverallRegion Is Nothing Then
					Me.ListBox1.Invalidate(OverallRegion)
				End If
			End If
		End SyncLock
		' Rows are removed inside one BeginUpdate/EndUpdate pair, then every task receives the
		' same array in Tasks order.
		If CompletedFiles.Count > 0 Then
			Me.ListBox1.BeginUpdate()
			For Each CompletedFile As InstallScanner.KnownFile In CompletedFiles
				Me.ListBox1.Items.Remove(CompletedFile.Tag)
			Next CompletedFile
			Me.ListBox1.EndUpdate()
			For Each Task As Task In Me.Tasks
				Task.OnFilesCompleted(CompletedFiles)
			Next Task
		End If
	End Sub
	''' <summary>
	''' Called by Main's loop about once per millisecond; does nothing between runs.
	''' </summary>
	Public Sub OnProcess()
		If Not Me.Scanner Is Nothing Then
			SyncLock Me.Scanner.ProcessedSizeLock
				' ProgressBar1.Maximum is Integer.MaxValue, so progress is scaled to that range.
				' Example: 1 GiB done of 4 GiB gives 0.25 * 2147483647, rounded to 536870912, a
				' quarter of the bar. The share is taken first, so no product overflows past 4 GiB.
				' A TotalSize of 0 shows an empty bar instead of dividing by zero.
				Me.ProgressBar1.Value = If(Me.Scanner.TotalSize = 0, 0, CInt(Me.Scanner.ProcessedSize / Me.Scanner.TotalSize * Integer.MaxValue))
			End SyncLock
			' The drain runs in both branches, so files finished between the last poll and the
			' exit of the last thread still reach the tasks before OnCompleted.
			If Me.Scanner.AreWorkerThreadsRunning Then
				ProcessCompletedFiles()
			Else
				ProcessCompletedFiles()
				OnCompleted()
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the controls to idle: bar empty, Button1 back to Start, Pause disabled and the file
	''' list panel hidden.
	''' </summary>
	Public Sub OnEnded()
		Me.ProgressBar1.Value = 0
		Me.Button1.Text = "Start"
		Me.Button1.Enabled = True
		Me.Button3.Enabled = False
		Me.SplitContainer1.Panel1Collapsed = True
	End Sub
	''' <summary>
	''' Disposes the archive and every task that implements IDisposable; clearing Scanner last
	''' returns Button1 to start mode and stops OnProcess polling.
	''' </summary>
	Public Sub DisposeRun()
		Me.Archive.Dispose()
		Me.Archive = Nothing
		For Each Task As Task In Me.Tasks
			If TypeOf Task Is IDisposable Then
				DirectCast(Task, IDisposable).Dispose()
			End If
		Next Task
		Me.Tasks.Clear()
		Me.Scanner = Nothing
	End Sub
	''' <summary>
	''' Finishes a run whose worker threads have all ended, then saves the result.
	''' </summary>
	Public Sub OnCompleted()
		' Elapsed time excludes pauses: a 12.5 s run with 2 s paused prints 10500 ms completed and
		' 2000 ms paused.
		Output("Completed in " & ((Me.StartTime.GetDuration(False) - Me.TimePaused) * 1000) & " ms (excluding " & (Me.TimePaused * 1000) & " ms paused)")
		FlushOutput()
		For Each Task As Task In Me.Tasks
			Task.OnCompleted()
		Next Task
		' The window is reset before the save dialog opens. DisposeRun waits until after saving
		' because it disposes the archive and the tasks whose streams the entries read.
		OnEnded()
		' When the archive holds exactly one file entry, that file alone is gzipped; the
		' profile-only mode ends with just Files.xml, and verifying a saved profile adds only
		' Log.txt.
		If Me.Archive.Root.Entries.Count = 1 AndAlso TypeOf Me.Archive.Root.Entries(0) Is LSPArchive.FileLSPEntry Then
			Dim File As LSPArchive.FileLSPEntry = DirectCast(Me.Archive.Root.Entries(0), LSPArchive.FileLSPEntry)
			Dim Extension As String = Path.GetExtension(File.Name)
			Using SaveFileDialog As New SaveFileDialog
				' Filter and name follow the entry: "Files.xml" gives "Gzipped XML File
				' (*.xml.gz)|*.xml.gz" and the default name "Files.xml.gz".
				SaveFileDialog.Filter = ("Gzipped " & Extension.Substring(1).ToUpper) & " File (*" & Extension & ".gz)|*" & Extension & ".gz"
				SaveFileDialog.DefaultExt = Extension.Substring(1) & ".gz"
				SaveFileDialog.FileName = File.Name & ".gz"
				If SaveFileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
					' The entry's content is copied into memory first and then gzipped into the
					' chosen file, which FileMode.Create overwrites if it exists.
					Using MemoryStream As New MemoryStream()
						Using FileStream As Stream = File.Open(True, False)
							FileStream.CopyTo(MemoryStream, 4096)
						End Using
						MemoryStream.Seek(0, SeekOrigin.Begin)
						Using FileStream As New FileStream(SaveFileDialog.FileName, FileMode.Create, FileAccess.Write, FileShare.None)
							Using GZipStream As New GZipStream(FileStream, CompressionMode.Compress)
								MemoryStream.CopyTo(GZipStream, 4096)
							End Using
						End Using
					End Using
				End If
			End Using
		Else
			' Any other content is saved as a whole package.
			Using SaveFileDialog As New SaveFileDialog
				SaveFileDialog.Filter = "Gzipped DalnoZo Package (*.lsp.gz)|*.lsp.gz"
				SaveFileDialog.DefaultExt = "lsp.gz"
				' The default name joins the machine name and user name so reports from different
				' computers stay apart.
				SaveFileDialog.FileName = Environment.MachineName & " " & Environment.UserName & " Simpsons Hit & Run Differences.lsp.gz"
				If SaveFileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
					Using MemoryStream As New MemoryStream
						' The archive is fully written to memory before the output file is opened,
						' so that file is only created once Save has finished.
						Me.Archive.Save(MemoryStream)
						MemoryStream.Seek(0, SeekOrigin.Begin)
						Using FileStream As New FileStream(SaveFileDialog.FileName, FileMode.Create, FileAccess.Write, FileShare.None)
							Using GZipStream As New GZipStream(FileStream, CompressionMode.Compress)
								MemoryStream.CopyTo(GZipStream, 4096)
							End Using
						End Using
					End Using
				End If
			End Using
		End If
		' Both branches reach this point, so the run is disposed whether or not the user accepted
		' the save dialog.
		DisposeRun()
	End Sub

	''' <summary>
	''' Drops the first nine characters, the "GamePath/" mount prefix, and turns slashes into
	''' backslashes: "GamePath/art/a.p3d" becomes "art\a.p3d".
	''' </summary>
	Public Function FormatPath(ByVal Path As String) As String
		Return Path.Substring(9).Replace("/"c, "\"c)
	End Function

	''' <summary>
	''' Layout filled by SHGetFileInfo; the two strings are marshalled as fixed inline buffers of
	''' 260 and 80 characters.
	''' </summary>
	Friend Structure SHFILEINFO
		Dim hIcon As IntPtr
		Dim iIcon As IntPtr
		Dim dwAttributes As UInt32
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
	End Structure
	<DllImport("shell32.dll")> _
		Public Shared Function SHGetFileInfo( _
		ByVal pszPath As String, _
		ByVal dwFileAttributes As UInt32, _
		ByRef psfi As SHFILEINFO, _
		ByVal cbSizeFileInfo As UInt32, _
		ByVal uFlags As UInt32) _
		 As IntPtr
	End Function
	''' <summary>
	''' Frees the icon handle that SHGetFileInfo creates, once it has been copied.
	''' </summary>
	<DllImport("User32.dll")> _
	Public Shared Function DestroyIcon( _
		ByVal hIcon As IntPtr) As Integer
	End Function
	''' <summary>
	''' SHGFI_LARGEICON is zero, so combining it with SHGFI_ICON leaves the flags as they are and
	''' the large icon is returned by default.
	''' </summary>
	Public Const SHGFI_ICON As UInt32 = &H100
	Public Const SHGFI_LARGEICON As UInt32 = &H0
	Public Const SHGFI_SMALLICON As UInt32 = &H1
	''' <summary>
	''' Copies the file's shell icon into a managed bitmap.
	''' </summary>
	Private Shared Function GetLargeBitmap(ByVal fileName As String) As System.Drawing.Bitmap
		Dim info As New SHFILEINFO
		SHGetFileInfo(fileName, 0, info, Marshal.SizeOf(info), SHGFI_ICON Or _
			SHGFI_LARGEICON)
		Dim largeIcon As System.Drawing.Bitmap = _
			System.Drawing.Icon.FromHandle(info.hIcon).ToBitmap
		DestroyIcon(info.hIcon)
		Return largeIcon
	End Function
	''' <summary>
	''' Adds one row per file in SortedFiles, in ascending size order, and stores the row in the
	''' file's Tag so ProcessCompletedFiles can find and remove it later.
	''' </summary>
	Public Sub ListFiles()
		Me.ListBox1.BeginUpdate()
		For Each KnownFile As InstallScanner.KnownFile In Me.Scanner.SortedFiles
			' The row receives a callback that sets its icon once, when Icon is still Nothing;
			' only physical files get one, because their scanner can map the virtual path to a
			' real path.
			KnownFile.Tag = New ProgressListBox.Item(Me.FormatPath(KnownFile.Path), 0, 0, Nothing, KnownFile, Sub(Item As ProgressListBox.Item)
																												   If Item.Icon Is Nothing AndAlso TypeOf KnownFile.FoundFile.File Is PhysicalInstallScanner.PhysicalFile Then
																													   Item.Icon = MainWindow.GetLargeBitmap(DirectCast(Me.Scanner, PhysicalInstallScanner).FileSystem.GetPhysicalPath(KnownFile.Path, False, False))
																												   End If
																											   End Sub)
			Me.ListBox1.Items.Add(KnownFile.Tag)
		Next KnownFile
		Me.ListBox1.EndUpdate()
	End Sub

	''' <summary>
	''' Begins a run with the given scanner; the order of steps matters.
	''' </summary>
	Public Sub Start(ByVal InstallScanner As InstallScanner)
		FlushOutput()
		Me.Button1.Text = "Cancel"
		Me.Button3.Text = "Pause"
		Me.Button3.Enabled = True
		Me.ProgressBar1.Value = 0
		Me.TimePaused = 0
		' A fresh archive per run means entries from an earlier run never carry over.
		Me.Archive = New LSPArchive(5, False, False, 0, 512, LSPArchive.NameFormats.None)
		Me.Scanner = InstallScanner
		For Each Task As Task In Me.Tasks
			Task.Initialise()
		Next Task
		' The clock starts before the scanner's Initialise, so the directory walk and inline
		' hashing count in the final time.
		Me.StartTime.Start()
		Me.Scanner.Initialise()
		ListFiles()
		Me.SplitContainer1.Panel1Collapsed = False
		Me.ProgressBar1.Maximum = Integer.MaxValue
		' Threads start last, once the queue, TotalSize, the rows and the bar maximum all exist.
		Me.Scanner.StartWorkerThreads()
	End Sub
	Public Sub Cancel()
		' Threads are stopped before DisposeRun clears Scanner. No task's OnCompleted runs,
		' so nothing is saved for a cancelled run.
		Me.Scanner.StopWorkerThreads()
		Output("Cancelled by user")
		FlushOutput()
		OnEnded()
		DisposeRun()
	End Sub

	''' <summary>
	''' One button both starts and cancels, depending on whether a run is active.
	''' </summary>
	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		If Not Me.Scanner Is Nothing Then
			Cancel()
			Exit Sub
		Else
			' Index 0 builds a profile and verifies the install, index 1 only builds a profile,
			' and index 2 verifies a saved XML profile.
			If ComboBox1.SelectedIndex = 0 OrElse ComboBox1.SelectedIndex = 1 Then
				' Prompts only when the stored executable path is missing or invalid; a cancelled
				' prompt leaves everything unchanged.
				If BrowseForGame(False) Then
					ClearOutput()
					ListBox1.Items.Clear()
					Output("Game EXE path: " & GameEXEPath)
					Tasks.Add(New CreateInstallProfileTask(Me))
					If ComboBox1.SelectedIndex = 0 Then
						Tasks.Add(New VerifyInstallTask(Me))
					End If
					' The profile task is added before the verify task, so it receives each batch
					' first.
					Start(New PhysicalInstallScanner(Me, Me.GamePath))
				End If
			ElseIf ComboBox1.SelectedIndex = 2 Then
				Using OpenFileDialog As New OpenFileDialog
					OpenFileDialog.Filter = "XML Files (*.xml)|*.xml"
					OpenFileDialog.DefaultExt = "xml"
					If OpenFileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
						ClearOutput()
						ListBox1.Items.Clear()
						Output("XML path: " & OpenFileDialog.FileName)
						Dim XML As New XmlDocument
						' A malformed file throws here, before any task is added or Start runs.
						XML.Load(OpenFileDialog.FileName)
						Tasks.Add(New VerifyInstallTask(Me))
						Start(New ProfileInstallScanner(Me, XML))
					End If
				End Using
			End If
		End If
	End Sub
	''' <summary>
	''' Worker threads are created as foreground threads, so they are stopped here to keep them
	''' running after the window closes.
	''' </summary>
	Private Sub MainWindow_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		If Not Me.Scanner Is Nothing Then
			Me.Scanner.StopWorkerThreads()
		End If
	End Sub
	''' <summary>
	''' Lines collect here and reach RichTextBox2 only on FlushOutput, so a batch of Output calls
	''' costs a single AppendText.
	''' </summary>
	Public OutputBuffer As String = ""
	Public Sub ClearOutput()
		Me.OutputBuffer = ""
		Me.RichTextBox2.Clear()
	End Sub
	''' <summary>
	''' Each line ends with a bare line feed; the saved log turns these into CRLF.
	''' </summary>
	Public Sub Output(ByVal Text As String)
		Me.OutputBuffer &= Text & vbLf
	End Sub
	''' <summary>
	''' Appends and scrolls only when something is buffered, then empties the buffer.
	''' </summary>
	Public Sub FlushOutput()
		If Me.OutputBuffer.Length > 0 Then
			Me.RichTextBox2.AppendText(Me.OutputBuffer)
			Me.RichTextBox2.ScrollToCaret()
			Me.OutputBuffer = ""
		End If
	End Sub
	<STAThread()>
	Public Shared Sub Main()
		' Dependency assemblies missing from disk are loaded from embedded resources named after
		' the assembly with dots turned into underscores, so "A.B" is looked up as "A_B".
		AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender As Object, e As System.ResolveEventArgs) As System.Reflection.Assembly
																Dim AssemblyName As New System.Reflection.AssemblyName(e.Name)
																If AssemblyName.Name.EndsWith(".resources", StringComparison.InvariantCulture) Then
																	Return Nothing
																Else
																	' GetObject returns Nothing for an unknown name,
																	' which the handler passes on so the normal load
																	' failure follows.
																	Dim ResourceData() As Byte = My.Resources.ResourceManager.GetObject(AssemblyName.Name.Replace(".", "_"))
																	If Not ResourceData Is Nothing Then
																		Return System.Reflection.Assembly.Load(ResourceData)
																	Else
																		Return Nothing
																	End If
																End If
															End Function
		Application.SetCompatibleTextRenderingDefault(False)
		Application.EnableVisualStyles()
		' MainWindow here is the form's default instance; settings are loaded before it is shown.
		MainWindow.OnInitialise()
		MainWindow.Show()
		' Custom loop: each pass pumps messages, polls the scan and sleeps 1 ms so the loop does
		' not spin a processor; it ends when the closed form's handle is gone.
		Do Until Not MainWindow.IsHandleCreated
			Application.DoEvents()
			MainWindow.OnProcess()
			Thread.Sleep(1)
		Loop
		MainWindow.OnUninitialise()
	End Sub

	''' <summary>
	''' The file list stays hidden until a run starts, and the first mode is preselected.
	''' </summary>
	Private Sub MainWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Me.SplitContainer1.Panel1Collapsed = True
		Me.ComboBox1.SelectedIndex = 0
	End Sub
	Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
		BrowseForGame(True)
	End Sub
	''' <summary>
	''' Toggles pause. NotPaused is a manual-reset event, so while it is reset every worker blocks
	''' at its next WaitOne.
	''' </summary>
	Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
		' A zero timeout tests the event without blocking: signalled means the run is currently
		' going.
		If Me.Scanner.NotPaused.WaitOne(0) Then
			Me.Button3.Text = "Resume"
			' Workers pause at their next wait point, which during hashing comes before each 1 MiB
			' read.
			Me.Scanner.NotPaused.Reset()
			Me.PauseTime.Start()
			Output("Paused by user")
			FlushOutput()
		Else
			Me.Button3.Text = "Pause"
			Me.Scanner.NotPaused.Set()
			' The pause length is added to TimePaused; resuming after 3 s adds 3 and prints 3000
			' ms.
			Dim PauseDuration As Double = Me.PauseTime.GetDuration(False)
			Me.TimePaused += PauseDuration
			Output("Unpaused by user after " & (PauseDuration * 1000) & " ms")
			FlushOutput()
		End If
	End Sub
	''' <summary>
	''' Reads both stored paths from registry settings under a sub-key; either can be Nothing the
	''' first time.
	''' </summary>
	Public Sub InitialiseSettings()
		Dim BaseSettings As Settings = New RegistrySettings("DalnoZo")
		Me.SharedSettings = New SubSettings(BaseSettings, "Meldara' Simpsons Hit & Run Tools")
		Me.GamePath = Me.SharedSettings.GetString(Nothing, "Game Path")
		Me.GameEXEPath = Me.SharedSettings.GetString(Nothing, "Game EXE Path")
		Me.OnGamePathChanged()
	End Sub
	Public Sub OnGamePathChanged()
		Me.TextBox2.Text = Me.GameEXEPath
	End Sub
	''' <summary>
	''' Returns False only when a prompt was shown and cancelled; otherwise stores both paths, even
	''' when no prompt was needed.
	''' </summary>
	Public Function BrowseForGame(ByVal Force As Boolean) As Boolean
		' AndAlso skips the dialog unless Force is set or the stored executable path is unusable,
		' so a valid stored path goes straight to saving.
		If (Force OrElse (Me.GameEXEPath Is Nothing OrElse Not Util.IsValidGameEXEPath(Me.GameEXEPath))) AndAlso Not Util.BrowseForGame(Me.GamePath, Me.GameEXEPath, Me) Then
			Return False
		Else
			Me.SharedSettings.SetString(Nothing, "Game Path", Me.GamePath)
			Me.SharedSettings.SetString(Nothing, "Game EXE Path", Me.GameEXEPath)
			Me.OnGamePathChanged()
			Return True
		End If
	End Function
	Public Sub OnInitialise()
		Me.InitialiseSettings()
	End Sub
	Public Sub OnUninitialise()
	End Sub

	''' <summary>
	''' Reads every /Files/File node and passes its path and metadata to Callback; it reads what
	''' CreateInstallProfileTask writes.
	''' </summary>
	Public Shared Sub LoadInstallProfile(ByVal XML As XmlDocument, ByVal Callback As Action(Of String, InstallScanner.VirtualFile))
		For Each FileNode As XmlNode In XML.SelectNodes("/Files/File")
			' Path "art\a.p3d" becomes "GamePath/art/a.p3d". CRC32 is hex; SHA256, MD5 and
			' CreatedDate are optional, while a missing ModifiedDate, ReadOnly, Hidden, System or
			' Size attribute throws. Dates use the same culture they were written with.
			Callback.Invoke("GamePath/" & FileNode.Attributes("Path").Value.Replace("\"c, "/"c), New InstallScanner.VirtualFile(UInteger.Parse(FileNode.Attributes("CRC32").Value, Globalization.NumberStyles.HexNumber), If(FileNode.Attributes("SHA256") Is Nothing, Nothing, DalnoZo.Util.ParseHash(FileNode.Attributes("SHA256").Value)), If(FileNode.Attributes("MD5") Is Nothing, Nothing, DalnoZo.Util.ParseHash(FileNode.Attributes("MD5").Value)), DateTime.Parse(FileNode.Attributes("ModifiedDate").Value, Globalization.CultureInfo.CreateSpecificCulture("en-AU")), If(FileNode.Attributes("CreatedDate") Is Nothing, New Nullable(Of DateTime), DateTime.Parse(FileNode.Attributes("CreatedDate").Value, Globalization.CultureInfo.CreateSpecificCulture("en-AU"))), Boolean.Parse(FileNode.Attributes("ReadOnly").Value), Boolean.Parse(FileNode.Attributes("Hidden").Value), Boolean.Parse(FileNode.Attributes("System").Value), Long.Parse(FileNode.Attributes("Size").Value)))
		Next FileNode
	End Sub
	''' <summary>
	''' Walks the slash-separated path from Root, creating missing directory entries, then adds the
	''' file under the last directory: "GamePath/art/a.p3d" gives directories GamePath and art and a
	''' file named a.p3d.
	''' </summary>
	Public Sub AddFileToArchive(ByVal File As InstallScanner.KnownFile)
		Dim Remainder As String = File.Path
		Dim Directory As LSPArchive.DirectoryLSPEntry = Me.Archive.Root
		Do
			Dim Index As Integer = Remainder.IndexOf("/")
			' No slash left means Remainder is just the file name.
			If Index = -1 Then
				Exit Do
			Else
				Dim First As String = Remainder.Substring(0, Index)
				Dim Entry As LSPArchive.LSPEntry = Directory.FindEntry(First, True, False)
				If Entry Is Nothing Then
					Entry = New LSPArchive.DirectoryLSPEntry(Me.Archive, False, Nothing, First)
					Directory.Entries.Add(Entry)
				ElseIf Not TypeOf Entry Is LSPArchive.DirectoryLSPEntry Then
					Exit Do
				End If
				Directory = DirectCast(Entry, LSPArchive.DirectoryLSPEntry)
				Remainder = Remainder.Substring(Index + 1)
			End If
		Loop
		' The Compressed flag comes from the real file's attributes and is False for anything
		' else; the entry shares the found file's Streamable for its content.
		Dim FileEntry As New LSPArchive.FileLSPEntry(Me.Archive, File.FoundFile.File.Hidden, File.FoundFile.File.ReadOnly, If(TypeOf File.FoundFile.File Is PhysicalInstallScanner.PhysicalFile, (DirectCast(File.FoundFile.File, PhysicalInstallScanner.PhysicalFile).FileInfo.Attributes And IO.FileAttributes.Compressed) <> 0, False), File.FoundFile.File.System, File.FoundFile.File.ModifiedDate, Remainder, DirectCast(File.FoundFile, PhysicalInstallScanner.PhysicalFoundFile).Streamable)
		Directory.Entries.Add(FileEntry)
	End Sub
	''' <summary>
	''' File metadata plus three hashes; physical files get their hash fields from CalculateHashes,
	''' profile files from the XML.
	''' </summary>
	Public MustInherit Class File
		Public CRC32 As UInteger
		Public SHA256 As Byte()
		Public MD5 As Byte()
		Public MustOverride ReadOnly Property Size As Long
		Public MustOverride ReadOnly Property ModifiedDate As Nullable(Of DateTime)
		Public MustOverride ReadOnly Property CreatedDate As Nullable(Of DateTime)
		Public MustOverride ReadOnly Property [ReadOnly] As Boolean
		Public MustOverride ReadOnly Property Hidden As Boolean
		Public MustOverride ReadOnly Property System As Boolean
	End Class
	''' <summary>
	''' Base scanner: a subclass fills KnownFiles and then calls the base Initialise, which sorts
	''' and queues the files for the worker threads.
	''' </summary>
	Public Class InstallScanner
		''' <summary>
		''' Fixed metadata read from a profile; each property returns the value given to the
		''' constructor.
		''' </summary>
		Public Class VirtualFile
			Inherits File
			Public ModifiedDateValue As Nullable(Of DateTime)
			Public CreatedDateValue As Nullable(Of DateTime)
			Public ReadOnlyValue As Boolean
			Public HiddenValue As Boolean
			Public SystemValue As Boolean
			Public SizeValue As Long
			Public Sub New(ByVal CRC32 As UInteger, ByVal SHA256 As Byte(), ByVal MD5 As Byte(), ByVal ModifiedDate As Nullable(Of DateTime), ByVal CreatedDate As Nullable(Of DateTime), ByVal [ReadOnly] As Boolean, ByVal Hidden As Boolean, ByVal System As Boolean, ByVal Size As Long)
				Me.CRC32 = CRC32
				Me.SHA256 = SHA256
				Me.MD5 = MD5
				Me.ModifiedDateValue = ModifiedDate
				Me.CreatedDateValue = CreatedDate
				Me.ReadOnlyValue = [ReadOnly]
				Me.HiddenValue = Hidden
				Me.SystemValue = System
				Me.SizeValue = Size
			End Sub
			Public Overrides ReadOnly Property CreatedDate As Nullable(Of Date)
				Get
					Return Me.CreatedDateValue
				End Get
			End Property
			Public Overrides ReadOnly Property Hidden As Boolean
				Get
					Return Me.HiddenValue
				End Get
			End Property
			Public Overrides ReadOnly Property Size As Long
				Get
					Return Me.SizeValue
				End Get
			End Property
			Public Overrides ReadOnly Property ModifiedDate As Nullable(Of Date)
				Get
					Return Me.ModifiedDateValue
				End Get
			End Property
			Public Overrides ReadOnly Property [ReadOnly] As Boolean
				Get
					Return Me.ReadOnlyValue
				End Get
			End Property
			Public Overrides ReadOnly Property System As Boolean
				Get
					Return Me.SystemValue
				End Get
			End Property
		End Class
		''' <summary>
		''' Hashes are already known from the profile, so CalculateHashes does nothing and such
		''' files finish at once.
		''' </summary>
		Public Class VirtualFoundFile
			Inherits FoundFile
			Public Sub New(ByVal KnownFile As KnownFile, ByVal VirtualFile As VirtualFile)
				MyBase.New(KnownFile)
				Me.File = VirtualFile
			End Sub
			Public Overrides Sub CalculateHashes(ByVal Background As Boolean)
			End Sub
		End Class
		''' <summary>
		''' Merges one profile into KnownFiles: each path gets one KnownFile, and the profile fills
		''' the slot chosen by InstallType.
		''' </summary>
		Public Sub LoadXML(ByVal XML As XmlDocument, ByVal InstallType As InstallType, ByVal CRC32s As IList(Of UInteger))
			MainWindow.LoadInstallProfile(XML, Sub(Path As String, VirtualFile As VirtualFile)
												   Dim KnownFile As KnownFile = Nothing
												   ' Keys compare case-insensitively, so one path
												   ' listed by several profiles and found on disk ends
												   ' up on a single KnownFile.
												   If Not Me.KnownFiles.TryGetValue(Path, KnownFile) Then
													   KnownFile = New KnownFile(Me, Path)
													   Me.KnownFiles.Add(Path, KnownFile)
												   End If
												   Dim FoundFile As New VirtualFoundFile(KnownFile, VirtualFile)
												   If InstallType = MainWindow.InstallType.Found Then
													   KnownFile.FoundFile = FoundFile
												   ElseIf InstallType = MainWindow.InstallType.FullInstall Then
													   KnownFile.FullInstallFile = FoundFile
												   ElseIf InstallType = MainWindow.InstallType.MinimumInstall Then
													   KnownFile.MinimumInstallFile = FoundFile
												   ElseIf InstallType = MainWindow.InstallType.Demo Then
													   KnownFile.DemoFile = FoundFile
												   ElseIf InstallType = MainWindow.InstallType.BestSellerSeriesFullInstall Then
													   KnownFile.BestSellerSeriesFullInstallFile = FoundFile
												   ElseIf InstallType = MainWindow.InstallType.BestSellerSeriesMinimumInstall Then
													   KnownFile.BestSellerSeriesMinimumInstallFile = FoundFile
												   End If
												   ' When CRC32s is given, it collects each distinct
												   ' CRC32 once; VerifyInstallTask uses it to spot
												   ' files whose content appears anywhere in a
												   ' reference profile.
												   If CRC32s IsNot Nothing AndAlso Not CRC32s.Contains(FoundFile.File.CRC32) Then
													   CRC32s.Add(FoundFile.File.CRC32)
												   End If
											   End Sub)
		End Sub
		''' <summary>
		''' One path, with the file found by the scan (Nothing if absent) and up to five reference
		''' entries.
		''' </summary>
		Public Class KnownFile
			Implements IComparable(Of KnownFile)
			Public InstallScanner As InstallScanner
			''' <summary>
			''' Holds the file's list row while it is listed.
			''' </summary>
			Public Tag As Object
			Public Path As String
			Public Overrides Function ToString() As String
				Return MainWindow.FormatPath(Me.Path)
			End Function
			''' <summary>
			''' Only files whose FoundFile is set are sorted, because CompareTo reads this field.
			''' </summary>
			Public FoundFile As FoundFile = Nothing
			Public FullInstallFile As FoundFile = Nothing
			Public MinimumInstallFile As FoundFile = Nothing
			Public DemoFile As FoundFile = Nothing
			Public BestSellerSeriesFullInstallFile As FoundFile = Nothing
			Public BestSellerSeriesMinimumInstallFile As FoundFile = Nothing
			Public Sub CalculateHashes(ByVal Background As Boolean)
				Me.FoundFile.CalculateHashes(Background)
			End Sub
			Public Sub New(ByVal InstallScanner As InstallScanner, ByVal Path As String)
				Me.InstallScanner = InstallScanner
				Me.Path = Path
			End Sub
			''' <summary>
			''' Orders by found size, so Sort puts the smallest files first.
			''' </summary>
			Public Function CompareTo(ByVal other As KnownFile) As Integer Implements System.IComparable(Of KnownFile).CompareTo
				Return Me.FoundFile.File.Size.CompareTo(other.FoundFile.File.Size)
			End Function
		End Class
		Public Control As Control
		Public Sub New(ByVal Control As Control)
			Me.Control = Control
		End Sub
		''' <summary>
		''' Pipeline shared with the workers, each collection locked on itself: Files holds waiting
		''' files, ProcessingFiles those being hashed, CompletedFiles those ready for the UI thread.
		''' </summary>
		Public CompletedFiles As New Queue(Of KnownFile)
		Public ProcessingFiles As New List(Of KnownFile)
		''' <summary>
		''' Byte totals for the progress bar, both guarded by ProcessedSizeLock.
		''' </summary>
		Public TotalSize As Long
		Public ProcessedSize As Long
		Public ProcessedSizeLock As New Object
		Public Files As New Queue(Of KnownFile)
		''' <summary>
		''' Starts signalled, so the workers are not paused.
		''' </summary>
		Public NotPaused As New ManualResetEvent(True)
		Public KnownFiles As New Dictionary(Of String, KnownFile)(StringComparer.OrdinalIgnoreCase)
		Public SortedFiles As New List(Of KnownFile)
		Public WorkerThreads As New List(Of WorkerThread)
		''' <summary>
		''' Splits the files, builds one worker per logical processor, queues the work and totals
		''' its size.
		''' </summary>
		Public Overridable Sub Initialise()
			For Each Pair As KeyValuePair(Of String, KnownFile) In Me.KnownFiles
				' Files with a found file and a size above zero are queued for workers; zero-size
				' files are hashed here on the calling thread without waiting on pause and passed
				' on as completed.
				If Pair.Value.FoundFile IsNot Nothing Then
					If Pair.Value.FoundFile.File.Size > 0 Then
						Me.SortedFiles.Add(Pair.Value)
					Else
						Pair.Value.CalculateHashes(False)
						Me.CompletedFiles.Enqueue(Pair.Value)
					End If
				Else
					' Files known only from reference profiles go straight to the tasks, which
					' report them as missing.
					Me.CompletedFiles.Enqueue(Pair.Value)
				End If
			Next Pair
			' Example: found sizes 0, 30 and 10 give an inline-hashed empty file, a queue of 10
			' then 30, and a TotalSize of 40.
			Me.SortedFiles.Sort()
			For Index As Integer = 0 To Environment.ProcessorCount - 1
				Me.WorkerThreads.Add(New WorkerThread(Me, Index))
			Next Index
			Me.TotalSize = 0
			Me.ProcessedSize = 0
			For Each KnownFile As KnownFile In Me.SortedFiles
				Me.Files.Enqueue(KnownFile)
				Me.TotalSize += KnownFile.FoundFile.File.Size
			Next KnownFile
		End Sub
		''' <summary>
		''' Each thread is created on Start, so this must run after Initialise has built the list.
		''' </summary>
		Public Sub StartWorkerThreads()
			For Each WorkerThread As WorkerThread In Me.WorkerThreads
				WorkerThread.Start()
			Next WorkerThread
		End Sub
		''' <summary>
		''' Aborts each thread and waits for it to end before the next, so on return no worker is
		''' still running.
		''' </summary>
		Public Sub StopWorkerThreads()
			For Each WorkerThread As WorkerThread In Me.WorkerThreads
				WorkerThread.Thread.Abort()
				WorkerThread.Thread.Join()
			Next WorkerThread
		End Sub
		''' <summary>
		''' True while any worker is alive; once every thread has found the queue empty, OnProcess
		''' treats the run as complete.
		''' </summary>
		Public Function AreWorkerThreadsRunning() As Boolean
			For Each WorkerThread As WorkerThread In Me.WorkerThreads
				If WorkerThread.Thread.IsAlive Then
					Return True
				End If
			Next WorkerThread
			Return False
		End Function
		''' <summary>
		''' Result of scanning one path; ProcessedSize counts bytes hashed so far and is read by the
		''' UI under ProcessedSizeLock.
		''' </summary>
		Public MustInherit Class FoundFile
			Public KnownFile As KnownFile
			Public File As File
			Public ProcessedSize As Long = 0
			Public ProcessedSizeLock As New Object
			Public MustOverride Sub CalculateHashes(ByVal Background As Boolean)
			Public Sub New(ByVal KnownFile As KnownFile)
				Me.KnownFile = KnownFile
			End Sub
		End Class
		''' <summary>
		''' One hashing thread, pinned to the processor matching its index.
		''' </summary>
		Public Class WorkerThread
			Public InstallScanner As InstallScanner
			Public Thread As Thread
			Public Index As Integer
			Private Declare Function SetThreadAffinityMask Lib "kernel32.dll" (ByVal hThread As IntPtr, ByVal dwThreadAffinityMask As IntPtr) As IntPtr
			Private Declare Function GetCurrentThread Lib "kernel32.dll" () As IntPtr
			Public Sub Start()
				Me.Thread = New Thread(Sub()
										   Dim ThreadHandle As IntPtr = GetCurrentThread()
										   ' The mask has one bit per processor: index 2 gives
										   ' mask 4, so the thread runs only on processor 2.
										   Dim ThreadMask As New IntPtr(1 << Me.Index)
										   SetThreadAffinityMask(ThreadHandle, ThreadMask)
										   Try
											   Do
												   Dim KnownFile As KnownFile
												   ' Files are taken one at a time under the queue
												   ' lock; an empty queue ends the thread.
												   SyncLock Me.InstallScanner.Files
													   If Me.InstallScanner.Files.Count > 0 Then
														   KnownFile = Me.InstallScanner.Files.Dequeue
													   Else
														   Exit Do
													   End If
												   End SyncLock
												   ' Listed as processing before hashing, so the UI can
												   ' show its progress meanwhile.
												   SyncLock Me.InstallScanner.ProcessingFiles
													   Me.InstallScanner.ProcessingFiles.Add(KnownFile)
												   End SyncLock
												   KnownFile.CalculateHashes(True)
												   ' While paused, a hashed file is held back rather
												   ' than passed to the tasks.
												   Me.InstallScanner.NotPaused.WaitOne()
												   SyncLock Me.InstallScanner.ProcessingFiles
													   Me.InstallScanner.ProcessingFiles.Remove(KnownFile)
												   End SyncLock
												   SyncLock Me.InstallScanner.CompletedFiles
													   Me.InstallScanner.CompletedFiles.Enqueue(KnownFile)
												   End SyncLock
												   ' The short sleep between files yields the
												   ' processor.
												   Thread.Sleep(1)
											   Loop
										   Catch ex As ThreadAbortException
										   End Try
									   End Sub)
				Me.Thread.Start()
			End Sub
			Public Sub New(ByVal InstallScanner As InstallScanner, ByVal Index As Integer)
				Me.InstallScanner = InstallScanner
				Me.Index = Index
			End Sub
		End Class
	End Class

	''' <summary>
	''' Scans a real folder mounted as "GamePath" in a virtual file system and hashes its contents
	''' from disk.
	''' </summary>
	Public Class PhysicalInstallScanner
		Inherits InstallScanner
		''' <summary>
		''' Metadata is read from FileInfo on each access; the hash fields are filled by
		''' CalculateHashes.
		''' </summary>
		Public Class PhysicalFile
			Inherits File
			Public FileInfo As IO.FileInfo
			Public Sub New(ByVal FileInfo As IO.FileInfo)
				Me.FileInfo = FileInfo
			End Sub
			Public Overrides ReadOnly Property Size As Long
				Get
					Return FileInfo.Length
				End Get
			End Property
			Public Overrides ReadOnly Property CreatedDate As Nullable(Of Date)
				Get
					Return FileInfo.CreationTime
				End Get
			End Property
			Public Overrides ReadOnly Property Hidden As Boolean
				Get
					Return ((Me.FileInfo.Attributes And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden)
				End Get
			End Property
			Public Overrides ReadOnly Property ModifiedDate As Nullable(Of Date)
				Get
					Return FileInfo.LastWriteTime
				End Get
			End Property
			Public Overrides ReadOnly Property [ReadOnly] As Boolean
				Get
					Return ((Me.FileInfo.Attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly)
				End Get
			End Property
			Public Overrides ReadOnly Property System As Boolean
				Get
					Return ((Me.FileInfo.Attributes And IO.FileAttributes.System) = IO.FileAttributes.System)
				End Get
			End Property
		End Class
		''' <summary>
		''' A file found on disk, read through its Streamable when hashed.
		''' </summary>
		Public Class PhysicalFoundFile
			Inherits FoundFile
			Public Streamable As IStreamable
			''' <summary>
			''' Reads the file once, feeding every chunk to the CRC32, SHA256 and MD5 hashers
			''' together, and adds each chunk's length to the scanner total and to this file's
			''' count.
			''' </summary>
			Public Overrides Sub CalculateHashes(ByVal Background As Boolean)
				Dim CRC32Hash As New CRC32Hash
				Dim SHA256 As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create
				Dim MD5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create
				Using Stream As System.IO.Stream = Me.Streamable.Open(True, False)
					' Each read takes at most 1048576 bytes.
					Dim Buffer(0 To 1024 * 1024 - 1) As Byte
					Do
						' Background callers wait on pause before every read, so a pause takes
						' effect within one chunk.
						If Background Then
							Me.KnownFile.InstallScanner.NotPaused.WaitOne()
						End If
						Dim Read As Integer = Stream.Read(Buffer, 0, Buffer.Length)
						' A read of zero marks the end; the empty final blocks finish SHA256 and
						' MD5 so their Hash values become readable.
						If Read <= 0 Then
							SHA256.TransformFinalBlock(Buffer, 0, 0)
							MD5.TransformFinalBlock(Buffer, 0, 0)
							Exit Do
						Else
							For Index As Integer = 0 To Read - 1
								CRC32Hash.AddChar(Buffer(Index))
							Next Index
							SHA256.TransformBlock(Buffer, 0, Read, Buffer, 0)
							MD5.TransformBlock(Buffer, 0, Read, Buffer, 0)
							SyncLock Me.KnownFile.InstallScanner.ProcessedSizeLock
								Me.KnownFile.InstallScanner.ProcessedSize += Read
							End SyncLock
							SyncLock Me.ProcessedSizeLock
								Me.ProcessedSize += Read
							End SyncLock
						End If
						Threading.Thread.Sleep(1)
					Loop
				End Using
				' Results are stored only after the whole stream has been read.
				Me.File.CRC32 = CRC32Hash.GetHash()
				Me.File.SHA256 = SHA256.Hash
				Me.File.MD5 = MD5.Hash
			End Sub
			Public Sub New(ByVal KnownFile As KnownFile, ByVal File As File, ByVal Streamable As IStreamable)
				MyBase.New(KnownFile)
				Me.File = File
				Me.Streamable = Streamable
			End Sub
		End Class
		''' <summary>
		''' Virtual file system whose "GamePath" mount points at the chosen folder.
		''' </summary>
		Public FileSystem As FileSystem
		''' <summary>
		''' Maps the virtual path to its real path for FileInfo and attaches a physical found file,
		''' reading content through the virtual file system.
		''' </summary>
		Public Sub AddFoundFile(ByVal Path As String)
			Dim RealPath As String = Me.FileSystem.GetPhysicalPath(Path, False, False)
			Dim FileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(RealPath)
			Dim KnownFile As KnownFile = Nothing
			' A KnownFile created earlier by a reference profile is reused, so reference and found
			' data meet on the same object.
			If Not Me.KnownFiles.TryGetValue(Path, KnownFile) Then
				KnownFile = New KnownFile(Me, Path)
				Me.KnownFiles.Add(Path, KnownFile)
			End If
			Dim FoundFile As New PhysicalFoundFile(KnownFile, New PhysicalFile(FileInfo), New FileSystemStreamable(Me.FileSystem, KnownFile.Path, False, False))
			KnownFile.FoundFile = FoundFile
		End Sub
		''' <summary>
		''' Walks the tree depth first, recursing into entries the Exists check reports as
		''' directories and adding everything else as a file.
		''' </summary>
		Public Sub FoundDirectory(ByVal Path As String)
			For Each Entry As String In Me.FileSystem.GetEntries(Path, False, False)
				If Me.FileSystem.Exists(Path & "/" & Entry, False, True, False, False) Then
					Me.FoundDirectory(Path & "/" & Entry)
				Else
					Me.AddFoundFile(Path & "/" & Entry)
				End If
			Next Entry
		End Sub
		''' <summary>
		''' The folder is walked first so found files exist before the base method sorts and queues
		''' them.
		''' </summary>
		Public Overrides Sub Initialise()
			Me.FoundDirectory("GamePath")
			MyBase.Initialise()
		End Sub
		Public Sub New(ByVal Control As Control, ByVal Path As String)
			MyBase.New(Control)
			Me.FileSystem = New FileSystem
			' The mount name "GamePath" is the nine-character prefix that FormatPath and the
			' profile writer strip.
			Me.FileSystem.MountPhysicalDirectory("GamePath", True, IO.FileAttributes.Directory, False, Path, False)
		End Sub
	End Class
	''' <summary>
	''' Treats a saved profile as the found install: every found file is virtual, so nothing is read
	''' from disk and no file is added to the archive.
	''' </summary>
	Public Class ProfileInstallScanner
		Inherits InstallScanner
		Public XML As XmlDocument
		Public Sub New(ByVal Control As Control, ByVal XML As XmlDocument)
			MyBase.New(Control)
			Me.XML = XML
		End Sub
		''' <summary>
		''' Profile entries fill the FoundFile slot, the same slot a disk scan fills.
		''' </summary>
		Public Overrides Sub Initialise()
			Me.LoadXML(Me.XML, InstallType.Found, Nothing)
			MyBase.Initialise()
		End Sub
	End Class
	''' <summary>
	''' Chooses which KnownFile slot LoadXML fills.
	''' </summary>
	Public Enum InstallType As Integer
		Found = 0
		FullInstall = 1
		MinimumInstall = 2
		Demo = 3
		BestSellerSeriesFullInstall = 4
		BestSellerSeriesMinimumInstall = 5
	End Enum
	''' <summary>
	''' Per-run callbacks: Initialise from Start, OnFilesCompleted for each batch on the UI thread,
	''' and OnCompleted once when the run finishes.
	''' </summary>
	Public MustInherit Class Task
		Public MainWindow As MainWindow
		Public MustOverride Sub OnFilesCompleted(ByVal Files() As InstallScanner.KnownFile)
		Public MustOverride Sub OnCompleted()
		Public MustOverride Sub Initialise()
		Public Sub New(ByVal MainWindow As MainWindow)
			Me.MainWindow = MainWindow
		End Sub
	End Class
	''' <summary>
	''' Writes a profile of every found file as XML into memory as batches arrive, in the format
	''' LoadInstallProfile reads, and adds it to the archive as Files.xml.
	''' </summary>
	Public Class CreateInstallProfileTask
		Inherits Task
		Implements IDisposable
		''' <summary>
		''' The memory stream behind the writers; OnCompleted hands it to an archive entry and
		''' Dispose releases it.
		''' </summary>
		Public Stream As New Releasable(Of Stream)(New MemoryStream)
		Public StreamWriter As New System.IO.StreamWriter(Me.Stream.Value)
		Public XMLWriter As New XmlTextWriter(Me.StreamWriter)
		Public Sub New(ByVal MainWindow As MainWindow)
			MyBase.New(MainWindow)
			' One tab per nesting level; the root Files element opened here is closed in
			' OnCompleted.
			XMLWriter.Formatting = System.Xml.Formatting.Indented
			XMLWriter.Indentation = 1
			XMLWriter.IndentChar = vbTab
			XMLWriter.WriteStartDocument()
			XMLWriter.WriteStartElement("Files")
		End Sub
		Public Overrides Sub OnFilesCompleted(ByVal Files() As InstallScanner.KnownFile)
			For Each File As InstallScanner.KnownFile In Files
				' Files seen only in reference profiles are skipped, so the profile lists only
				' files that were found.
				If File.FoundFile IsNot Nothing Then
					XMLWriter.WriteStartElement("File")
					' Strips "GamePath/" as FormatPath does: "GamePath/a/b.x" is written as
					' "a\b.x".
					XMLWriter.WriteAttributeString("Path", File.Path.Substring(9).Replace("/"c, "\"c))
					XMLWriter.WriteAttributeString("CRC32", DalnoZo.Util.FormatHash(File.FoundFile.File.CRC32))
					XMLWriter.WriteAttributeString("SHA256", DalnoZo.Util.FormatHash(File.FoundFile.File.SHA256))
					XMLWriter.WriteAttributeString("MD5", DalnoZo.Util.FormatHash(File.FoundFile.File.MD5))
					If File.FoundFile.File.ModifiedDate.HasValue Then
						' The date format and culture match those LoadInstallProfile parses.
						XMLWriter.WriteAttributeString("ModifiedDate", File.FoundFile.File.ModifiedDate.Value.ToString("d/MM/yyyy h:mm:ss tt K", Globalization.CultureInfo.CreateSpecificCulture("en-AU")))
					End If
					If File.FoundFile.File.CreatedDate.HasValue Then
						XMLWriter.WriteAttributeString("CreatedDate", File.FoundFile.File.CreatedDate.Value.ToString("d/MM/yyyy h:mm:ss tt K", Globalization.CultureInfo.CreateSpecificCulture("en-AU")))
					End If
					XMLWriter.WriteAttributeString("ReadOnly", If(File.FoundFile.File.ReadOnly, "true", "false"))
					XMLWriter.WriteAttributeString("Hidden", If(File.FoundFile.File.Hidden, "true", "false"))
					XMLWriter.WriteAttributeString("System", If(File.FoundFile.File.System, "true", "false"))
					XMLWriter.WriteAttributeString("Size", File.FoundFile.File.Size)
					XMLWriter.WriteEndElement()
				End If
			Next File
		End Sub
		''' <summary>
		''' Closes the document and flushes the writers so every buffered byte is in the memory
		''' stream before the entry wraps it.
		''' </summary>
		Public Overrides Sub OnCompleted()
			XMLWriter.WriteEndElement()
			XMLWriter.WriteEndDocument()
			XMLWriter.Flush()
			Dim StreamStreamable As New StreamStreamable(Me.Stream)
			' Added as Files.xml at the archive root, stamped with the current UTC time and all
			' attribute flags cleared.
			Dim Entry As New LSPArchive.FileLSPEntry(Me.MainWindow.Archive, False, False, False, False, Now.ToUniversalTime, "Files.xml", StreamStreamable)
			Me.MainWindow.Archive.Root.Entries.Add(Entry)
		End Sub
		Public Overrides Sub Initialise()
		End Sub
		Private disposedValue As Boolean ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' The writer is disposed only on an explicit Dispose; the stream is released on any
			' first call.
			If Not Me.disposedValue Then
				If disposing Then
					Me.StreamWriter.Dispose()
				End If
				Me.Stream.Release()
			End If
			Me.disposedValue = True
		End Sub

#Region " IDisposable Support "
		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region
	End Class
	''' <summary>
	''' Compares found files with five embedded reference profiles and a list of known executables,
	''' logs each finding, and adds unexplained physical files to the archive.
	''' </summary>
	Public Class VerifyInstallTask
		Inherits Task
		''' <summary>
		''' Executable CRC32 mapped to its name; a CRC32 listed twice makes Add throw.
		''' </summary>
		Public KnownExecutables As New Dictionary(Of UInteger, String)
		''' <summary>
		''' Every distinct CRC32 in any reference profile.
		''' </summary>
		Public CRC32s As New List(Of UInteger)
		''' <summary>
		''' Runs in Start before the scanner's Initialise, so all reference entries exist before the
		''' scan and files missing from disk still reach OnFileCompleted.
		''' </summary>
		Public Overrides Sub Initialise()
			Dim TimePeriod As New TimePeriod
			TimePeriod.Start()
			Dim FullInstall As New XmlDocument
			' Each embedded profile fills its own slot on the shared KnownFiles.
			FullInstall.LoadXml(My.Resources.FullInstall)
			Me.MainWindow.Scanner.LoadXML(FullInstall, InstallType.FullInstall, Me.CRC32s)
			Dim MinimumInstall As New XmlDocument
			MinimumInstall.LoadXml(My.Resources.MinimumInstall)
			Me.MainWindow.Scanner.LoadXML(MinimumInstall, InstallType.MinimumInstall, Me.CRC32s)
			Dim Demo As New XmlDocument
			Demo.LoadXml(My.Resources.Demo)
			Me.MainWindow.Scanner.LoadXML(Demo, InstallType.Demo, Me.CRC32s)
			Dim BestSellerSeriesFullInstall As New XmlDocument
			BestSellerSeriesFullInstall.LoadXml(My.Resources.BestSellerSeriesFullInstall)
			Me.MainWindow.Scanner.LoadXML(BestSellerSeriesFullInstall, InstallType.BestSellerSeriesFullInstall, Me.CRC32s)
			Dim BestSellerSeriesMinimumInstall As New XmlDocument()
			BestSellerSeriesMinimumInstall.LoadXml(My.Resources.BestSellerSeriesMinimumInstall)
			Me.MainWindow.Scanner.LoadXML(BestSellerSeriesMinimumInstall, InstallType.BestSellerSeriesMinimumInstall, Me.CRC32s)
			Me.MainWindow.Output("Loaded install profiles in " & (TimePeriod.GetDuration(False) * 1000) & " ms")
			' CRC32 values are hex, as in the profiles.
			Dim ExecutablesListXML As New XmlDocument
			ExecutablesListXML.LoadXml(My.Resources.Executables)
			For Each ExecutableXMLNode As XmlNode In ExecutablesListXML.SelectNodes("/Executables/Executable")
				Me.KnownExecutables.Add(UInteger.Parse(ExecutableXMLNode.Attributes("CRC32").Value, Globalization.NumberStyles.HexNumber), ExecutableXMLNode.Attributes("Name").Value)
			Next ExecutableXMLNode
		End Sub
		Public Overrides Sub OnCompleted()
			' The log is read from RichTextBox2 after MainWindow.OnCompleted has flushed the final
			' timing line. Line feeds become CRLF.
			Dim Stream As New Releasable(Of System.IO.Stream)(New MemoryStream(Encoding.UTF8.GetBytes(Replace(Me.MainWindow.RichTextBox2.Text, vbLf, vbCrLf))))
			Dim StreamStreamable As New StreamStreamable(Stream)
			Stream.Release()
			Dim Entry As New LSPArchive.FileLSPEntry(Me.MainWindow.Archive, False, False, False, False, Now.ToUniversalTime, "Log.txt", StreamStreamable)
			Me.MainWindow.Archive.Root.Entries.Add(Entry)
		End Sub
		''' <summary>
		''' Builds one log line: "CRC32 = ..., Size = 10 bytes, Read Only = False, Hidden = False,
		''' System = False", adding SHA256, MD5 and the modified date only when present.
		''' </summary>
		Public Function GetFileDetails(ByVal FoundFile As InstallScanner.FoundFile) As String
			Dim Text As String = ""
			Text &= "CRC32 = " & DalnoZo.Util.FormatHash(FoundFile.File.CRC32) & ", "
			If FoundFile.File.SHA256 IsNot Nothing Then
				Text &= "SHA256 = " & DalnoZo.Util.FormatHash(FoundFile.File.SHA256) & ", "
			End If
			If FoundFile.File.MD5 IsNot Nothing Then
				Text &= "MD5 = " & DalnoZo.Util.FormatHash(FoundFile.File.MD5) & ", "
			End If
			Text &= "Size = " & FoundFile.File.Size & " bytes"
			If FoundFile.File.ModifiedDate.HasValue Then
				Text &= ", Modified Date = " & FoundFile.File.ModifiedDate.Value.ToString("d/MM/yyyy h:mm:ss tt K", Globalization.CultureInfo.CreateSpecificCulture("en-AU"))
			End If
			Text &= ", Read Only = " & FoundFile.File.ReadOnly.ToString
			Text &= ", Hidden = " & FoundFile.File.Hidden.ToString
			Text &= ", System = " & FoundFile.File.System.ToString
			Return Text
		End Function
		''' <summary>
		''' Classifies one completed file and logs the result; lines marked with "*" are also added
		''' to the archive.
		''' </summary>
		Public Sub OnFileCompleted(ByVal File As MainWindow.InstallScanner.KnownFile)
			Dim Executable As String = Nothing
			' Personal files are logged but never archived: known executables, content matching
			' any reference CRC32, a fixed launcher path, anything under Hacks or Mods, and .rcf
			' files.
			Dim IsPersonal As Boolean = False
			If File.FoundFile IsNot Nothing Then
				If Me.KnownExecutables.TryGetValue(File.FoundFile.File.CRC32, Executable) Then
					Me.MainWindow.Output("Recognised executable: " & Me.MainWindow.FormatPath(File.Path) & " (" & Executable & ")")
					IsPersonal = True
				End If
				' A CRC32 found in any profile means the content is a known game file, even if
				' stored under another path.
				If Me.CRC32s.Contains(File.FoundFile.File.CRC32) Then
					IsPersonal = True
				End If
				If String.Compare(File.Path, "GamePath/Meldara Simpsons Hit & Run Mod Launcher.exe", True) = 0 Then
					IsPersonal = True
				ElseIf File.Path.StartsWith("GamePath/Hacks/", StringComparison.OrdinalIgnoreCase) Then
					IsPersonal = True
				ElseIf File.Path.StartsWith("GamePath/Mods/", StringComparison.OrdinalIgnoreCase) Then
					IsPersonal = True
				ElseIf String.Compare(IO.Path.GetExtension(File.Path), ".rcf", True) = 0 Then
					IsPersonal = True
				End If
			End If
			If File.FoundFile IsNot Nothing Then
				' Files listed by the full, demo or best-seller full profiles are checked by hash
				' in that order of preference and then the method returns, so they are never also
				' called unexpected.
				If (File.FullInstallFile IsNot Nothing OrElse File.DemoFile IsNot Nothing OrElse File.BestSellerSeriesFullInstallFile IsNot Nothing) Then
					' Found with no full-install entry, so it is listed only by the demo or
					' best-seller profile; it is logged as a demo file before the hash check.
					If File.FullInstallFile Is Nothing Then
						Me.MainWindow.Output("Demo file: " & Me.MainWindow.FormatPath(File.Path))
					End If
					' A match with the full install is expected and logs nothing; a file matching
					' only the best-seller hash logs that line instead.
					If File.FullInstallFile IsNot Nothing AndAlso File.FoundFile.File.CRC32 = File.FullInstallFile.File.CRC32 Then
					ElseIf File.BestSellerSeriesFullInstallFile IsNot Nothing AndAlso File.FoundFile.File.CRC32 = File.BestSellerSeriesFullInstallFile.File.CRC32 Then
						Me.MainWindow.Output("Best Seller Series hash: " & Me.MainWindow.FormatPath(File.Path) & " (Size = " & File.FoundFile.File.Size & ")")
					ElseIf File.DemoFile IsNot Nothing AndAlso File.FoundFile.File.CRC32 = File.DemoFile.File.CRC32 Then
						Me.MainWindow.Output("Demo hash: " & Me.MainWindow.FormatPath(File.Path) & " (Size = " & File.FoundFile.File.Size & ")")
					Else
						' A mismatch is archived only for non-personal physical files; virtual
						' files have no content to add.
						If Not IsPersonal AndAlso TypeOf File.FoundFile Is PhysicalInstallScanner.PhysicalFoundFile Then
							Me.MainWindow.AddFileToArchive(File)
							Me.MainWindow.Output("*Hash mismatch: " & Me.MainWindow.FormatPath(File.Path) & " (CRC32 = " & DalnoZo.Util.FormatHash(File.FoundFile.File.CRC32) & ", Size = " & File.FoundFile.File.Size & ")")
						Else
							Me.MainWindow.Output("Hash mismatch: " & Me.MainWindow.FormatPath(File.Path) & " (CRC32 = " & DalnoZo.Util.FormatHash(File.FoundFile.File.CRC32) & ", Size = " & File.FoundFile.File.Size & ")")
						End If
					End If
					Exit Sub
				End If
			End If
			' Reaching here with a found file means no full, demo or best-seller full entry lists
			' it, including files listed only by a minimum profile.
			If File.FoundFile IsNot Nothing Then
				If Not IsPersonal AndAlso TypeOf File.FoundFile Is PhysicalInstallScanner.PhysicalFoundFile Then
					Me.MainWindow.AddFileToArchive(File)
					Me.MainWindow.Output("*Unexpected: " & Me.MainWindow.FormatPath(File.Path) & " (" & GetFileDetails(File.FoundFile) & ")")
				Else
					Me.MainWindow.Output("Unexpected: " & Me.MainWindow.FormatPath(File.Path) & " (" & GetFileDetails(File.FoundFile) & ")")
				End If
			Else
				' Missing files are reported only if the full profile lists them; the message says
				' which other profiles also lack it.
				If (File.FullInstallFile IsNot Nothing OrElse File.DemoFile IsNot Nothing OrElse File.BestSellerSeriesFullInstallFile IsNot Nothing) Then
					If File.FullInstallFile IsNot Nothing Then
						If File.MinimumInstallFile Is Nothing AndAlso File.DemoFile Is Nothing Then
							Me.MainWindow.Output("Missing optional/release: " & Me.MainWindow.FormatPath(File.Path))
						ElseIf File.MinimumInstallFile Is Nothing Then
							Me.MainWindow.Output("Missing optional: " & Me.MainWindow.FormatPath(File.Path))
						ElseIf File.DemoFile Is Nothing Then
							Me.MainWindow.Output("Missing release: " & Me.MainWindow.FormatPath(File.Path))
						Else
							Me.MainWindow.Output("Missing: " & Me.MainWindow.FormatPath(File.Path))
						End If
					Else
						' could be missing from best seller series or demo
					End If
				End If
			End If
		End Sub
		''' <summary>
		''' Output is flushed once per batch rather than once per file.
		''' </summary>
		Public Overrides Sub OnFilesCompleted(ByVal Files() As InstallScanner.KnownFile)
			For Each File As InstallScanner.KnownFile In Files
				Me.OnFileCompleted(File)
			Next File
			Me.MainWindow.FlushOutput()
		End Sub
		Public Sub New(ByVal MainWindow As MainWindow)
			MyBase.New(MainWindow)
		End Sub
	End Class
End Class
