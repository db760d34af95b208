''' <summary>
''' Drives the real Form1 against the radio stand-in, which plays the radio on a pseudo-terminal
''' linked at Port and a flash image that each test makes. A timer answers the dialogs that the
''' form shows, in turn from answers, and keeps the text of each message box in shown.
''' </summary>
Module Tests
    ''' <summary>
    ''' Sends a signal to the radio process; the read test uses it to freeze the radio and then
    ''' resume it, so the form meets a radio that does not answer.
    ''' </summary>
    Declare Function kill Lib "libc" (pid As Integer, signal As Integer) As Integer
    Const Port As String = "/dev/ttyUSB9"
    Const SIGCONT = 18, SIGSTOP = 19
    Dim work As String = Path.Combine(Path.GetTempPath(), "atflash-tests")
    Dim flash As String = Path.Combine(work, "flash.bin")
    Dim form As AT_Flash_Utility.Form1
    ''' <summary>
    ''' Answer dequeues one reply per dialog it meets, in order; when the queue is empty it answers
    ''' OK.
    ''' </summary>
    Dim answers As New Queue(Of String)
    ''' <summary>
    ''' Holds the text of each message box in the order the boxes appeared; Run clears it, and some
    ''' tests clear it again partway through.
    ''' </summary>
    Dim shown As New List(Of String)
    Dim passed, failed As Integer
    Dim radio As Process

    Sub Main()
        Directory.CreateDirectory(work)
        ' The radio replaces the link at Port once its pseudo-terminal is ready, so removing any
        ' old link first makes the wait below end only for this radio.
        File.Delete(Port)
        Dim start As New ProcessStartInfo("mono", $"""{AppDomain.CurrentDomain.BaseDirectory}Radio.exe"" {Port} ""{flash}"" TESTMODEL") With {.UseShellExecute = False}
        ' The serial shim is for the program's process alone.
        start.EnvironmentVariables.Remove("LD_PRELOAD")
        radio = Process.Start(start)
        Do Until File.Exists(Port)
            Threading.Thread.Sleep(50)
        Loop
        ' A Windows Forms timer ticks through the message loop that each modal dialog runs, so
        ' Answer gets to run while PerformClick is still inside the form's handler.
        Dim answerer As New Timer With {.Interval = 50}
        AddHandler answerer.Tick, AddressOf Answer
        answerer.Start()
        Run("the window lists the radio's port", AddressOf LoadListsPort)
        Run("Read writes whole blocks of the flash to the file", AddressOf ReadWritesBlocks)
        Run("Read asks before it overwrites a file", AddressOf ReadAsksBeforeOverwrite)
        Run("Write puts the file's blocks at the start address", AddressOf WritePutsBlocks)
        Run("No to the Write warning writes nothing", AddressOf WriteNoWritesNothing)
        Run("Read Model shows the radio's model", AddressOf ReadModelShowsModel)
        Run("a Com Port typed by hand is used", AddressOf TypedPortIsUsed)
        Run("Select File names the file that Read writes", AddressOf SelectFileNamesReadFile)
        radio.Kill()
        File.Delete(Port)
        Console.WriteLine($"{passed} passed, {failed} failed")
        Environment.Exit(If(failed = 0, 0, 1))
    End Sub

    Sub Run(name As String, test As Action)
        answers.Clear()
        shown.Clear()
        ' Byte i of the image is i*7 mod 256, so a misplaced block shows up; e.g. byte &H110 (272)
        ' is 1904 mod 256 = 112. At 512 bytes, anything from &H200 on lies past the end and gets
        ' no answer.
        File.WriteAllBytes(flash, Enumerable.Range(0, 512).Select(Function(i) CByte(i * 7 And &HFF)).ToArray())
        form = New AT_Flash_Utility.Form1()
        form.Show()
        Try
            test()
            passed += 1
            Console.WriteLine("PASS " & name)
        Catch ex As Exception
            failed += 1
            Console.WriteLine("FAIL " & name & ": " & ex.ToString())
        Finally
            ' Closing in Finally means a failed test leaves no form behind for Answer to skip in
            ' the next test.
            form.Close()
        End Try
    End Sub

    Sub Answer(sender As Object, e As EventArgs)
        ' The list is a snapshot, because clicking a dialog's button closes it and changes
        ' OpenForms during the loop.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If dialog Is form Then Continue For
            Dim reply As String = If(answers.Count > 0, answers.Dequeue(), "OK")
            ' A dialog whose type has a private msgbox_text field counts as a message box; any
            ' other dialog is taken to be the save dialog.
            Dim message = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If message Is Nothing Then
                ' The save dialog: the reply is the file name.
                dialog.Controls.OfType(Of ComboBox)().ElementAt(1).Text = reply
                reply = "Save"
            Else
                shown.Add(message.GetValue(dialog))
            End If
            ' Presses the first button whose text is either the reply or OK, in the dialog's own
            ' button order.
            dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = reply OrElse b.Text = "OK").PerformClick()
        Next
    End Sub

    Sub Setup(start As String, length As String, file As String, Optional typed As Boolean = False)
        ' Start and length are hex: "110" and "18" ask for 24 bytes at &H110.
        form.Controls("TBStartAdd").Text = start
        form.Controls("TBLength").Text = length
        form.Controls("TBFilename").Text = file
        Dim box = CType(form.Controls("CBCommport"), ComboBox)
        If typed Then
            ' Typed by hand: a port that the list does not hold.
            box.Items.Clear()
            box.Text = Port
        Else
            box.SelectedItem = Port
        End If
    End Sub

    ''' <summary>
    ''' The replies must be queued before the click, because the handler blocks in its first dialog
    ''' until the timer answers it.
    ''' </summary>
    Sub Click(button As String, ParamArray replies As String())
        For Each reply In replies
            answers.Enqueue(reply)
        Next
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Deletes any file left from an earlier run, so the checks on whether a file exists start from
    ''' a known state.
    ''' </summary>
    Function Fresh(name As String) As String
        Dim file As String = Path.Combine(work, name)
        IO.File.Delete(file)
        Return file
    End Function

    ''' <summary>
    ''' Reads the radio's flash image directly, so the form's result is compared with the bytes
    ''' themselves.
    ''' </summary>
    Function Flashed(start As Integer, count As Integer) As Byte()
        Return File.ReadAllBytes(flash).Skip(start).Take(count).ToArray()
    End Function

    Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception(what)
    End Sub

    Sub CheckShown(ParamArray expected As String())
        Check(shown.SequenceEqual(expected), "shown: " & String.Join(" | ", shown))
    End Sub

    Sub LoadListsPort()
        Check(CType(form.Controls("CBCommport"), ComboBox).Items.Contains(Port), "port not listed")
    End Sub

    Sub ReadWritesBlocks()
        ' With no file chosen the read fails, and the port is closed again for the next one.
        Setup("110", "18", "")
        Try
            ' An empty file name raises ArgumentException out of the click, and it is swallowed
            ' here; the read that follows then shows that the port was released.
            Click("BUTRead")
        Catch ex As ArgumentException
        End Try
        Dim file As String = Fresh("read.bin")
        Setup("110", "18", file)
        Click("BUTRead", "OK")
        CheckShown("Read Complete")
        ' The 24 bytes asked for round up to two whole 16-byte blocks, so 32 bytes come back.
        Check(IO.File.ReadAllBytes(file).SequenceEqual(Flashed(&H110, 32)), "file differs from flash")
        ' The radio does not answer past the end of its flash: the read stops at that block.
        shown.Clear()
        ' &H1F0 plus &H20 runs to &H210: the block at &H1F0 is answered, but the one at &H200 is
        ' not.
        Setup("1F0", "20", file)
        Click("BUTRead", "Yes")
        ' The first message is the overwrite question and is taken as shown; only the timeout
        ' after it is pinned.
        CheckShown(shown(0), "Error:- Timed Out during Header Read")
        Check(IO.File.ReadAllBytes(file).SequenceEqual(Flashed(&H1F0, 16)), "file holds an unanswered block")
        ' A radio that does not answer PROGRAM is not read.
        shown.Clear()
        file = Fresh("none.bin")
        Setup("0", "10", file)
        ' While the radio is stopped, PROGRAM goes unanswered; it is resumed before anything else
        ' talks to it.
        kill(radio.Id, SIGSTOP)
        Click("BUTRead")
        kill(radio.Id, SIGCONT)
        Threading.Thread.Sleep(300)
        CheckShown("Error:- Timed out waiting for response", "Error, Radio Failed to enter PC Mode")
        Check(Not IO.File.Exists(file), "read without the radio")
    End Sub

    Sub ReadAsksBeforeOverwrite()
        Dim file As String = Fresh("old.bin")
        IO.File.WriteAllText(file, "old")
        Setup("0", "10", file)
        ' No must cancel; the second click says Yes and then OK, so the question appears twice
        ' before Read Complete.
        Click("BUTRead", "No")
        Check(IO.File.ReadAllText(file) = "old", "No changed the file")
        Click("BUTRead", "Yes", "OK")
        Dim asked As String = "File already exists." & vbNewLine & "Do you want to overwrite?" & vbNewLine & "(No will cancel the operation)"
        CheckShown(asked, asked, "Read Complete")
        Check(IO.File.ReadAllBytes(file).SequenceEqual(Flashed(0, 16)), "Yes did not read the flash")
    End Sub

    Sub WritePutsBlocks()
        Dim file As String = Fresh("write.bin")
        ' With the file missing the write fails, and the port is closed again for the next one.
        Setup("120", "20", file)
        Try
            Click("BUTWrite", "Yes")
        Catch ex As FileNotFoundException
        End Try
        shown.Clear()
        ' The bytes run from 254 down to 223, so none of them match the flash pattern by chance.
        Dim data As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(255 - i)).ToArray()
        IO.File.WriteAllBytes(file, data)
        Dim before As Byte() = Flashed(0, 512)
        Click("BUTWrite", "Yes", "OK")
        CheckShown(shown(0), "Write Complete")
        Check(Flashed(0, 512).SequenceEqual(before.Take(&H120).Concat(data).Concat(before.Skip(&H140))), "flash differs")
        ' A file that ends inside a block leaves the flash past its end as it was.
        before = Flashed(0, 512)
        ' With a 20-byte file and a length of &H30, only the file's 20 bytes may land, at &H100 to
        ' &H113.
        IO.File.WriteAllBytes(file, data.Take(20).ToArray())
        Setup("100", "30", file)
        Click("BUTWrite", "Yes", "OK")
        Check(Flashed(0, 512).SequenceEqual(before.Take(&H100).Concat(data.Take(20)).Concat(before.Skip(&H114))), "flash past the file changed")
        ' The radio does not acknowledge a block past the end of its flash: the write stops there.
        shown.Clear()
        IO.File.WriteAllBytes(file, data)
        Setup("1F0", "20", file)
        ' The second block would start at &H200, past the flash, so it gets no acknowledgement.
        Click("BUTWrite", "Yes")
        CheckShown(shown(0), "Error:- Timed out waiting for response", "Error:- invalid reply to Write command")
    End Sub

    Sub WriteNoWritesNothing()
        Dim file As String = Fresh("write.bin")
        ' The file holds 16 zero bytes; after No the only box shown should be the warning, and the
        ' flash must be unchanged.
        IO.File.WriteAllBytes(file, New Byte(15) {})
        Dim before As Byte() = Flashed(0, 512)
        Setup("0", "10", file)
        Click("BUTWrite", "No")
        Check(shown.Count = 1 AndAlso Flashed(0, 512).SequenceEqual(before), "No wrote")
    End Sub

    Sub ReadModelShowsModel()
        Setup("0", "10", "")
        Click("Button1", "OK")
        CheckShown("TESTMODEL ")
    End Sub

    Sub TypedPortIsUsed()
        Dim file As String = Fresh("typed.bin")
        Setup("0", "10", file, typed:=True)
        Click("BUTRead", "OK")
        CheckShown("Read Complete")
        Check(IO.File.ReadAllBytes(file).SequenceEqual(Flashed(0, 16)), "file differs from flash")
    End Sub

    Sub SelectFileNamesReadFile()
        Dim file As String = Fresh("chosen.bin")
        Setup("0", "10", "")
        ' The queued reply is the file name, which Answer types into the save dialog before
        ' pressing Save.
        Click("BUTSetFile", file)
        Check(form.Controls("TBFilename").Text = file, "file box: " & form.Controls("TBFilename").Text)
        Click("BUTRead", "OK")
        Check(IO.File.ReadAllBytes(file).SequenceEqual(Flashed(0, 16)), "file differs from flash")
    End Sub
End Module
