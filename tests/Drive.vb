'Drives for the tests: images made by stubs/make-drive.sh (or written byte by byte) and served by stubs/libkernel32.so,
'and a scan run through the window as a user runs it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Drive
    Public ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "xphoto-tests-" & Process.GetCurrentProcess().Id)

    'Makes drive E: from files named by make-drive.sh's arguments (written under folder first) and returns its image's path.
    Function makeDrive(ByVal files As Dictionary(Of String, Byte()), ByVal args As String, Optional ByVal options As String = "") As String
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("KERNEL32_DRIVES", folder)
        For Each f In files
            File.WriteAllBytes(Path.Combine(folder, f.Key), f.Value)
        Next
        Dim script As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/make-drive.sh"))
        Dim p = Process.Start(New ProcessStartInfo("bash", """" & script & """ " & options & " E.img " & args) With {.WorkingDirectory = folder, .UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        Return Path.Combine(folder, "E.img")
    End Function

    'Writes drive E: as a raw image: each file at its position, zeros elsewhere.
    Function writeDrive(ByVal size As Integer, ByVal files As Dictionary(Of Integer, Byte())) As String
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("KERNEL32_DRIVES", folder)
        Dim image(size - 1) As Byte
        For Each f In files
            f.Value.CopyTo(image, f.Key)
        Next
        File.Delete(Path.Combine(folder, "E.img")) 'a new file: earlier scans may still hold the old one open
        File.WriteAllBytes(Path.Combine(folder, "E.img"), image)
        Return Path.Combine(folder, "E.img")
    End Function

    'A picture of the given format, drawn with System.Drawing.
    Function picture(ByVal format As System.Drawing.Imaging.ImageFormat, ByVal width As Integer, ByVal height As Integer) As Byte()
        Using bmp As New System.Drawing.Bitmap(width, height)
            For x As Integer = 0 To width - 1
                For y As Integer = 0 To height - 1
                    bmp.SetPixel(x, y, System.Drawing.Color.FromArgb((x * 7 + y * y) Mod 256, (x * y) Mod 256, (x * x + y * 3) Mod 256))
                Next
            Next
            Using ms As New MemoryStream()
                bmp.Save(ms, format)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    'Opens the window, selects drive E: and clicks Scan (again, to resume); a cancel after pauseAfter ms pauses the scan.
    'Returns when the scan has ended or paused, and the window lists the found files.
    'A message box the scan shows is closed, and its text kept in messages.
    Sub runScan(ByVal form As Form1, Optional ByVal pauseAfter As Integer = -1, Optional ByVal messages As List(Of String) = Nothing)
        If Not form.Visible Then form.Show()
        form.ListView1.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = "E:").Selected = True
        form.btnNext.PerformClick()
        Dim started = Stopwatch.StartNew()
        Do While form.bwThread.IsBusy OrElse form.btnNext.Text = Global.xPhoto.My.Resources.btnPause
            Application.DoEvents()
            If pauseAfter >= 0 AndAlso started.ElapsedMilliseconds > pauseAfter AndAlso form.bwThread.IsBusy AndAlso Not form.bwThread.CancellationPending Then form.btnNext.PerformClick()
            For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                Dim text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                If messages IsNot Nothing Then messages.Add(text?.GetValue(box))
                box.Invoke(New Action(AddressOf box.Close))
            Next
            Threading.Thread.Sleep(1)
        Loop
    End Sub

    'Strings (as ASCII) and byte arrays, one after the other.
    Function bytes(ByVal ParamArray parts() As Object) As Byte()
        Dim all As New List(Of Byte)
        For Each part In parts
            If TypeOf part Is String Then all.AddRange(Text.Encoding.ASCII.GetBytes(CStr(part))) Else all.AddRange(part)
        Next
        Return all.ToArray()
    End Function

    'The found files as the window lists them: name, type and size.
    Function listed(ByVal form As Form1) As String()
        Return form.lstFiles.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & " " & i.SubItems(1).Text & " " & i.SubItems(2).Text).OrderBy(Function(s) s).ToArray()
    End Function

    'The bytes of a found file, read from the image at its position (its name is f<position>.<extension>).
    Function carved(ByVal image As String, ByVal item As ListViewItem) As Byte()
        Dim pos As Long = CLng(item.Text.Substring(1, item.Text.IndexOf("."c) - 1))
        Return File.ReadAllBytes(image).Skip(pos).Take(CInt(item.SubItems(2).Text)).ToArray()
    End Function
End Module
