' Reads a chosen range of a radio's memory over a serial port into a binary file, or writes a file
' back over the same range, one 16-byte block per command. The COM port and file name live in
' fields that the combo box, dialog and text box events update, and the block routines pass data
' through the shared rxbytes and txbytes arrays. Every transfer must start with initcomms, which
' puts the radio into PC mode, and end with closecomms. A failed block shows its own message and
' throws OperationCanceledException, which the button handlers catch to stop the loop while
' Finally still closes the port.
Imports System.IO

Public Class Form1
    Dim filename As String
    Dim comport As String
    ''' <summary>
    ''' rxbytes receives the data of the last read16 and txbytes holds the block that write16 sends;
    ''' both span indices 0 to 15, so exactly 16 bytes.
    ''' </summary>
    Dim rxbytes(15) As Byte
    Dim txbytes(15) As Byte
    Dim overwrite As Boolean
    Private Sub BUTRead_Click(sender As Object, e As EventArgs) Handles BUTRead.Click
        If My.Computer.FileSystem.FileExists(filename) Then
            ' Choosing No jumps to norun and skips the whole read, while Yes deletes the old file
            ' before any port is opened.
            Select Case MsgBox("File already exists." & vbNewLine & "Do you want to overwrite?" & vbNewLine & "(No will cancel the operation)", MsgBoxStyle.YesNo)
                Case MsgBoxResult.Yes
                    My.Computer.FileSystem.DeleteFile(filename)
                Case MsgBoxResult.No
                    GoTo norun
            End Select
        End If
        ' Both boxes are parsed as hexadecimal, so a length of "100" means 256 bytes.
        Dim startadd As UInt64 = Convert.ToUInt32(TBStartAdd.Text, 16)
        Dim length As UInt64 = Convert.ToUInt32(TBLength.Text, 16)
        Dim uadd As UInt64
        If Not initcomms() Then Exit Sub
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = length
        ProgressBar1.Visible = True
        Try
            Using bw As BinaryWriter = New BinaryWriter(File.Open(filename, FileMode.Create))
                ' Each pass covers 16 bytes from uadd, so start &H1000 with length &H40 reads
                ' blocks &H1000, &H1010, &H1020 and &H1030; a length that is not a multiple of 16
                ' still stores the whole last block, so &H18 gives a 32-byte file.
                For uadd = startadd To startadd + length - 1 Step 16
                    read16(uadd)
                    bw.Write(rxbytes)
                    ' The bar counts bytes from the start, so for length &H40 its last value is
                    ' &H30.
                    ProgressBar1.Value = uadd - startadd

                Next
            End Using
        Catch ex As OperationCanceledException
            ' The radio's failure has been shown, and the file holds only the blocks read before it.
            Exit Sub
        Finally
            Call closecomms()
        End Try
        MsgBox("Read Complete")
        ProgressBar1.Visible = False
norun:
    End Sub

    Private Sub BUTWrite_Click(sender As Object, e As EventArgs) Handles BUTWrite.Click
        Select Case MsgBox("Warning. Writing to Flash Memory is potentially dangerous." & vbNewLine & "This could cause you radio to malfunction." & vbNewLine & "Are you sure you wish to continue at your own risk?", MsgBoxStyle.YesNo)
            Case MsgBoxResult.No
                Exit Sub
        End Select
        Dim startadd As UInt64 = Convert.ToUInt32(TBStartAdd.Text, 16)
        Dim length As UInt64 = Convert.ToUInt32(TBLength.Text, 16)
        Dim uadd As UInt64
        If Not initcomms() Then Exit Sub
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = length
        ProgressBar1.Visible = True
        Try
            ' The file is read from its first byte, which goes to startadd, whatever address the
            ' range begins at.
            Using br As BinaryReader = New BinaryReader(File.Open(filename, FileMode.Open))
                For uadd = startadd To startadd + length - 1 Step 16
                    Dim count As Integer = br.Read(txbytes, 0, 16)
                    ' A file shorter than the range ends the write early without a message; a
                    ' 40-byte file over length &H30 writes two full blocks and a third holding 8
                    ' file bytes.
                    If count = 0 Then Exit For
                    ' Where the file ends inside a block, the rest of the block keeps the flash's bytes.
                    If count < 16 Then read16(uadd) : Array.Copy(rxbytes, count, txbytes, count, 16 - count)
                    write16(uadd)
                    ProgressBar1.Value = uadd - startadd

                Next
            End Using
        Catch ex As OperationCanceledException
            ' The radio's failure has been shown, so no more blocks are written.
            Exit Sub
        Finally
            Call closecomms()
        End Try
        MsgBox("Write Complete")
        ProgressBar1.Visible = False
    End Sub

    ''' <summary>
    ''' Sends PROGRAM and reads up to three reply bytes, of which only the first two are compared;
    ''' on success the port stays open for the block commands.
    ''' </summary>
    Private Function initcomms() As Boolean
        SerialPort1.PortName = comport
        SerialPort1.Open()
        SerialPort1.DiscardInBuffer()
        SerialPort1.Write("PROGRAM")
        ' Without QX the radio is not listening, so the port is closed again and the operation stops.
        If Mid(getreplystring(3), 1, 2) <> "QX" Then MsgBox("Error, Radio Failed to enter PC Mode") : closecomms() : Return False
        Return True
    End Function
    Private Sub closecomms()
        SerialPort1.Write("END")
        ' Waiting for the output buffer to empty keeps Close from cutting off END before it has
        ' been sent.
        Do While SerialPort1.BytesToWrite > 0
            'keep checking until write complete
        Loop
        SerialPort1.Close()
    End Sub

    ''' <summary>
    ''' Called on load and on each click of the combo box, so ports connected after start-up appear
    ''' in the list.
    ''' </summary>
    Private Sub updatecommports()
        CBCommport.Items.Clear()
        For Each sp As String In My.Computer.Ports.SerialPortNames
            CBCommport.Items.Add(sp)
        Next
    End Sub

    ''' <summary>
    ''' Sends a 6-byte request of R, the four address bytes and the count 16, then getdata16 fills
    ''' rxbytes from the reply.
    ''' </summary>
    Private Sub read16(st As UInt64)
        Dim outbuffer(6) As Byte
        Dim ba, bb, bc, bd As Byte
        ' The address is split most significant byte first into ba to bd, so &H12340 goes out as
        ' 00 01 23 40; bits above the lowest 32 are dropped.
        bd = st And &HFF : st >>= 8
        bc = st And &HFF : st >>= 8
        bb = st And &HFF : st >>= 8
        ba = st And &HFF : st >>= 8
        outbuffer(0) = &H52 'Letter R
        outbuffer(1) = ba
        outbuffer(2) = bb
        outbuffer(3) = bc
        outbuffer(4) = bd
        outbuffer(5) = &H10 '16 bytes
        SerialPort1.DiscardInBuffer()
        SerialPort1.Write(outbuffer, 0, 6)
        getdata16()
    End Sub
    ''' <summary>
    ''' Builds a 24-byte frame in the 26-byte buffer: W, four address bytes in read16's order, the
    ''' count 16, the sixteen bytes of txbytes, a checksum and a trailing 6.
    ''' </summary>
    Private Sub write16(st As UInt64)
        Dim outbuffer(25) As Byte
        Dim ba, bb, bc, bd As Byte
        bd = st And &HFF : st >>= 8
        bc = st And &HFF : st >>= 8
        bb = st And &HFF : st >>= 8
        ba = st And &HFF : st >>= 8
        outbuffer(0) = &H57 'Letter W
        outbuffer(1) = ba
        outbuffer(2) = bb
        outbuffer(3) = bc
        outbuffer(4) = bd
        outbuffer(5) = &H10 '16 bytes
        For i = 0 To 15
            outbuffer(i + 6) = txbytes(i)
        Next

        Dim checksum As UInt32 = 0

        ' The checksum is the low byte of the sum of offsets 1 to 21, covering address, count and
        ' data but not the W; address &H1000 with sixteen data bytes of 1 gives &H10 + &H10 + 16 =
        ' &H30.
        For i = 1 To 21
            checksum += outbuffer(i)
        Next
        outbuffer(22) = checksum And &HFF
        outbuffer(23) = 6
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()
        SerialPort1.Write(outbuffer, 0, 24)
        ' The radio acknowledges each write with a single byte 6. Without it the operation stops.
        If getreplystring(1) <> Chr(6) Then MsgBox("Error:- invalid reply to Write command") : Throw New OperationCanceledException()
    End Sub

    ''' <summary>
    ''' Each reply is 24 bytes; a timeout in the first 22 cancels the operation, while one in the
    ''' last two only shows a message.
    ''' </summary>
    Private Sub getdata16() 'get 5 char header +1 byte ack 
        Dim inbyte As Byte = &H0
        For i = 0 To 5
            Try
                inbyte = SerialPort1.ReadByte()
            Catch ex As Exception
                MsgBox("Error:- Timed Out during Header Read")
                Throw New OperationCanceledException()
            End Try
        Next
        For i = 0 To 15
            Try
                rxbytes(i) = SerialPort1.ReadByte()
            Catch ex As Exception
                MsgBox("Error:- Timed Out during Data Read")
                Throw New OperationCanceledException()
            End Try
        Next
        ' The two trailing bytes are read only to clear them from the port and are not checked.
        For i = 0 To 1
            Try
                inbyte = SerialPort1.ReadByte()
            Catch ex As Exception
                MsgBox("Error:- Timed Out during Checksum Read")
                Exit For
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Converts each byte read to a character; on a timeout it shows a message and returns what had
    ''' arrived, so callers get a shorter string rather than an exception.
    ''' </summary>
    Private Function getreplystring(numberofbytes) As String
        Dim retstring As String = ""
        For i = 1 To numberofbytes
            Try
                retstring = retstring + Chr(SerialPort1.ReadByte())
            Catch ex As Exception
                MsgBox("Error:- Timed out waiting for response")
                Exit For
            End Try
        Next
        Return retstring
    End Function
    Private Function getreplystring06() As String
        Dim retstring As String = ""
        Dim inbyte As Byte = 0
        ' Reads until byte 6 arrives, or until a timeout returns the partial text.
        Do While inbyte <> 6
            Try
                inbyte = SerialPort1.ReadByte()
                ' Bytes of 32 or less, including the closing 6, become spaces so the reply can be
                ' shown as text.
                If inbyte > 32 Then
                    retstring = retstring + Chr(inbyte)
                Else
                    retstring = retstring + " "
                End If
            Catch ex As Exception
                MsgBox("Error:- Timed out waiting for response")
                Exit Do
            End Try
        Loop
        Return retstring
    End Function

    ''' <summary>
    ''' Sends byte 2 and shows the radio's reply, read up to its 6 terminator, in a message box.
    ''' </summary>
    Private Sub readmodel()
        SerialPort1.Write(Chr(2))
        MsgBox(getreplystring06())
    End Sub

    ''' <summary>
    ''' Setting TBFilename.Text also raises its TextChanged handler, which stores the same name in
    ''' filename.
    ''' </summary>
    Private Sub BUTSetFile_Click(sender As Object, e As EventArgs) Handles BUTSetFile.Click
        SaveFileDialog1.Filter = "binary files (*.bin)|*.bin|All files (*.*)|*.*"
        SaveFileDialog1.ShowDialog()
        filename = SaveFileDialog1.FileName
        TBFilename.Text = filename
    End Sub

    ''' <summary>
    ''' Typed text and list selections both update comport, which initcomms reads when it opens the
    ''' port.
    ''' </summary>
    Private Sub CBCommport_TextChanged(sender As Object, e As EventArgs) Handles CBCommport.TextChanged
        comport = CBCommport.Text
    End Sub

    Private Sub TBFilename_TextChanged(sender As Object, e As EventArgs) Handles TBFilename.TextChanged
        filename = TBFilename.Text
    End Sub

    Private Sub CBCommport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CBCommport.SelectedIndexChanged
        comport = CBCommport.SelectedItem.ToString
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        updatecommports()
    End Sub

    Private Sub CBCommport_MouseClick(sender As Object, e As MouseEventArgs) Handles CBCommport.MouseClick
        updatecommports()
    End Sub

    ''' <summary>
    ''' Enters PC mode, shows the reply to readmodel's request and closes the port, without touching
    ''' any file.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Not initcomms() Then Exit Sub
        readmodel()
        closecomms()
    End Sub

End Class
