' Form1 as the program shows it, its buttons clicked, on volumes that the tests make in a folder of their own.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random folder under
    ''' the temp path for its images and note file, and Dispose deletes that folder with everything
    ''' in it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly form As New NTFSExplorerTester.Form1

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' The form is shown before any click so that it is in Application.OpenForms, where the
        ' timer in Click tells it apart from the message boxes.
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>An mkntfs volume whose root record also holds a named $DATA stream that ntfscp adds, so that the
    ''' record's $INDEX_ALLOCATION name lies across the first sector's end and reads right only with the fixups.</summary>
    Private Function NtfsVolume() As String
        Dim image As String = Path.Combine(folder, "c.img")
        ' The image starts as 16 MiB of zeros. -F lets mkntfs format a plain file instead of a
        ' device, and -Q skips zeroing the sectors.
        File.WriteAllBytes(image, New Byte(16 * 1024 * 1024 - 1) {})
        File.WriteAllText(Path.Combine(folder, "note"), "twenty bytes of text")
        Run("mkntfs", "-F -q -Q -L DEMO " & image)
        ' -i makes the 5 an MFT record number, which is the root directory, and -N puts the copied
        ' text into a stream named note, so record 5 gains "$DATA note".
        Run("ntfscp", "-q -i -N note " & image & " " & Path.Combine(folder, "note") & " 5")
        Return image
    End Function

    Private Sub Run(ByVal program As String, ByVal arguments As String)
        ' Standard error is read to the end before WaitForExit, so the tool can't block on a full
        ' pipe; any nonzero exit code fails the test.
        Dim info As New ProcessStartInfo("/usr/sbin/" & program, arguments) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using started As Process = Process.Start(info)
            started.StandardError.ReadToEnd()
            started.WaitForExit()
            Assert.Equal(0, started.ExitCode)
        End Using
    End Sub

    ''' <summary>Clicks button n on volume C at <paramref name="volume"/>; gives the texts of the message boxes it
    ''' showed, each closed once it is open.</summary>
    Private Function Click(ByVal n As Integer, ByVal volume As String) As List(Of String)
        ' NTFSDrive reads this variable for drive C, so the click opens the given image instead of
        ' a raw volume.
        Environment.SetEnvironmentVariable("NTFS_VOLUME_C", volume)
        Dim shown As New List(Of String)
        ' PerformClick runs the handler synchronously, and a message box runs its own modal loop
        ' that still fires these ticks. Each tick reads the non-public msgbox_text field of one
        ' form other than Form1 and closes that form, so the click can return.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms
                        If box IsNot form Then
                            shown.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                            box.Close()
                            ' Closing a form changes Application.OpenForms, so each tick handles
                            ' only one box; the next box is caught on a later tick.
                            Exit For
                        End If
                    Next
                End Sub
            timer.Start()
            DirectCast(form.Controls("Button" & n), Button).PerformClick()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub Button1OpensVolumeCAndListsItsErrors()
        ' Each volume here gives exactly one box: a fresh NTFS image, a path that does not exist,
        ' and 1024 zero bytes whose OEM ID is not "NTFS    ".
        Assert.Equal({"No errors"}, Click(1, NtfsVolume()))
        Dim missing As String = Path.Combine(folder, "missing.img")
        Assert.StartsWith("Can't read " & missing, Assert.Single(Click(1, missing)))
        Dim notNtfs As String = Path.Combine(folder, "zeros.img")
        File.WriteAllBytes(notNtfs, New Byte(1023) {})
        Assert.Contains("is not NTFS", Assert.Single(Click(1, notNtfs)))
    End Sub

    <Fact>
    Public Sub Button2ShowsThatActivationIsRefused()
        Dim volume As String = NtfsVolume()
        ' Button 1 is clicked first so that the form has volume C open before the button under
        ' test is clicked.
        Click(1, volume)
        Assert.Contains("refused", Assert.Single(Click(2, volume)))
    End Sub

    <Fact>
    Public Sub Button3PrintsTheBootSectorAndRecord5()
        Dim volume As String = NtfsVolume()
        Click(1, volume)
        Click(3, volume)
        Dim text As String = form.Controls("TextBox1").Text
        For Each expected In {"OEM ID: NTFS    " & vbCrLf, "Bytes per sector: 512", "File record size: 1024", "MFT Record Number 5",
                              "Signature: FILE", "Flags: 0x3 in use directory", "Attribute: $STANDARD_INFORMATION" & vbCrLf,
                              "Attribute: $FILE_NAME" & vbCrLf, "Name: ." & vbCrLf, "Attribute: $DATA note" & vbCrLf,
                              "Attribute: $INDEX_ROOT $I30" & vbCrLf, "Indexed attribute type: 0x30",
                              "Attribute: $INDEX_ALLOCATION $I30" & vbCrLf, "Data runs: 1 clusters at cluster ",
                              "Attribute: $BITMAP $I30" & vbCrLf, "Bitmap: 01-00-00-00-00-00-00-00"}
            Assert.Contains(expected, text)
        Next
        Assert.DoesNotContain("$SECURITY_DESCRIPTOR", text)

        ' Reopening on a missing image leaves the drive without a BPD, so GetMFTRecord returns
        ' Nothing and button 3 is expected to leave only that line in the text box.
        Click(1, Path.Combine(folder, "missing.img"))
        Click(3, volume)
        Assert.Equal("MFR is nothing" & vbCrLf, form.Controls("TextBox1").Text)
    End Sub
End Class
