' Runs the copy workflow behind the start button: it validates the selection, asks for
' confirmation, builds a copy plan on a worker thread, checks capacity for the destructive modes,
' then hands the plan to CopyToDrivesAsync. CopyToDrivesAsync starts one task per selected drive,
' limited by a semaphore. Each task may check for emptiness, format or erase the drive, then
' creates the planned folders and copies each file. Per-drive percentages go onto each
' UsbDriveItem through UpdateDriveProgress, while overall progress goes through ReportProgress
' into the window's status controls. The shared window fields _copyCancellation, _isFormatting and
' _activeFormatCount mark a run as active and are reset in the start handler's Finally block.
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows

Partial Public Class MainWindow
    ''' <summary>
    ''' Drives the whole operation. An early Return before the CancellationTokenSource is created
    ''' leaves the window untouched. Later exits, including Exit Sub, pass through the Finally block
    ''' that restores the idle UI.
    ''' </summary>
    Private Async Sub StartButton_Click(sender As Object, e As RoutedEventArgs)
        ' These guards repeat the conditions UpdateActionAvailability uses to enable the button,
        ' so nothing happens without a source or a selected drive.
        If _sources.Count = 0 Then Return

        Dim selectedDrives = _drives.Where(Function(drive) drive.IsSelected).ToList()
        If selectedDrives.Count = 0 Then Return

        Dim selectedMode = GetDestinationMode()
        Dim driveLabel = DriveLabelTextBox.Text.Trim()
        ' The label is only used when formatting, so it is only checked then, against the invalid
        ' file-name characters; a blank label passes and is shown as (no label) in the
        ' confirmation.
        If selectedMode = DestinationMode.Format AndAlso driveLabel.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show("The drive label contains characters that Windows does not allow.",
                            "Invalid drive label",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Return
        End If

        ' Erasing or formatting the drive that holds a source would destroy the data being copied.
        ' Any source whose path root equals a selected drive's root stops the run, compared
        ' case-insensitively (e.g. E:\Photos against E:\). UpdateDriveSourceEligibility normally
        ' prevents such a selection, and this check repeats it at start.
        If selectedMode = DestinationMode.EraseContents OrElse
           selectedMode = DestinationMode.Format Then
            If _sources.Any(Function(source) selectedDrives.Any(Function(drive) String.Equals(System.IO.Path.GetPathRoot(source.FullPath), drive.RootPath, StringComparison.OrdinalIgnoreCase))) Then
                MessageBox.Show("A source is on a selected drive that would be erased or formatted. Move the source elsewhere or unselect that drive before continuing.",
                                "Source is on a destination drive",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
                Return
            End If
        End If

        Dim confirmationMessage As String
        Dim confirmationTitle As String
        Dim confirmationIcon As MessageBoxImage
        ' Each mode gets its own confirmation text; the two destructive modes list every selected
        ' drive by display name and use a warning icon.
        If selectedMode = DestinationMode.EraseContents Then
            confirmationMessage = "WARNING: This will permanently delete existing files and folders from these drives before copying:" & Environment.NewLine &
                                  String.Join(Environment.NewLine, selectedDrives.Select(Function(drive) "• " & drive.DisplayName)) & Environment.NewLine &
                                  Environment.NewLine &
                                  "This action cannot be undone. Continue?"
            confirmationTitle = "Confirm permanent deletion"
            confirmationIcon = MessageBoxImage.Warning
        ElseIf selectedMode = DestinationMode.Format Then
            ' An indeterminate checkbox counts as quick format, matching the value later passed to
            ' CopyToDrivesAsync.
            Dim formatKind = If(QuickFormatCheckBox.IsChecked.GetValueOrDefault(True), "quick", "full")
            Dim labelText = If(String.IsNullOrWhiteSpace(driveLabel), "(no label)", driveLabel)
            confirmationMessage = "WARNING: This will " & formatKind &
                                  $" format these drives as {GetSelectedFileSystem()} with label {labelText}, permanently removing their existing files and folders:" & Environment.NewLine &
                                  String.Join(Environment.NewLine, selectedDrives.Select(Function(drive) "• " & drive.DisplayName)) & Environment.NewLine &
                                  Environment.NewLine &
                                  "This action cannot be undone. Continue?"
            confirmationTitle = "Confirm drive formatting"
            confirmationIcon = MessageBoxImage.Warning
        ElseIf selectedMode = DestinationMode.EmptyOnly Then
            confirmationMessage = $"Copy {_sources.Count} source item(s) only to empty drives among the {selectedDrives.Count} selected? Non-empty drives will be skipped. Continue?"
            confirmationTitle = "Confirm copy to empty drives"
            confirmationIcon = MessageBoxImage.Question
        Else
            ' Merge, the remaining mode, copies into each drive's root alongside what is already
            ' there.
            confirmationMessage = $"Copy {_sources.Count} source item(s) to {selectedDrives.Count} drive(s)?" & Environment.NewLine &
                                  Environment.NewLine &
                                  "Folders will be created in the root of each drive. Do you want to continue?"
            confirmationTitle = "Confirm copy"
            confirmationIcon = MessageBoxImage.Question
        End If

        ' Any answer other than Yes, including closing the dialog, returns before any state
        ' changes.
        If MessageBox.Show(confirmationMessage,
                           confirmationTitle,
                           MessageBoxButton.YesNo,
                           confirmationIcon) <> MessageBoxResult.Yes Then
            Return
        End If

        ' A non-Nothing _copyCancellation marks the run as active: UpdateActionAvailability and
        ' DestinationMode_Checked test it, and CancelButton_Click cancels it.
        _copyCancellation = New CancellationTokenSource()
        SetBusy(True)
        CopyProgressBar.Value = 0
        ProgressDetailText.Text = "Preparing the file list…"
        StatusText.Text = "Preparing copy."

        Try
            Dim token = _copyCancellation.Token
            ' The source list is copied so the worker thread enumerates a snapshot rather than the
            ' observable collection bound to the UI.
            Dim sources = _sources.ToList()
            ' Building the plan walks whole folder trees, so it runs on the thread pool. A source
            ' that has vanished throws FileNotFoundException there, which the general Catch below
            ' reports.
            Dim plan = Await Task.Run(Function() BuildCopyPlan(sources, _copyCancellation.Token), token)
            ' With nothing to copy the run ends here; Exit Sub still passes through Finally.
            If plan.Files.Count = 0 AndAlso plan.Directories.Count = 0 Then
                StatusText.Text = "The selected sources contain no files to copy."
                ProgressDetailText.Text = ""
                Exit Sub
            End If

            ' Capacity and file-size checks run before any drive is touched, which is why their
            ' messages can say nothing has been erased.
            If selectedMode = DestinationMode.EraseContents OrElse
               selectedMode = DestinationMode.Format Then
                ' This is compared with total size rather than free space because the drive is
                ' emptied first. Example: 20 GB of files against a drive with 16 GB total capacity
                ' fails even if that drive is currently empty.
                Dim requiredCapacity = plan.Files.Sum(Function(file) file.Length)
                ' 4294967295 is 2^32 − 1 bytes, the largest file FAT32 can hold, so one larger
                ' file rejects the FAT32 choice.
                If selectedMode = DestinationMode.Format AndAlso
                   GetSelectedFileSystem().Equals("FAT32", StringComparison.OrdinalIgnoreCase) AndAlso
                   plan.Files.Any(Function(file) file.Length > 4294967295L) Then
                    Throw New IOException("FAT32 cannot store an individual file larger than 4 GB. Choose exFAT or NTFS. No drive contents have been erased.")
                End If
                ' Each selected drive must still be ready and large enough; one missing or
                ' too-small drive aborts the whole run before any drive is changed.
                For Each drive In selectedDrives
                    Dim destination As New DriveInfo(drive.RootPath)
                    If Not destination.IsReady Then
                        Throw New IOException($"{drive.DisplayName} is no longer available.")
                    End If
                    If requiredCapacity > destination.TotalSize Then
                        Throw New IOException($"The selected files are larger than the total capacity of {drive.DisplayName}. No drive contents have been erased.")
                    End If
                Next
            End If

            ' Overall progress is counted in bytes, multiplied by the number of drives. Each file
            ' weighs at least one unit so empty files still move the bar. Example: files of 0 and
            ' 10 bytes on 3 drives give (1 + 10) × 3 = 33 units.
            Dim totalUnits = plan.Files.Sum(Function(file) Math.Max(file.Length, 1L)) * selectedDrives.Count

            ' The Progress object is created on the UI thread, so its callback UpdateCopyProgress
            ' runs there whichever thread reports.
            Dim progress As New Progress(Of CopyProgressUpdate)(AddressOf UpdateCopyProgress)
            Dim result = Await CopyToDrivesAsync(plan,
                                                 selectedDrives,
                                                 selectedMode,
                                                 GetSelectedFileSystem(),
                                                 driveLabel,
                                                 QuickFormatCheckBox.IsChecked.GetValueOrDefault(True),
                                                 OverwriteCheckBox.IsChecked.GetValueOrDefault(False),
                                                 totalUnits,
                                                 GetMaxConcurrentDrives(),
                                                 progress,
                                                 _copyCancellation.Token)

            ' Builds an optional suffix such as " 2 file(s) skipped because they already exist."
            ' that is appended to each outcome message.
            Dim skippedMessage = If(result.SkippedFiles > 0, $" {result.SkippedFiles} file(s) skipped because they already exist.", "") & If(result.SkippedDrives > 0, $" {result.SkippedDrives} drive(s) skipped because they are not empty.", "")

            ' Cancellation is reported ahead of errors, and a cancelled run keeps its partial
            ' progress bar instead of jumping to 100.
            If result.WasCancelled Then
                StatusText.Text = $"Copy canceled. {result.CopiedFiles} file(s) copied.{skippedMessage}"
            ElseIf result.Errors.Count = 0 Then
                StatusText.Text = $"Complete: {result.CopiedFiles} file(s) copied to {selectedDrives.Count} drive(s).{skippedMessage}"
            Else
                StatusText.Text = $"Completed with {result.Errors.Count} error(s). {result.CopiedFiles} file(s) copied.{skippedMessage}"
                ' Only the first 12 errors are listed; with 15 errors the dialog shows 12 lines
                ' plus "… and 3 more error(s).".
                MessageBox.Show(String.Join(Environment.NewLine, result.Errors.Take(12)) & If(result.Errors.Count > 12, Environment.NewLine & $"… and {result.Errors.Count - 12} more error(s).", ""),
                                "Some files could not be copied",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
            End If

            If Not result.WasCancelled Then
                CopyProgressBar.Value = 100
                ProgressDetailText.Text = "Operation complete."
            End If

        Catch ex As OperationCanceledException
            ' Cancellation during plan building lands here; cancellation inside a drive task is
            ' caught in CopyToDrivesAsync and reported through result.WasCancelled instead.
            StatusText.Text = "Copy canceled."
            ProgressDetailText.Text = ""
        Catch ex As Exception
            ' The capacity, FAT32 and availability checks throw IOException deliberately, so their
            ' messages are shown here.
            StatusText.Text = "Could not start the copy operation."
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on every path once the token source exists. _copyCancellation must be Nothing
            ' before UpdateActionAvailability, which does nothing while it is set. SetBusy(False)
            ' enables controls broadly, then UpdateActionAvailability narrows them to what the
            ' current sources and selection allow.
            _isFormatting = False
            _copyCancellation.Dispose()
            _copyCancellation = Nothing
            SetBusy(False)
            UpdateActionAvailability()
        End Try
    End Sub

#Region "Copy"

    ''' <summary>
    ''' Copies the plan to every drive concurrently, at most maxConcurrentDrives at a time, and
    ''' gathers each drive's failures, skips and cancellation into the returned CopyResult rather
    ''' than throwing them. The awaits here do not use ConfigureAwait(False), so when started from
    ''' the UI thread the drive tasks resume on it, and the shared counters and UsbDriveItem
    ''' properties are updated there.
    ''' </summary>
    Private Async Function CopyToDrivesAsync(plan As CopyPlan,
                                             drives As List(Of UsbDriveItem),
                                             mode As DestinationMode,
                                             fileSystem As String,
                                             driveLabel As String,
                                             quickFormat As Boolean,
                                             overwrite As Boolean,
                                             totalUnits As Long,
                                             maxConcurrentDrives As Integer,
                                             progress As IProgress(Of CopyProgressUpdate),
                                             token As CancellationToken) As Task(Of CopyResult)
        Dim result As New CopyResult()
        ' These overall counters are shared by every drive task and feed ReportProgress;
        ' completedUnits moves toward totalUnits.
        Dim completedUnits As Long = 0
        ' Total file jobs across all drives, kept at least 1 for the "File X of N" detail text.
        Dim plannedFileCount = Math.Max(1, plan.Files.Count * drives.Count)
        Dim completedFiles As Integer = 0
        ' The plan's weight for one drive, using the same per-file rule as totalUnits; it is the
        ' 100% mark for each drive's own progress.
        Dim planUnits = plan.Files.Sum(Function(file) Math.Max(file.Length, 1L))
        ' Parallelism is clamped to between 1 and the drive count; e.g. 8 allowed with 3 drives
        ' gives 3 slots.
        Dim driveParallelism = Math.Max(1, Math.Min(maxConcurrentDrives, drives.Count))
        ' Created here on the UI thread so that reports from CopyFileAsync, whose awaits use
        ' ConfigureAwait(False), are marshalled back before they touch UsbDriveItem.
        Dim driveProgress As New Progress(Of DriveCopyProgressUpdate)(Sub(update)
                                                                          UpdateDriveProgress(update.Drive,
                                                                                              update.CompletedUnits,
                                                                                              update.TotalUnits,
                                                                                              "Copying")
                                                                      End Sub)
        ' Each drive task holds one slot from acquiring it until its Finally, so at most
        ' driveParallelism drives are erased, formatted or copied at once.
        Using concurrencySlots As New SemaphoreSlim(driveParallelism, driveParallelism)
            Dim copyDriveAsync As Func(Of UsbDriveItem, Task) =
                Async Function(drive As UsbDriveItem) As Task
                    ' Records whether a slot was taken so the Finally releases only what was
                    ' acquired. A task cancelled while still waiting marks its drive Canceled and
                    ' returns before reaching that Finally.
                    Dim hasStartedDrive = False

                    Try
                        Await concurrencySlots.WaitAsync(token)
                        hasStartedDrive = True
                    Catch ex As OperationCanceledException
                        drive.ProgressText = "Canceled"
                        result.WasCancelled = True
                        Return
                    End Try

                    Dim driveName = drive.DisplayName
                    Dim driveCompletedUnits As Long = 0
                    Dim driveErrors As Integer = 0

                    ' Clears any status left from an earlier run before this drive starts.
                    drive.ClearError()
                    drive.IsSuccessful = False
                    drive.ProgressPercent = 0
                    drive.ProgressText = "Copying"
                    drive.LastProgressUpdateMilliseconds = 0

                    Try
                        token.ThrowIfCancellationRequested()

                        ' The drive may have been removed since the start checks. This throws into
                        ' the drive-level Catch, which records the error and counts the drive's
                        ' whole share as done.
                        If Not New DriveInfo(drive.RootPath).IsReady Then
                            Throw New IOException("The drive is no longer available.")
                        End If

                        Dim startDrive = True
                        If mode = DestinationMode.EmptyOnly Then
                            ' Emptiness is checked off the UI thread and only in EmptyOnly mode;
                            ' the other modes start every drive.
                            startDrive = Await Task.Run(Function() IsDriveEmpty(drive.RootPath), token)
                        End If

                        If mode = DestinationMode.EmptyOnly AndAlso Not startDrive Then
                            result.SkippedDrives += 1
                            drive.ProgressText = "Skipped: not empty"
                            ' A skipped drive adds its full planUnits and file count so the
                            ' overall bar can still reach 100%; Math.Min keeps the counters within
                            ' their totals.
                            completedUnits = Math.Min(totalUnits, completedUnits + planUnits)
                            completedFiles = Math.Min(plannedFileCount, completedFiles + plan.Files.Count)
                            ReportProgress(progress, completedUnits, totalUnits, completedFiles, plannedFileCount, driveName, "", "Skipped: drive is not empty")
                            drive.ProgressPercent = 100
                            Return
                        End If

                        ' Formatting takes no token, so cancellation is only checked after
                        ' format.com finishes.
                        If mode = DestinationMode.Format Then
                            drive.ProgressText = If(quickFormat, "Quick formatting", "Formatting")
                            drive.IsIndeterminate = True
                            ' _activeFormatCount counts formats running in parallel, and
                            ' _isFormatting stays True until the last one ends. _isFormatting
                            ' keeps the window from closing and changes the cancel message.
                            _activeFormatCount += 1
                            _isFormatting = True
                            CopyProgressBar.IsIndeterminate = True

                            Try
                                Await FormatDriveAsync(drive.RootPath, fileSystem, driveLabel, quickFormat)
                            Finally
                                ' Restored in Finally so a failed format cannot leave the counter
                                ' raised or the bars indeterminate.
                                drive.IsIndeterminate = False
                                _activeFormatCount -= 1
                                _isFormatting = _activeFormatCount > 0
                                CopyProgressBar.IsIndeterminate = _isFormatting
                            End Try
                            token.ThrowIfCancellationRequested()
                        ElseIf mode = DestinationMode.EraseContents Then
                            drive.ProgressText = "Erasing drive contents"
                            ' Erasing runs on the thread pool and checks the token between
                            ' entries.
                            Await Task.Run(Sub() EraseDriveContents(drive.RootPath, token), token)
                        End If

                        ' Folders are created before any file so each file's parent exists, and
                        ' empty source folders are recreated too; Distinct drops case-insensitive
                        ' repeats.
                        If plan.Directories.Count > 0 Then
                            Await Task.Run(Sub()
                                               For Each directoryName In plan.Directories.Distinct(StringComparer.OrdinalIgnoreCase)
                                                   token.ThrowIfCancellationRequested()
                                                   Directory.CreateDirectory(System.IO.Path.Combine(drive.RootPath, directoryName))
                                               Next
                                           End Sub, token)
                        End If

                        ' Each file has its own Try, so a failure is recorded and the loop moves
                        ' on; only cancellation is rethrown to the drive-level handler.
                        For Each sourceFile In plan.Files
                            token.ThrowIfCancellationRequested()
                            Dim targetPath = System.IO.Path.Combine(drive.RootPath, sourceFile.RelativeTarget)
                            Dim fileWeight = Math.Max(sourceFile.Length, 1L)

                            Try
                                ' Without overwrite, an existing target is skipped but still
                                ' counted as done so the progress totals stay consistent.
                                If File.Exists(targetPath) AndAlso Not overwrite Then
                                    result.SkippedFiles += 1
                                    completedUnits += fileWeight
                                    driveCompletedUnits += fileWeight
                                    completedFiles = Math.Min(plannedFileCount, completedFiles + 1)
                                    UpdateDriveProgress(drive, driveCompletedUnits, planUnits, "Copying")
                                    ReportProgress(progress, completedUnits, totalUnits, completedFiles, plannedFileCount, driveName, sourceFile.RelativeTarget, "Skipped (already exists)")
                                    Continue For
                                End If

                                ' driveCompletedUnits is the base from which CopyFileAsync reports
                                ' in-file progress; the counters only advance once the file has
                                ' been moved into place.
                                Await CopyFileAsync(sourceFile, targetPath, overwrite, fileWeight, drive, driveCompletedUnits, planUnits, driveProgress, token)
                                completedUnits += fileWeight
                                driveCompletedUnits += fileWeight
                                completedFiles = Math.Min(plannedFileCount, completedFiles + 1)
                                UpdateDriveProgress(drive, driveCompletedUnits, planUnits, "Copying")
                                result.CopiedFiles += 1
                                ReportProgress(progress, completedUnits, totalUnits, completedFiles, plannedFileCount, driveName, sourceFile.RelativeTarget, "Copying")
                            Catch ex As OperationCanceledException
                                Throw
                            Catch ex As IOException When Not overwrite AndAlso File.Exists(targetPath)
                                result.SkippedFiles += 1
                                completedUnits += fileWeight
                                driveCompletedUnits += fileWeight
                                completedFiles = Math.Min(plannedFileCount, completedFiles + 1)
                                UpdateDriveProgress(drive, driveCompletedUnits, planUnits, "Copying")
                                ReportProgress(progress, completedUnits, totalUnits, completedFiles, plannedFileCount, driveName, sourceFile.RelativeTarget, "Skipped (already exists)")
                            Catch ex As Exception
                                Dim description = $"{sourceFile.RelativeTarget}: {ex.Message}"
                                drive.AddError(description)
                                result.Errors.Add($"{driveName} — {description}")
                                driveErrors += 1
                                completedUnits += fileWeight
                                driveCompletedUnits += fileWeight
                                completedFiles = Math.Min(plannedFileCount, completedFiles + 1)
                                UpdateDriveProgress(drive, driveCompletedUnits, planUnits, "Copying")
                                ReportProgress(progress, completedUnits, totalUnits, completedFiles, plannedFileCount, driveName, sourceFile.RelativeTarget, "Copy error")
                            End Try
                        Next

                        ' A drive ends as Complete only when none of its files failed;
                        ' IsSuccessful follows the same test.
                        drive.ProgressPercent = 100
                        drive.ProgressText = If(driveErrors = 0, "Complete", "Error")
                        drive.IsSuccessful = (driveErrors = 0)
                    Catch ex As OperationCanceledException
                        ' Cancellation anywhere in this drive's work marks it Canceled without
                        ' adding its remaining units, so the overall bar stays partial.
                        drive.ProgressText = "Canceled"
                        result.WasCancelled = True
                        Return
                    Catch ex As Exception
                        ' Drive-level failures, such as a vanished drive or a format or erase
                        ' error, add the drive's whole share. Math.Min stops units already counted
                        ' before the failure from pushing the total past totalUnits.
                        result.Errors.Add($"{driveName}: {ex.Message}")
                        drive.AddError(ex.Message)
                        drive.ProgressText = "Error"
                        completedUnits = Math.Min(totalUnits, completedUnits + planUnits)
                        completedFiles = Math.Min(plannedFileCount, completedFiles + plan.Files.Count)
                        ReportProgress(progress, completedUnits, totalUnits, completedFiles, plannedFileCount, driveName, "", "Drive unavailable")
                    Finally
                        ' Frees the slot so a waiting drive task can start.
                        If hasStartedDrive Then concurrencySlots.Release()
                    End Try
                End Function

            ' All drive tasks start at once and queue on the semaphore; WhenAll completes when
            ' every drive has finished, been skipped, failed or been cancelled.
            Await Task.WhenAll(drives.Select(Function(drive) copyDriveAsync(drive)).ToArray())
        End Using

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Updates one drive's row at most every 250 ms, though an update with completedUnits at or
    ''' above totalUnits skips the throttle. Rows already marked Complete or Error are left as they
    ''' are. Example: 50 of 200 units gives 25 and the text "Copying 25%".
    ''' </summary>
    Private Shared Sub UpdateDriveProgress(drive As UsbDriveItem,
                                           completedUnits As Long,
                                           totalUnits As Long,
                                           state As String)
        If drive.ProgressText = "Complete" OrElse drive.ProgressText = "Error" Then Return

        Dim now = Environment.TickCount64
        If completedUnits < totalUnits AndAlso now - drive.LastProgressUpdateMilliseconds < 250 Then Return

        drive.LastProgressUpdateMilliseconds = now
        ' A zero total shows 0%, and the percentage is capped at 100.
        drive.ProgressPercent = If(totalUnits <= 0, 0, Math.Min(100, completedUnits * 100.0 / totalUnits))
        drive.ProgressText = $"{state} {drive.ProgressPercent:0}%"
    End Sub

    ''' <summary>
    ''' Throttles overall updates to one per 250 ms through _lastUiProgressMilliseconds, which all
    ''' drive tasks share. An update at 100% is never dropped, so the final state reaches the UI.
    ''' </summary>
    Private Sub ReportProgress(progress As IProgress(Of CopyProgressUpdate),
                               completedUnits As Long,
                               totalUnits As Long,
                               currentJob As Integer,
                               jobCount As Integer,
                               driveName As String,
                               relativePath As String,
                               state As String)

        Dim now = Environment.TickCount64
        Dim percent = If(totalUnits <= 0, 0.0, Math.Min(100.0, completedUnits * 100.0 / totalUnits))
        If percent < 100 AndAlso now - _lastUiProgressMilliseconds < 250L Then Return
        _lastUiProgressMilliseconds = now

        ' The detail reads e.g. "File 3 of 10 · USB drive (E:) · Photos\a.jpg", or names only the
        ' drive when no file is given.
        Dim location = If(String.IsNullOrEmpty(relativePath), driveName, $"{driveName} · {relativePath}")
        progress.Report(New CopyProgressUpdate(percent,
                                               $"{state} — {driveName}",
                                               $"File {Math.Min(currentJob, jobCount)} of {jobCount} · {location}"))
    End Sub

#Region "Formatting"

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or the unit reaches TB; 1536 bytes gives "1.5
    ''' KB" and 0 gives "0 B".
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        Dim value = CDbl(bytes)
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim unitIndex = 0

        While value >= 1024 AndAlso unitIndex < units.Length - 1
            value /= 1024
            unitIndex += 1
        End While

        Return $"{value:0.#} {units(unitIndex)}"
    End Function

#End Region

End Class
