' Holds the window's state and everything except the start workflow: the source and drive lists,
' the destination options, and the routines that plan, erase, format and copy. Sources come from
' the file and folder dialogs; drives come from DriveInfo, and UpdateDriveSourceEligibility keeps
' a drive holding a source unselectable. The per-drive tasks in the Logic part call BuildCopyPlan,
' IsDriveEmpty, EraseDriveContents, FormatDriveAsync and CopyFileAsync. Button states come from
' SetBusy during a run and from UpdateActionAvailability otherwise. The nested classes carry the
' plan, the result and the progress messages.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports WinForms = System.Windows.Forms

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Sources in the order they were added; AddSource keeps full paths unique, compared
    ''' case-insensitively.
    ''' </summary>
    Private ReadOnly _sources As New ObservableCollection(Of SourceItem)()
    ''' <summary>
    ''' Rebuilt by RefreshDrives, which wires each item's PropertyChanged to
    ''' DriveItem_PropertyChanged.
    ''' </summary>
    Private ReadOnly _drives As New ObservableCollection(Of UsbDriveItem)()
    ''' <summary>
    ''' Set only while a run is active; UpdateActionAvailability and DestinationMode_Checked test
    ''' whether it is present.
    ''' </summary>
    Private _copyCancellation As CancellationTokenSource
    ''' <summary>
    ''' True while at least one drive is formatting; it blocks closing and changes the cancel
    ''' message.
    ''' </summary>
    Private _isFormatting As Boolean
    ''' <summary>
    ''' Number of FormatDriveAsync calls currently in progress across the drive tasks.
    ''' </summary>
    Private _activeFormatCount As Integer
    ''' <summary>
    ''' Tick time of the last overall progress report, shared by all drive tasks for throttling.
    ''' </summary>
    Private _lastUiProgressMilliseconds As Long

    ''' <summary>
    ''' Only formatting blocks closing; the window can still be closed during a plain copy or erase.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs)
        If _isFormatting Then
            e.Cancel = True
            MessageBox.Show("Please wait for drive formatting to finish before closing the application.",
                            "Formatting in progress", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Prevent the command buttons from being pushed below the visible window by
        ' long drive lists while keeping enough height for the wizard content.
        MainContentScrollViewer.MaxHeight = Math.Max(300, SystemParameters.WorkArea.Height - 220)
        ' Binding the observable collections lets the lists follow later adds, removes and Clear
        ' calls.
        SourcesList.ItemsSource = _sources
        DrivesList.ItemsSource = _drives
        ' Fills the drive list at startup; afterwards the refresh button rebuilds it.
        RefreshDrives()
    End Sub

    Private Sub AboutButton_Click(sender As Object, e As RoutedEventArgs)
        Dim aboutWindow As New AboutWindow With {
            .Owner = Me
        }
        aboutWindow.ShowDialog()
    End Sub

    Private Sub DonateHyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        ' UseShellExecute hands the link to the system's default handler, and marking the event
        ' handled stops the hyperlink from navigating itself.
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {
            .UseShellExecute = True
        })
        e.Handled = True
    End Sub

#Region "Sources"

    ''' <summary>
    ''' Each chosen file goes through AddSource, which skips duplicates.
    ''' </summary>
    Private Sub AddFilesButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {
            .Title = "Select files to copy",
            .Filter = "All files (*.*)|*.*",
            .Multiselect = True,
            .CheckFileExists = True
        }
        If dialog.ShowDialog(Me) = True Then
            For Each path In dialog.FileNames
                AddSource(path)
            Next
        End If
    End Sub

    Private Sub AddFolderButton_Click(sender As Object, e As RoutedEventArgs)
        ' The WinForms folder browser is used for picking folders, and Using disposes it after the
        ' modal call.
        Using dialog As New WinForms.FolderBrowserDialog With {
            .Description = "Select a folder to copy",
            .UseDescriptionForTitle = True,
            .ShowNewFolderButton = False
        }
            If dialog.ShowDialog() = WinForms.DialogResult.OK Then
                AddSource(dialog.SelectedPath)
            End If
        End Using
    End Sub

    Private Sub AddSource(path As String)
        ' Normalizing to a full path gives the duplicate check and the later root comparisons one
        ' form per location.
        Dim fullPath = System.IO.Path.GetFullPath(path)
        If _sources.Any(Function(item) String.Equals(item.FullPath, fullPath, StringComparison.OrdinalIgnoreCase)) Then Return

        ' Files show their file name and folders their directory name, falling back to the full
        ' path when that name is blank.
        Dim displayName = If(File.Exists(fullPath), System.IO.Path.GetFileName(fullPath), New DirectoryInfo(fullPath).Name)
        If String.IsNullOrWhiteSpace(displayName) Then displayName = fullPath
        _sources.Add(New SourceItem(fullPath, displayName))
        ' A new source may sit on a listed drive, so eligibility is recomputed before the button
        ' states.
        UpdateDriveSourceEligibility()
        UpdateActionAvailability()
    End Sub

    Private Sub RemoveSourceButton_Click(sender As Object, e As RoutedEventArgs)
        ' The selection is copied first because removing items from _sources also changes
        ' SelectedItems while it is being enumerated.
        Dim selectedSources = SourcesList.SelectedItems.Cast(Of SourceItem)().ToList()
        For Each source In selectedSources
            _sources.Remove(source)
        Next
        UpdateDriveSourceEligibility()
        UpdateActionAvailability()
    End Sub

#End Region

#Region "Drives"

    Private Sub RefreshDrivesButton_Click(sender As Object, e As RoutedEventArgs)
        RefreshDrives()
    End Sub

    ''' <summary>
    ''' Only selectable drives are ticked; the IsSelected setter would refuse the others anyway.
    ''' </summary>
    Private Sub SelectAllDrivesButton_Click(sender As Object, e As RoutedEventArgs)
        For Each drive In _drives
            If drive.CanSelect Then drive.IsSelected = True
        Next
        UpdateActionAvailability()
    End Sub

    Private Sub UnselectAllDrivesButton_Click(sender As Object, e As RoutedEventArgs)
        For Each drive In _drives
            drive.IsSelected = False
        Next
        UpdateActionAvailability()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch, so selections and per-drive status are lost on refresh.
    ''' </summary>
    Private Sub RefreshDrives()
        _drives.Clear()

        For Each currentDrive In DriveInfo.GetDrives().OrderBy(Function(item) item.Name)
            Try
                ' Only ready removable drives are listed, so fixed and network drives are not
                ' offered as destinations.
                If currentDrive.DriveType <> DriveType.Removable OrElse Not currentDrive.IsReady Then Continue For

                Dim label As String
                ' Reading the volume label can fail, and a blank label also falls back to the
                ' generic name.
                Try
                    label = currentDrive.VolumeLabel
                Catch
                    label = "USB drive"
                End Try
                If String.IsNullOrWhiteSpace(label) Then label = "USB drive"

                ' Display names look like "BACKUP (E:)"; the root's trailing separator is trimmed
                ' for the text.
                Dim displayName = $"{label} ({currentDrive.Name.TrimEnd(System.IO.Path.DirectorySeparatorChar)})"
                ' Free space is captured as text at listing time and is not refreshed during a
                ' copy.
                Dim item As New UsbDriveItem(currentDrive.Name,
                                             displayName,
                                             FormatBytes(currentDrive.AvailableFreeSpace))
                AddHandler item.PropertyChanged, AddressOf DriveItem_PropertyChanged
                _drives.Add(item)
            Catch
                ' Skip drives that disappear while the list is being rebuilt.
            End Try
        Next

        DrivesHint.Text = If(_drives.Count = 0,
                             "No ready removable drives found. Connect a USB drive and refresh the list.",
                             $"Found {_drives.Count} removable drive(s). Confirm the selected destinations.")
        ' New items start selectable, so eligibility must be reapplied against the current
        ' sources.
        UpdateDriveSourceEligibility()
        UpdateActionAvailability()
    End Sub

    ''' <summary>
    ''' A drive becomes unselectable when any source's path root equals its root, e.g. source
    ''' E:\Photos with drive E:\. Clearing CanSelect also deselects the drive and replaces its
    ''' status text.
    ''' </summary>
    Private Sub UpdateDriveSourceEligibility()
        For Each drive In _drives
            Dim containsSource = _sources.Any(Function(source) String.Equals(System.IO.Path.GetPathRoot(source.FullPath),
                                                                             drive.RootPath,
                                                                             StringComparison.OrdinalIgnoreCase))
            drive.CanSelect = Not containsSource
        Next
    End Sub

    ''' <summary>
    ''' Returns early while a run is active so SetBusy's disabled state is not undone, for example
    ''' by a drive's IsSelected change.
    ''' </summary>
    Private Sub UpdateActionAvailability()
        If _copyCancellation IsNot Nothing Then Return

        ' Start needs at least one source and one selected drive.
        StartButton.IsEnabled = _sources.Count > 0 AndAlso _drives.Any(Function(drive) drive.IsSelected)
        RemoveSourceButton.IsEnabled = _sources.Count > 0
        AddFilesButton.IsEnabled = True
        AddFolderButton.IsEnabled = True
        RefreshDrivesButton.IsEnabled = True
        SelectAllDrivesButton.IsEnabled = _drives.Count > 0
        UnselectAllDrivesButton.IsEnabled = _drives.Count > 0
    End Sub

    Private Sub DriveItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only selection changes matter here; progress property changes are ignored.
        If e.PropertyName = NameOf(UsbDriveItem.IsSelected) Then UpdateActionAvailability()
    End Sub

#End Region

#Region "Destination modes"

    ''' <summary>
    ''' Shared handler for all four mode radio buttons. The null guard skips calls made before
    ''' OverwriteCheckBox exists, as can happen while the XAML is still loading.
    ''' </summary>
    Private Sub DestinationMode_Checked(sender As Object, e As RoutedEventArgs)
        If OverwriteCheckBox Is Nothing Then Return
        ' Overwrite applies only to merge mode and stays disabled during a run.
        OverwriteCheckBox.IsEnabled = MergeRadioButton.IsChecked.GetValueOrDefault(False) AndAlso _copyCancellation Is Nothing
        EraseWarningPanel.Visibility = If(EraseContentsRadioButton.IsChecked.GetValueOrDefault(False), Visibility.Visible, Visibility.Collapsed)

        Dim isFormatting = FormatDriveRadioButton.IsChecked.GetValueOrDefault(False)
        FormatWarningPanel.Visibility = If(isFormatting, Visibility.Visible, Visibility.Collapsed)
        FormatSettingsPanel.Visibility = If(isFormatting, Visibility.Visible, Visibility.Collapsed)
        ' The label box is editable only in format mode and only while idle.
        DriveLabelTextBox.IsEnabled = isFormatting AndAlso _copyCancellation Is Nothing
    End Sub

    ''' <summary>
    ''' The radio buttons are checked in a fixed order, and Merge is the result when none of the
    ''' other three is checked.
    ''' </summary>
    Private Function GetDestinationMode() As DestinationMode
        If EmptyOnlyRadioButton.IsChecked.GetValueOrDefault(False) Then Return DestinationMode.EmptyOnly
        If EraseContentsRadioButton.IsChecked.GetValueOrDefault(False) Then Return DestinationMode.EraseContents
        If FormatDriveRadioButton.IsChecked.GetValueOrDefault(False) Then Return DestinationMode.Format
        Return DestinationMode.Merge
    End Function

    ''' <summary>
    ''' The chosen item's text is passed as is as the /FS: value for format and compared with
    ''' "FAT32" in the start checks; exFAT is used when nothing is chosen.
    ''' </summary>
    Private Function GetSelectedFileSystem() As String
        Dim item = TryCast(FileSystemComboBox.SelectedItem, ComboBoxItem)
        If item IsNot Nothing Then Return item.Content.ToString()
        Return "exFAT"
    End Function

    ''' <summary>
    ''' A missing or unparsable choice gives 2, and parsed values are clamped to 1..8, so "16" would
    ''' become 8.
    ''' </summary>
    Private Function GetMaxConcurrentDrives() As Integer
        Dim item = TryCast(ConcurrentDrivesComboBox.SelectedItem, ComboBoxItem)
        Dim parsed As Integer
        If item Is Nothing OrElse Not Integer.TryParse(item.Content.ToString(), parsed) Then Return 2
        Return Math.Clamp(parsed, 1, 8)
    End Function

#End Region

#Region "Copy"

    ''' <summary>
    ''' Only signals the token. Running file copies stop at their next check, while a format in
    ''' progress runs to its end and its drive task stops afterwards.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        _copyCancellation?.Cancel()
        CancelButton.IsEnabled = False
        StatusText.Text = If(_isFormatting,
                             "Formatting cannot be interrupted safely. Copying will be canceled when formatting finishes…",
                             "Canceling copy…")
    End Sub

    ''' <summary>
    ''' Locks every input during a run and enables only Cancel; when re-enabled, the label box and
    ''' overwrite box also follow the current mode.
    ''' </summary>
    Private Sub SetBusy(isBusy As Boolean)
        AddFilesButton.IsEnabled = Not isBusy
        AddFolderButton.IsEnabled = Not isBusy
        RemoveSourceButton.IsEnabled = Not isBusy
        RefreshDrivesButton.IsEnabled = Not isBusy
        SelectAllDrivesButton.IsEnabled = Not isBusy AndAlso _drives.Count > 0
        UnselectAllDrivesButton.IsEnabled = Not isBusy AndAlso _drives.Count > 0
        DrivesList.IsEnabled = Not isBusy
        MergeRadioButton.IsEnabled = Not isBusy
        EmptyOnlyRadioButton.IsEnabled = Not isBusy
        EraseContentsRadioButton.IsEnabled = Not isBusy
        FormatDriveRadioButton.IsEnabled = Not isBusy
        FileSystemComboBox.IsEnabled = Not isBusy
        ConcurrentDrivesComboBox.IsEnabled = Not isBusy
        DriveLabelTextBox.IsEnabled = Not isBusy AndAlso FormatDriveRadioButton.IsChecked.GetValueOrDefault(False)
        QuickFormatCheckBox.IsEnabled = Not isBusy
        OverwriteCheckBox.IsEnabled = Not isBusy AndAlso MergeRadioButton.IsChecked.GetValueOrDefault(False)
        StartButton.IsEnabled = Not isBusy
        CancelButton.IsEnabled = isBusy
    End Sub

    ''' <summary>
    ''' Progress callback, run on the UI thread by the Progress object created in StartButton_Click.
    ''' </summary>
    Private Sub UpdateCopyProgress(update As CopyProgressUpdate)
        CopyProgressBar.Value = update.Percent
        StatusText.Text = update.Status
        ProgressDetailText.Text = update.Detail
    End Sub

    ''' <summary>
    ''' Turns the sources into folders to create and files to copy, with targets relative to a drive
    ''' root. A file source lands in the root under its own name, and a folder source keeps its own
    ''' name as the top folder. Example: C:\Data\Photos holding a\b.jpg adds directories "Photos"
    ''' and "Photos\a" and the file target "Photos\a\b.jpg". Folders are walked depth-first with an
    ''' explicit stack, and a source that no longer exists throws FileNotFoundException.
    ''' </summary>
    Private Shared Function BuildCopyPlan(sources As List(Of SourceItem),
                                          token As CancellationToken) As CopyPlan
        Dim plan As New CopyPlan()

        For Each source In sources
            token.ThrowIfCancellationRequested()

            ' File sources are tested first; the length read here sets the file's progress weight.
            If File.Exists(source.FullPath) Then
                Dim fileInfo As New FileInfo(source.FullPath)
                plan.Files.Add(New PlannedFile(fileInfo.FullName, fileInfo.Name, fileInfo.Length))
                Continue For
            End If

            If Not Directory.Exists(source.FullPath) Then
                Throw New FileNotFoundException("The source no longer exists.", source.FullPath)
            End If

            Dim root As New DirectoryInfo(source.FullPath)
            Dim rootFolderName = root.Name
            ' The root folder is listed even when empty so it is still created on each drive.
            plan.Directories.Add(rootFolderName)

            ' An explicit stack avoids recursion on deep trees.
            Dim pendingFolders As New Stack(Of DirectoryInfo)()
            pendingFolders.Push(root)

            While pendingFolders.Count > 0
                token.ThrowIfCancellationRequested()

                Dim currentFolder = pendingFolders.Pop()
                ' GetRelativePath returns "." for the root itself, which maps to the root folder
                ' name alone.
                Dim relativeFolder = System.IO.Path.GetRelativePath(root.FullName, currentFolder.FullName)
                Dim targetFolder = If(relativeFolder = ".",
                                     rootFolderName,
                                     System.IO.Path.Combine(rootFolderName, relativeFolder))
                ' The root reaches this point as well as being added above, so the
                ' case-insensitive Contains keeps a single entry.
                If Not plan.Directories.Contains(targetFolder, StringComparer.OrdinalIgnoreCase) Then
                    plan.Directories.Add(targetFolder)
                End If

                ' Only files directly in the current folder; subfolders are pushed below and
                ' handled on later passes.
                For Each filePath In Directory.GetFiles(currentFolder.FullName)
                    token.ThrowIfCancellationRequested()

                    Dim fileInfo As New FileInfo(filePath)
                    Dim relativeFile = System.IO.Path.GetRelativePath(root.FullName, fileInfo.FullName)
                    plan.Files.Add(New PlannedFile(fileInfo.FullName,
                                                   System.IO.Path.Combine(rootFolderName, relativeFile),
                                                   fileInfo.Length))
                Next

                For Each folderPath In Directory.GetDirectories(currentFolder.FullName)
                    token.ThrowIfCancellationRequested()

                    Dim childDirectory As New DirectoryInfo(folderPath)
                    ' Child folders that are reparse points, such as junctions or symbolic links,
                    ' are not walked, so linked trees are neither copied nor looped through.
                    If (childDirectory.Attributes And FileAttributes.ReparsePoint) = 0 Then
                        pendingFolders.Push(childDirectory)
                    End If
                Next
            End While
        Next

        Return plan
    End Function

    ''' <summary>
    ''' Any entry other than the ignored system ones makes the drive count as non-empty; a root with
    ''' no entries returns True.
    ''' </summary>
    Private Shared Function IsDriveEmpty(rootPath As String) As Boolean
        For Each entry In Directory.EnumerateFileSystemEntries(rootPath)
            ' Trimming a trailing separator keeps GetFileName from returning an empty name for
            ' such an entry.
            Dim name = System.IO.Path.GetFileName(entry.TrimEnd(System.IO.Path.DirectorySeparatorChar))

            ' Windows may create or maintain these system-owned entries even on a
            ' newly formatted drive. They are not created by this application and
            ' should not make the drive appear user-populated.
            If name.Equals("System Volume Information", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' A recycle bin folder is ignored only when it is empty; one holding anything counts
            ' as content.
            If name.Equals("$RECYCLE.BIN", StringComparison.OrdinalIgnoreCase) AndAlso
               Directory.Exists(entry) AndAlso
               Not Directory.EnumerateFileSystemEntries(entry).Any() Then
                Continue For
            End If

            Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Deletes each top-level entry of the root through DeleteEntry and keeps the root directory
    ''' itself.
    ''' </summary>
    Private Shared Sub EraseDriveContents(rootPath As String, token As CancellationToken)
        For Each entry In Directory.EnumerateFileSystemEntries(rootPath)
            token.ThrowIfCancellationRequested()

            ' Keep the drive's System Volume Information entry in place. It is a
            ' Windows-managed directory and is not a source file from the user.
            If System.IO.Path.GetFileName(entry.TrimEnd(System.IO.Path.DirectorySeparatorChar)).
                Equals("System Volume Information", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            DeleteEntry(entry, token)
        Next
    End Sub

    ''' <summary>
    ''' Deletes one file or directory tree. A plain recursive delete is tried first. If it is
    ''' refused with UnauthorizedAccessException, the children are removed one by one through this
    ''' same method, which clears read-only flags on files. The directory's own attributes are then
    ''' reset to plain Directory before it is deleted.
    ''' </summary>
    Private Shared Sub DeleteEntry(entryPath As String, token As CancellationToken)
        token.ThrowIfCancellationRequested()

        ' The attributes decide whether the entry is a directory, a link or a read-only file.
        Dim attributes = File.GetAttributes(entryPath)

        If (attributes And FileAttributes.Directory) <> 0 Then
            ' Never traverse directory symbolic links/junctions. Removing the link
            ' itself keeps the erase operation inside the selected drive.
            If (attributes And FileAttributes.ReparsePoint) <> 0 Then
                Directory.Delete(entryPath, recursive:=False)
                Return
            End If

            Try
                Directory.Delete(entryPath, recursive:=True)
                Return
            Catch ex As UnauthorizedAccessException
                ' Some copied directories can retain a read-only or system attribute.
                ' Delete the children one by one and clear the directory's attributes.
            End Try

            For Each child In Directory.EnumerateFileSystemEntries(entryPath)
                DeleteEntry(child, token)
            Next

            ' Setting only the Directory flag clears read-only, hidden and system together so the
            ' final non-recursive delete can succeed.
            File.SetAttributes(entryPath, FileAttributes.Directory)
            Directory.Delete(entryPath, recursive:=False)
        Else
            ' Read-only is cleared with every other attribute kept, because File.Delete refuses
            ' read-only files.
            If (attributes And FileAttributes.ReadOnly) <> 0 Then
                File.SetAttributes(entryPath, attributes And Not FileAttributes.ReadOnly)
            End If

            File.Delete(entryPath)
        End If
    End Sub

    ''' <summary>
    ''' Runs the system's format.com with redirected streams and no window, passing the drive, /FS,
    ''' /X (dismount first), /V with the label, and /Q for quick format. A non-zero exit code
    ''' becomes an IOException carrying the tool's output, or a generic message when it printed
    ''' nothing. No token is taken, so a started format runs to completion.
    ''' </summary>
    Private Shared Async Function FormatDriveAsync(rootPath As String,
                                                   fileSystem As String,
                                                   driveLabel As String,
                                                   quickFormat As Boolean) As Task
        Dim formatProgram = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "format.com")
        ' format is given "E:" rather than "E:\".
        Dim driveName = rootPath.TrimEnd(System.IO.Path.DirectorySeparatorChar)

        Dim startInfo As New ProcessStartInfo With {
            .FileName = formatProgram,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }

        ' ArgumentList passes each argument separately, so a label with spaces stays part of one
        ' /V: argument.
        startInfo.ArgumentList.Add(driveName)
        startInfo.ArgumentList.Add($"/FS:{fileSystem}")
        startInfo.ArgumentList.Add("/X")
        startInfo.ArgumentList.Add("/V:" & driveLabel)
        If quickFormat Then startInfo.ArgumentList.Add("/Q")

        Using process As New Process() With {
            .StartInfo = startInfo
        }
            If Not process.Start() Then
                Throw New IOException("Windows could not start the format command.")
            End If

            ' Both reads start before anything is written to standard input and before waiting for
            ' exit, so a full pipe cannot stall format while this method waits.
            Dim outputTask = process.StandardOutput.ReadToEndAsync()
            Dim errorTask = process.StandardError.ReadToEndAsync()

            Try
                ' Windows asks for confirmation even when the user has already agreed
                ' in the confirmation dialog shown by this application.
                Await process.StandardInput.WriteLineAsync("Y")
            Catch ex As IOException
                ' If Windows refuses elevation or the command exits immediately,
                ' the standard-input stream may already be closed.
            Finally
                ' Closing input signals that no further answers will come.
                process.StandardInput.Close()
            End Try

            Await process.WaitForExitAsync()

            Dim outputText = Await outputTask
            Dim errorText = Await errorTask

            If process.ExitCode <> 0 Then
                Dim message = String.Join(Environment.NewLine, {outputText.Trim(), errorText.Trim()}.
                    Where(Function(value) Not String.IsNullOrWhiteSpace(value)))
                If String.IsNullOrWhiteSpace(message) Then
                    message = $"Windows format exited with code {process.ExitCode}."
                End If
                Throw New IOException(message)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Copies one file through a 1 MiB buffer into a uniquely named ".partial" file next to the
    ''' target and only then moves it to the target name. In-file progress is reported on top of
    ''' driveBaseUnits; e.g. a base of 3,000,000 with 2,097,152 bytes copied reports 5,097,152 of
    ''' driveTotalUnits. Awaits here use ConfigureAwait(False), so reports go through driveProgress
    ''' to reach the UI thread.
    ''' </summary>
    Private Shared Async Function CopyFileAsync(sourceFile As PlannedFile,
                                                target As String,
                                                overwrite As Boolean,
                                                weight As Long,
                                                drive As UsbDriveItem,
                                                driveBaseUnits As Long,
                                                driveTotalUnits As Long,
                                                driveProgress As IProgress(Of DriveCopyProgressUpdate),
                                                token As CancellationToken) As Task
        Dim copiedBytes As Long = 0
        Dim progressWatch = Stopwatch.StartNew()
        ' An upper bound of 1048575 gives 1,048,576 bytes, and that length is also used as both
        ' streams' buffer size.
        Dim buffer(1048575) As Byte
        ' The random suffix and FileMode.CreateNew keep parallel or repeated runs from sharing a
        ' temporary file.
        Dim temporaryTarget = target & "." & Guid.NewGuid().ToString("N") & ".partial"

        Try
            Using source As New FileStream(sourceFile.SourcePath, FileMode.Open, FileAccess.Read, FileShare.Read, buffer.Length, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                Using destination As New FileStream(temporaryTarget, FileMode.CreateNew, FileAccess.Write, FileShare.None, buffer.Length, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                    Dim read As Integer

                    Do
                        token.ThrowIfCancellationRequested()
                        read = Await source.ReadAsync(buffer.AsMemory(0, buffer.Length), token).ConfigureAwait(False)
                        If read = 0 Then Exit Do

                        Await destination.WriteAsync(buffer.AsMemory(0, read), token).ConfigureAwait(False)
                        copiedBytes += read

                        ' Throttle per-file progress so a very fast USB 3.0 copy cannot
                        ' saturate the Dispatcher with thousands of progress messages.
                        If progressWatch.ElapsedMilliseconds < 400 Then Continue Do
                        driveProgress.Report(New DriveCopyProgressUpdate(drive,
                                                                       driveBaseUnits + Math.Min(copiedBytes, weight),
                                                                       driveTotalUnits))
                        progressWatch.Restart()
                    Loop

                    ' Flushed before the streams close and the move, so a write failure surfaces
                    ' as an error for this file.
                    Await destination.FlushAsync(token).ConfigureAwait(False)
                End Using
            End Using

            ' Cancellation after the last write still stops before the move, so no final file is
            ' created.
            token.ThrowIfCancellationRequested()
            ' With overwrite False this throws IOException if the target exists, which the caller
            ' treats as a skip.
            File.Move(temporaryTarget, target, overwrite)
        Finally
            Try
                ' Removes a leftover temporary file after a failure or cancellation; cleanup
                ' errors are ignored so they cannot replace the original exception.
                If File.Exists(temporaryTarget) Then File.Delete(temporaryTarget)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Merge copies alongside existing content, EmptyOnly skips drives that already hold entries,
    ''' EraseContents deletes existing entries first, and Format reformats the drive before copying.
    ''' </summary>
    Private Enum DestinationMode
        Merge
        EmptyOnly
        EraseContents
        Format
    End Enum

    ''' <summary>
    ''' FullPath is already normalized by AddSource, and DisplayName is the text the sources list
    ''' shows.
    ''' </summary>
    Private NotInheritable Class SourceItem
        Public ReadOnly Property FullPath As String
        Public ReadOnly Property DisplayName As String

        Public Sub New(fullPath As String, displayName As String)
            Me.FullPath = fullPath
            Me.DisplayName = displayName
        End Sub
    End Class

    ''' <summary>
    ''' Bindable row for one removable drive. Each setter raises PropertyChanged only when the value
    ''' actually changes. The status members are written by the copy tasks and reset when CanSelect
    ''' changes.
    ''' </summary>
    Private NotInheritable Class UsbDriveItem
        Implements INotifyPropertyChanged

        Private _isSelected As Boolean
        Private _progressPercent As Double
        Private _isIndeterminate As Boolean
        Private _progressText As String = "Ready"

        ''' <summary>
        ''' Newline-separated errors for the current run; blank means no error.
        ''' </summary>
        Private _errorDescription As String = ""

        ''' <summary>
        ''' Used to prevent high-rate progress updates from starving the UI thread.
        ''' </summary>
        Public Property LastProgressUpdateMilliseconds As Long

        ''' <summary>
        ''' The root as DriveInfo.Name gives it, e.g. "E:\"; it is compared with source path roots
        ''' and combined with relative targets.
        ''' </summary>
        Public ReadOnly Property RootPath As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property FreeSpaceText As String
        ''' <summary>
        ''' Derived from the error text, so AddError and ClearError raise its change together with
        ''' ErrorDescription.
        ''' </summary>
        Public ReadOnly Property HasError As Boolean
            Get
                Return (Not String.IsNullOrWhiteSpace(_errorDescription))
            End Get
        End Property
        Public Property IsSuccessful As Boolean
            Set(value As Boolean)
                If _isSuccessful = value Then Return
                _isSuccessful = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSuccessful)))
            End Set
            Get
                Return _isSuccessful
            End Get
        End Property

        Public ReadOnly Property ErrorDescription As String
            Get
                Return _errorDescription
            End Get
        End Property
        ''' <summary>
        ''' Appends on a new line so several file errors collect in one description.
        ''' </summary>
        Public Sub AddError(description As String)
            If String.IsNullOrWhiteSpace(_errorDescription) Then
                _errorDescription = description
            Else
                _errorDescription += Environment.NewLine & description
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ErrorDescription)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(HasError)))
        End Sub
        ''' <summary>
        ''' Raises notifications only when there was text to clear.
        ''' </summary>
        Public Sub ClearError()
            If Not String.IsNullOrEmpty(_errorDescription) Then
                _errorDescription = ""
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ErrorDescription)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(HasError)))
            End If
        End Sub

        Public Property ProgressPercent As Double
            Set(value As Double)
                ' Changes under 0.01 points are dropped to avoid needless binding updates.
                If Math.Abs(_progressPercent - value) < 0.01 Then Return
                _progressPercent = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ProgressPercent)))
            End Set
            Get
                Return _progressPercent
            End Get
        End Property

        Private _isSuccessful As Boolean

        Public Property IsIndeterminate As Boolean
            Set(value As Boolean)
                If _isIndeterminate = value Then Return
                _isIndeterminate = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsIndeterminate)))
            End Set
            Get
                Return _isIndeterminate
            End Get
        End Property
        Public Property ProgressText As String
            Set(value As String)
                If _progressText = value Then Return
                _progressText = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ProgressText)))
            End Set
            Get
                Return _progressText
            End Get
        End Property

        Public Property IsSelected As Boolean
            Set(value As Boolean)
                ' Selecting a drive that cannot be selected is ignored; deselecting is always
                ' allowed.
                If value AndAlso Not _canSelect Then Return
                If _isSelected = value Then Return

                _isSelected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
            End Set
            Get
                Return _isSelected
            End Get
        End Property

        ''' <summary>
        ''' Starts True, and UpdateDriveSourceEligibility turns it off for drives that hold a
        ''' source.
        ''' </summary>
        Private _canSelect As Boolean = True

        ''' <summary>
        ''' A change resets the drive's status and error, deselects the drive when it becomes
        ''' unselectable, and sets an explanatory status text.
        ''' </summary>
        Public Property CanSelect As Boolean
            Set(value As Boolean)
                If _canSelect = value Then Return
                _canSelect = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CanSelect)))
                IsSuccessful = False
                ProgressPercent = 0
                ClearError()
                If Not value Then IsSelected = False
                ProgressText = If(value, "Ready", "Source drive — not available as a destination")
            End Set
            Get
                Return _canSelect
            End Get
        End Property

        Public Sub New(rootPath As String, displayName As String, freeSpaceText As String)
            Me.RootPath = rootPath
            Me.DisplayName = displayName
            Me.FreeSpaceText = freeSpaceText
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

    ''' <summary>
    ''' Directories holds relative folder paths to create on each drive and Files holds the copy
    ''' jobs; both are filled by BuildCopyPlan.
    ''' </summary>
    Private NotInheritable Class CopyPlan
        Public ReadOnly Directories As New List(Of String)()
        Public ReadOnly Files As New List(Of PlannedFile)()
    End Class

    ''' <summary>
    ''' RelativeTarget is the path under a drive root; Length is the size read at planning time and
    ''' sets the file's progress weight.
    ''' </summary>
    Private NotInheritable Class PlannedFile
        Public ReadOnly Property SourcePath As String
        Public ReadOnly Property RelativeTarget As String
        Public ReadOnly Property Length As Long

        Public Sub New(sourcePath As String, relativeTarget As String, length As Long)
            Me.SourcePath = sourcePath
            Me.RelativeTarget = relativeTarget
            Me.Length = length
        End Sub
    End Class

    ''' <summary>
    ''' One instance is shared by all drive tasks of a run, and Errors holds messages prefixed with
    ''' the drive name.
    ''' </summary>
    Private NotInheritable Class CopyResult
        Public Property CopiedFiles As Integer
        Public Property SkippedFiles As Integer
        Public Property SkippedDrives As Integer
        Public Property WasCancelled As Boolean
        Public ReadOnly Errors As New List(Of String)()
    End Class

    ''' <summary>
    ''' Per-drive progress sent from CopyFileAsync through a Progress object to UpdateDriveProgress.
    ''' </summary>
    Private NotInheritable Class DriveCopyProgressUpdate
        Public ReadOnly Property Drive As UsbDriveItem
        Public ReadOnly Property CompletedUnits As Long
        Public ReadOnly Property TotalUnits As Long

        Public Sub New(drive As UsbDriveItem, completedUnits As Long, totalUnits As Long)
            Me.Drive = drive
            Me.CompletedUnits = completedUnits
            Me.TotalUnits = totalUnits
        End Sub
    End Class

    ''' <summary>
    ''' Overall progress as a percent, plus the status and detail texts shown by UpdateCopyProgress.
    ''' </summary>
    Private NotInheritable Class CopyProgressUpdate
        Public ReadOnly Property Percent As Double
        Public ReadOnly Property Status As String
        Public ReadOnly Property Detail As String

        Public Sub New(percent As Double, status As String, detail As String)
            Me.Percent = percent
            Me.Status = status
            Me.Detail = detail
        End Sub
    End Class
#End Region

End Class
