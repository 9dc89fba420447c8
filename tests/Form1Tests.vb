Option Strict Off
Option Explicit On

''' <summary>
''' Each test runs a real Form1, shown, with COM1 a link in a fresh working folder to a
''' pseudo-terminal whose other end the AXiS 64 stand-in serves.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder, named with a new GUID, and Dispose deletes it with
    ''' everything in it.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "axis64-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The sample firmware folder sits four levels above the test binaries' folder.
    ''' </summary>
    Private ReadOnly sample As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "sample"))
    Private ReadOnly socat As Process
    Private device As Process
    Private ReadOnly form As New Form1()
    ' The text of each MessageBox closed, in order.
    Private ReadOnly boxes As New List(Of String)
    ' Closes them while the window's messages run, in a modal loop too.
    Private ReadOnly closer As New System.Windows.Forms.Timer() With {.Interval = 100}

    Public Sub New()
        Directory.CreateDirectory(work)
        Environment.CurrentDirectory = work
        ' socat joins two raw pseudo-terminals without echo and puts their links, COM1 and AXIS,
        ' in the current directory, which is now the working folder.
        socat = Process.Start("socat", "pty,link=COM1,raw,echo=0 pty,link=AXIS,raw,echo=0")
        Dim deadline As Date = Now.AddSeconds(5)
        ' And binds tighter than Or, so the loop waits until both links exist or five seconds
        ' pass; after the deadline the test goes on even if the links are missing.
        Do Until File.Exists("COM1") And File.Exists("AXIS") Or Now > deadline
            Thread.Sleep(20)
        Loop
        device = StartDevice()
        form.Show()
        ' The timer's ticks run only while messages are pumped, by WaitFor's DoEvents or by a
        ' modal box's own loop.
        AddHandler closer.Tick, AddressOf CloseBoxes
        closer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closer.Dispose()
        form.Dispose()
        ' Some tests have already killed the device, so only processes still running are killed.
        For Each p As Process In {device, socat}
            If Not p.HasExited Then p.Kill()
        Next
        ' Leaves the working folder before deleting it, so the folder being removed is not the
        ' current directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(work, True)
    End Sub

    Private Function StartDevice(Optional ByVal unanswered As String = "") As Process
        Return Process.Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Axis64.exe") & """ AXIS " & unanswered)
    End Function

    Private Sub CloseBoxes(ByVal sender As Object, ByVal e As EventArgs)
        ' Closes at most one box per tick, and leaves the loop before closing it changes the open
        ' forms.
        For Each f As Form In Application.OpenForms
            If f IsNot form AndAlso f.Visible Then
                ' The box text is read from the private field msgbox_text; a form without that
                ' field is still closed but not recorded in boxes.
                Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If text IsNot Nothing Then boxes.Add(text.GetValue(f))
                f.DialogResult = DialogResult.OK
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Runs the window's messages, Timer1 among them, until the box holds text.</summary>
    Private Function WaitFor(ByVal box As TextBox, ByVal text As String, Optional ByVal seconds As Integer = 10) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' Returns the final check, so running out of time yields False rather than throwing.
        Do Until box.Text.Contains(text) Or Now > deadline
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return box.Text.Contains(text)
    End Function

    Private Sub ChooseFirmware(ByVal folder As String)
        form.FolderBrowserDialog1.SelectedPath = folder
        form.cmdUpgrade.PerformClick()
    End Sub

    Private Sub OpenAndProgrammeMode()
        form.cmdOpen.PerformClick()
        form.cmdPgm.PerformClick()
        ' The terminal text is the failure message, so a failing test shows what actually arrived.
        Assert.True(WaitFor(form.txtTerm, "AXiS 64 Programme Mode"), form.txtTerm.Text)
    End Sub

    ''' <summary>A copy of the sample firmware, with one file left out or one line spoilt.</summary>
    Private Function FirmwareCopy(ByVal leaveOut As String, Optional ByVal spoil As Boolean = False) As String
        Dim folder As String = Path.Combine(work, "firmware")
        Directory.CreateDirectory(folder)
        For Each f As String In Directory.GetFiles(sample)
            ' A prefix match that hits no file, such as "none", copies every file.
            If Not Path.GetFileName(f).StartsWith(leaveOut) Then File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        If spoil Then
            Dim mcon As String = Directory.GetFiles(folder, "mcon*")(0)
            File.WriteAllText(mcon, File.ReadAllText(mcon).Replace("4420823C", "4420823D"))
        End If
        Return folder
    End Function

    <Fact>
    Public Sub StartShowsTheWindowWithItsIcon()
        Assert.Equal("AXiS 64 Firmware Upgrade 1.0", form.Text)
        Assert.NotNull(form.Icon)
        ' Counts only the form's top-level controls.
        Assert.Equal(11, form.Controls.Count)
        Assert.Equal("COM1", form.comboPort.Text)
    End Sub

    <Fact>
    Public Sub OpenCommsOpensThePortAndEnablesTheModes()
        form.cmdOpen.PerformClick()
        Assert.Contains("COM1 open", form.txtTerm.Text)
        Assert.True(form.cmdPgm.Enabled And form.cmdNorm.Enabled)
    End Sub

    <Fact>
    Public Sub OpenCommsOnAPortThatCannotOpenSaysSo()
        form.comboPort.Text = "COM2"
        form.cmdOpen.PerformClick()
        ' Asserts that exactly one box appeared, with exactly this text.
        Assert.Equal({"Unable to open Comm 2"}, boxes)
        Assert.False(form.cmdPgm.Enabled)
    End Sub

    <Fact>
    Public Sub FirmwareFindsTheThreeFiles()
        ChooseFirmware(sample)
        Assert.Contains("Firmware Location - " & sample, form.txtTerm.Text)
        Assert.Empty(boxes)
    End Sub

    <Fact>
    Public Sub FirmwareLackingAFileIsRefusedAndStartAsksForIt()
        OpenAndProgrammeMode()
        ' A folder chosen before, with all three files, no longer counts.
        ChooseFirmware(sample)
        ChooseFirmware(FirmwareCopy("mkey"))
        form.cmdStart.PerformClick()
        ' Both boxes must appear in this order: one when the folder is chosen and one when Start
        ' is pressed.
        Assert.Equal({"HEX file MKEYx_x.HEX not found", "Please select Firmware Location"}, boxes)
    End Sub

    <Fact>
    Public Sub ProgramModeEnablesStart()
        OpenAndProgrammeMode()
        Assert.True(form.cmdStart.Enabled)
    End Sub

    <Fact>
    Public Sub ProgramModeWithNothingAnsweringFails()
        ' With the device gone, the mode request gets no reply.
        device.Kill()
        device.WaitForExit()
        form.cmdOpen.PerformClick()
        form.cmdPgm.PerformClick()
        ' The result is ignored; the wait only pumps messages so the failure box can appear and be
        ' recorded.
        WaitFor(form.txtTerm, "AXiS 64", 3)
        Assert.Equal({"Failed to communicate with AXiS 64"}, boxes)
    End Sub

    ' The sample mkey file's CRC, 0331, is below &H1000: it passes only when padded to four digits.
    <Fact>
    Public Sub StartUpgradesEveryBlockAndChecksItsCrc()
        OpenAndProgrammeMode()
        ChooseFirmware(sample)
        form.cmdStart.PerformClick()
        Assert.True(WaitFor(form.txtTerm, "Firmware Upgrade Complete", 30), form.txtTerm.Text & form.txtResult.Text)
        ' The terminal is cleared at each file's start: it shows the last one.
        Assert.Equal(3, Split(form.txtTerm.Text, "- ACK").Length - 1)
        Assert.Equal(5, Split(form.txtResult.Text, "PASS").Length - 1)
        Assert.Contains("AXiS 64 CRC - 0331", form.txtResult.Text)
        Assert.Empty(boxes)
    End Sub

    ' Block 32 had the same mkey file and CRC before it: block 16's missing one may not pass for it.
    <Fact>
    Public Sub ABlockWhoseCrcGoesUnansweredFails()
        device.Kill()
        device.WaitForExit()
        device = StartDevice("25") ' block 16's CRC request, 16 + 9
        OpenAndProgrammeMode()
        ChooseFirmware(sample)
        form.cmdStart.PerformClick()
        Assert.True(WaitFor(form.txtResult, "FAIL", 30), form.txtResult.Text)
        Assert.Equal(3, Split(form.txtResult.Text, "PASS").Length - 1)
        Assert.Equal({"Checksum Error. Please re-start the progamme sequence"}, boxes)
    End Sub

    <Fact>
    Public Sub ALineRefusedIsSentAgainUntilStop()
        OpenAndProgrammeMode()
        ChooseFirmware(FirmwareCopy("none", True))
        form.cmdStart.PerformClick()
        ' Two NAKs in a row show that the refused line was sent again.
        Assert.True(WaitFor(form.txtTerm, " - NAK" & vbLf & " - NAK"), form.txtTerm.Text)
        form.cmdStop.PerformClick()
        Assert.Contains("Cancelled by User", form.txtResult.Text)
        ' Checks that no ACK was ever followed by the record starting ":10001000".
        Assert.DoesNotContain("- ACK" & vbLf & ":10001000", form.txtTerm.Text)
    End Sub

    <Fact>
    Public Sub NormalModeReportsNormalOperation()
        OpenAndProgrammeMode()
        form.cmdNorm.PerformClick()
        Assert.True(WaitFor(form.txtTerm, "AXiS 64 Normal Operation"), form.txtTerm.Text)
    End Sub

End Class
