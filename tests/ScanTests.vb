Imports System.Drawing.Imaging

''' <summary>
''' The drive holds four kept and five deleted pictures, and each listed item is checked against the
''' image through carved(), which reads as many bytes as the size column gives from the position in
''' the item's name.
''' </summary>
Public Class ScanTests
    'Each picture put on the drive, kept or deleted, is listed once with its type, and its carved bytes equal it.
    <Fact>
    Public Sub DeepScanCarvesEveryPicture()
        Dim files As New Dictionary(Of String, Byte()) From {
            {"a.jpg", picture(ImageFormat.Jpeg, 300, 200)}, {"b.png", picture(ImageFormat.Png, 90, 60)},
            {"c.gif", picture(ImageFormat.Gif, 64, 64)}, {"d.bmp", picture(ImageFormat.Bmp, 100, 80)},
            {"e.jpg", picture(ImageFormat.Jpeg, 640, 480)}, {"f.png", picture(ImageFormat.Png, 200, 150)},
            {"g.bmp", picture(ImageFormat.Bmp, 400, 300)}, {"h.gif", picture(ImageFormat.Gif, 80, 80)},
            {"i.bmp", picture(ImageFormat.Bmp, 8, 4)}}
        Dim image = makeDrive(files, "a.jpg b.png c.gif d.bmp --deleted e.jpg f.png g.bmp h.gif i.bmp")
        Using form As New Form1()
            runScan(form)
            Dim found = form.lstFiles.Items.Cast(Of ListViewItem)().ToList()
            ' Together with Single below, equal counts mean each item matches exactly one file:
            ' none is missed, split or listed twice.
            Assert.Equal(files.Count, found.Count)
            For Each f In files
                Dim original = f.Value
                Dim match = found.Single(Function(i) carved(image, i).SequenceEqual(original))
                ' The type column is the upper-cased extension, so "a.jpg" must be listed as
                ' "JPG".
                Assert.Equal(Path.GetExtension(f.Key).Substring(1).ToUpper(), match.SubItems(1).Text)
            Next
        End Using
    End Sub
End Class

Public Class PauseTests
    'Pausing a scan again and again and resuming it each time ends with the same list as one scan without a pause.
    <Fact>
    Public Sub PausedAndResumedScanFindsTheSame()
        ' The pictures lie far apart on a 64 MiB drive, one starting 1024 bytes before the 40 MiB
        ' mark, so the scan runs long enough to pause and crosses many 1 MiB buffers.
        Dim files As New Dictionary(Of Integer, Byte()) From {
            {4096, picture(ImageFormat.Jpeg, 900, 700)}, {20 * 1048576, picture(ImageFormat.Png, 300, 200)},
            {40 * 1048576 - 1024, picture(ImageFormat.Jpeg, 200, 100)}, {60 * 1048576, picture(ImageFormat.Gif, 50, 50)}}
        writeDrive(64 * 1048576, files)
        Dim whole As String()
        Using form As New Form1()
            ' An uninterrupted scan gives the list that the paused one must match.
            runScan(form)
            whole = listed(form)
        End Using
        Assert.Equal(files.Count, whole.Length)
        Using form As New Form1()
            Dim pauses = 0
            Do
                ' Each call clicks Scan to resume on the same form, then cancels after 30 ms; the
                ' form keeps its state between calls.
                runScan(form, pauseAfter:=30)
                ' The button reads Scan only once the scan has ended rather than paused.
                If form.btnNext.Text = Global.xPhoto.My.Resources.btnScan Then Exit Do
                pauses += 1
            Loop
            ' At least two pauses, so resuming after a pause is tried more than once.
            Assert.True(pauses >= 2)
            Assert.Equal(whole, listed(form))
        End Using
    End Sub

    'A drive that another program holds is reported as in use, and the scan ends without a list.
    <Fact>
    Public Sub DriveInUseIsReported()
        Dim image = writeDrive(1048576, New Dictionary(Of Integer, Byte()) From {{0, picture(ImageFormat.Png, 20, 20)}})
        ' flock holds an exclusive lock on E.img for 30 seconds while the scan tries to open drive
        ' E:.
        Dim holder = Process.Start(New ProcessStartInfo("flock", "-x """ & image & """ sleep 30") With {.UseShellExecute = False})
        ' Gives flock time to take the lock before the scan starts.
        Threading.Thread.Sleep(300)
        Dim messages As New List(Of String)
        Try
            Using form As New Form1()
                runScan(form, messages:=messages)
                ' runScan closes each message box and keeps its text; exactly one must appear, the
                ' in-use message naming E:.
                Assert.Equal({String.Format(Global.xPhoto.My.Resources.msgDriveOccupied, "E:")}, messages)
                Assert.Equal(0, form.lstFiles.Items.Count)
                Assert.Equal(Global.xPhoto.My.Resources.msgScanFailed, form.recStatusDescr.Text)
            End Using
        Finally
            ' Releases the lock even when an assertion fails.
            holder.Kill()
        End Try
    End Sub
End Class

Public Class RecoverTests
    'Select all, uncheck one, Recover into an empty folder: the checked files are written equal to the originals, the other is not.
    <Fact>
    Public Sub RecoversTheCheckedFiles()
        Dim files As New Dictionary(Of String, Byte()) From {
            {"a.jpg", picture(ImageFormat.Jpeg, 120, 90)}, {"b.bmp", picture(ImageFormat.Bmp, 50, 40)},
            {"c.png", picture(ImageFormat.Png, 70, 70)}, {"d.gif", picture(ImageFormat.Gif, 40, 30)}}
        makeDrive(files, "a.jpg b.bmp --deleted c.png d.gif")
        Dim target = Path.Combine(folder, "recovered")
        Directory.CreateDirectory(target)
        Using form As New Form1()
            runScan(form)
            ' Checks every listed item, and then the second one is unchecked, leaving three of the
            ' four.
            form.cbSelAll.Checked = True
            Dim unchecked = form.lstFiles.Items(1)
            unchecked.Checked = False
            ' Preset, so the folder dialog answers with the empty target folder.
            form.targetFolderDialog.SelectedPath = target
            Dim answer = Threading.Tasks.Task.Run(
                Sub()
                    'answers OK until the folder dialog has shown and closed
                    Dim seen = False
                    Do
                        ' Any open form other than the main one is taken to be the folder dialog
                        ' or a message box.
                        Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                        If dialog Is Nothing AndAlso seen Then Exit Do
                        ' DialogResult is set through Invoke so that the change runs on the UI
                        ' thread that owns the dialog.
                        If dialog IsNot Nothing AndAlso dialog.Visible Then seen = True : dialog.Invoke(New Action(Sub() dialog.DialogResult = DialogResult.OK))
                        Threading.Thread.Sleep(50)
                    Loop
                End Sub)
            form.btnRecover.PerformClick()
            ' Pumps messages so the modal dialog and the worker can finish; it waits for both the
            ' worker and the answering task.
            Do While form.bwRecover.IsBusy OrElse Not answer.IsCompleted
                Application.DoEvents()
            Loop
            Application.DoEvents()
            Dim written = Directory.GetFiles(target).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
            ' Each written file is named as its item is listed, so the names must equal the
            ' checked items' texts.
            Assert.Equal(form.lstFiles.CheckedItems.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(n) n).ToArray(), written)
            Assert.Equal(3, written.Length)
            Assert.DoesNotContain(unchecked.Text, written)
            For Each name In written
                Dim data = File.ReadAllBytes(Path.Combine(target, name))
                ' Each file's bytes must equal one of the originals.
                Assert.Contains(files.Values, Function(original) original.SequenceEqual(data))
            Next
            ' The status line reports the count of recovered files, here 3.
            Assert.Equal(String.Format(Global.xPhoto.My.Resources.msgRecovered, 3), form.recStatusDescr.Text)
        End Using
    End Sub
End Class
