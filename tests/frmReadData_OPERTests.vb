' Runs frmReadData_OPER's jobs against a folder of readers that each test writes for the driver stand-in.
Public Class frmReadData_OPERTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random temp folder, so cards written by one test never reach another,
    ''' and Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly readers As String = Path.Combine(folder, "readers")
    ''' <summary>
    ''' A Windows Forms timer still ticks while a MsgBox runs its own modal message loop, so these
    ''' ticks can close the box and let the blocking click call return.
    ''' </summary>
    Private ReadOnly boxes As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Counts the modal boxes closed so far, letting tests check how many refusals or notices a
    ''' step raised.
    ''' </summary>
    Private boxesClosed As Integer
    Private ReadOnly form As SmcOfflineDemo.frmReadData_OPER

    Public Sub New()
        ' The read job's output is checked at c:/smartcard/test.txt below this folder, so that
        ' directory is created here and the folder becomes the current directory.
        Directory.CreateDirectory(Path.Combine(folder, "c:", "smartcard"))
        Directory.CreateDirectory(readers)
        Environment.SetEnvironmentVariable("SMC_READERS", readers)
        Environment.CurrentDirectory = folder
        ' Message boxes are modal: the timer closes each one that opens.
        AddHandler boxes.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                                       box.Close()
                                       boxesClosed += 1
                                   Next
                               End Sub
        boxes.Start()
        ' Uses the My.Forms default instance, the same one the application code reaches by name;
        ' Dispose clears it so the next test gets a new form.
        form = SmcOfflineDemo.My.MyProject.Forms.frmReadData_OPER
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        boxes.Dispose()
        SmcOfflineDemo.My.MyProject.Forms.frmGetImages = Nothing
        SmcOfflineDemo.My.MyProject.Forms.frmReadData_OPER = Nothing
        ' Moves the current directory out of the folder before deleting it, so the folder is not
        ' in use.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(folder, True)
    End Sub

    ' A reader holding a card whose MOI applet carries the given data in block 0.
    Private Sub WriteCard(ByVal reader As String, Optional ByVal withMoi As Boolean = True)
        Dim dir As String = Path.Combine(readers, reader)
        Directory.CreateDirectory(Path.Combine(dir, "A000000084060002"))
        ' The ListReaderShowsEachReaderAndOpensTheLast test expects this value back as "CARD TYPE
        ' = 3".
        File.WriteAllText(Path.Combine(dir, "card_type"), "3")
        File.WriteAllText(Path.Combine(dir, "A000000084060002", "0"), "0001" & vbLf & "0100000001" & vbLf)
        If Not withMoi Then Return
        ' 5657 bytes, which is 5497 + 160, so the address read by AddressNow ends exactly at the
        ' block's end.
        Dim block(5656) As Byte
        ' Spaces fill every gap, so trimmed reads return just the text put at an offset.
        For i As Integer = 0 To block.Length - 1 : block(i) = 32 : Next
        Dim put = Sub(offset As Integer, data As Byte()) Array.Copy(data, 0, block, offset, data.Length)
        put(4, Text.Encoding.UTF8.GetBytes("3100700123456"))
        put(17, Text.Encoding.UTF8.GetBytes("นางสาว ทดสอบ ระบบ"))
        put(217, Text.Encoding.UTF8.GetBytes("20240101"))
        put(225, Text.Encoding.UTF8.GetBytes("2"))
        Using photo As New System.Drawing.Bitmap(12, 16), jpeg As New MemoryStream()
            photo.Save(jpeg, System.Drawing.Imaging.ImageFormat.Jpeg)
            ' The photo begins at 379, the offset frmGetImages reads from; 379 + 5118 = 5497,
            ' where the address starts.
            put(379, jpeg.ToArray())
        End Using
        put(5497, Text.Encoding.UTF8.GetBytes("12 ถนนทดสอบ เขตทดลอง"))
        Directory.CreateDirectory(Path.Combine(dir, "A000000054480001"))
        File.WriteAllBytes(Path.Combine(dir, "A000000054480001", "0"), block)
    End Sub

    ' Lists the readers, opens the last one and selects the MOI applet through the step buttons.
    Private Sub SelectApplet()
        ' PerformClick raises Click only on a button that can be selected, so the frames holding
        ' the step buttons must be visible first.
        form.Frame4.Visible = True
        form.cmdListReader.Visible = True
        form.Frame6.Visible = True
        form.Frame1.Visible = True
        form.Frame5.Visible = True
        form.cmdListReader.PerformClick()
        form.cmdOpenReader.PerformClick()
        form.cmdSelectApplet.PerformClick()
    End Sub

    <Fact>
    Public Sub StartOpensTheReadForm()
        ' OnCreateMainForm is protected, so this subclass calls it and returns the MainForm it
        ' sets.
        Dim main As Form = New StartedApplication().Start()
        Assert.IsType(Of SmcOfflineDemo.frmReadData_OPER)(main)
        Assert.Equal("OFFLINE : Read data", main.Text)
    End Sub

    Private Class StartedApplication
        Inherits SmcOfflineDemo.My.MyApplication
        Public Function Start() As Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class

    <Fact>
    Public Sub ReadCardWritesTheFiveFieldsToTheFile()
        WriteCard("Reader A")
        ' Button2 runs the whole job itself, with no SelectApplet beforehand.
        form.Button2.PerformClick()
        Assert.Contains("หมายเลขบัตรประชาชน 3100700123456", form.txtOut.Text)
        ' The "2" put at offset 225 comes out of the job as the fourth line.
        Assert.Equal({"3100700123456", "นางสาว ทดสอบ ระบบ", "20240101", "หญิง", "12 ถนนทดสอบ เขตทดลอง"},
                     File.ReadAllLines(Path.Combine(folder, "c:", "smartcard", "test.txt")))
        Assert.True(form.cmdRead.Enabled)
    End Sub

    <Fact>
    Public Sub ReadCardWithNoReaderShowsTheErrorAndWritesNoFile()
        form.Button2.PerformClick()
        Assert.Contains("Open_Reader ERROR", form.txtOut.Text)
        Assert.False(File.Exists(Path.Combine(folder, "c:", "smartcard", "test.txt")))
    End Sub

    <Fact>
    Public Sub ListReaderShowsEachReaderAndOpensTheLast()
        WriteCard("Reader A")
        WriteCard("Reader B")
        SelectApplet()
        Assert.Contains("  1:[Reader A]" & vbCrLf & "  2:[Reader B]", form.txtOut.Text)
        Assert.Contains("Reader name = Reader B", form.txtOut.Text)
        Assert.Contains("CARD TYPE = 3", form.txtOut.Text)
        ' Exactly one modal box opens across listing, opening and selecting.
        Assert.Equal(1, boxesClosed)
        Assert.True(form.cmdRead.Enabled And form.Command1.Enabled And form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub SelectAppletTheCardLacksShowsTheError()
        ' Without the second applet folder the select step fails, so cmdRead stays disabled.
        WriteCard("Reader A", withMoi:=False)
        SelectApplet()
        Assert.Contains("Select_Applet ERROR", form.txtOut.Text)
        Assert.False(form.cmdRead.Enabled)
    End Sub

    <Fact>
    Public Sub ReadDataReadsTheBlockAndRefusesABlankOrNonNumericFieldOrAReadPastTheEnd()
        WriteCard("Reader A")
        SelectApplet()
        form.txtBlockID.Text = "0"
        form.txtOffset.Text = "17"
        form.txtDataSize.Text = ""
        form.cmdRead.PerformClick()
        ' The blank size is refused with a box rather than a read.
        Assert.Equal(2, boxesClosed)
        form.txtDataSize.Text = "100"
        form.txtBlockID.Text = "abc"
        form.cmdRead.PerformClick()
        Assert.Equal(3, boxesClosed)
        ' No "block id=" line shows that neither refused click reached the read.
        Assert.DoesNotContain("block id=", form.txtOut.Text)
        form.txtBlockID.Text = "0"
        form.cmdRead.PerformClick()
        Assert.Equal("นางสาว ทดสอบ ระบบ", form.txtData1.Text)
        form.txtOffset.Text = "5600"
        ' Offset 5600 with size 100 ends at 5700, past the 5657-byte block, so the read fails.
        form.cmdRead.PerformClick()
        Assert.Contains("Read_Data() ERROR", form.txtOut.Text)
    End Sub

    <Fact>
    Public Sub GetImageShowsThePhotoAndClosingShowsTheReadFormAgain()
        WriteCard("Reader A")
        SelectApplet()
        form.Command1.PerformClick()
        ' Command1 hides the read form while the photo form is open.
        Assert.False(form.Visible)
        Assert.Equal(New System.Drawing.Size(12, 16), SmcOfflineDemo.My.MyProject.Forms.frmGetImages.picPhoto.Image.Size)
        SmcOfflineDemo.My.MyProject.Forms.frmGetImages.Close()
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub CurrentAddressShowsTheAddressAndFailsOnceTheReaderIsClosed()
        WriteCard("Reader A")
        SelectApplet()
        form.Button1.PerformClick()
        Dim address = Application.OpenForms.OfType(Of SmcOfflineDemo.AddressNow)().Single()
        Assert.Equal("12 ถนนทดสอบ เขตทดลอง", address.txtAddress.Text)
        address.Close()
        form.cmdCloseReader.PerformClick()
        ' Closing the reader disables the steps that need an open card.
        Assert.False(form.cmdSelectApplet.Enabled Or form.cmdRead.Enabled Or form.Button1.Enabled)
        ' A fresh AddressNow's read fails now, and error_text logs it to the read form's output
        ' box.
        Assert.False(New SmcOfflineDemo.AddressNow().setData())
        Assert.Contains("Read_Data() ERROR", form.txtOut.Text)
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        ' cmdExit ends the whole process, so it runs in a child process started from this test
        ' assembly.
        Dim child As New ProcessStartInfo("mono", """" & New Uri(GetType(ExitProgram).Assembly.CodeBase).LocalPath & """") With {.UseShellExecute = False}
        Using run As Process = Process.Start(child)
            Assert.True(run.WaitForExit(60000))
            ' Exit code 0 shows cmdExit ended the process before Environment.Exit(1) could run.
            Assert.Equal(0, run.ExitCode)
        End Using
    End Sub
End Class

' The cmdExit test's process: exits with 1 unless cmdExit ends the program first.
Module ExitProgram
    Sub Main()
        SmcOfflineDemo.My.MyProject.Forms.frmReadData_OPER.Show()
        ' Makes cmdExit's frame visible so PerformClick can raise its Click.
        SmcOfflineDemo.My.MyProject.Forms.frmReadData_OPER.Frame5.Visible = True
        SmcOfflineDemo.My.MyProject.Forms.frmReadData_OPER.cmdExit.PerformClick()
        Environment.Exit(1)
    End Sub
End Module
