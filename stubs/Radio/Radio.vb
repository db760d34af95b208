''' <summary>
''' Stands in for the radio, a device these machines lack: it plays the radio's side of the serial
''' protocol on a pseudo-terminal linked at PORT, with its flash memory kept in FLASHFILE (byte N is
''' address N; a missing file starts as 1 MiB of erased FF). A read or write that runs past the
''' file's end gets no answer.
''' Usage: mono Radio.exe PORT FLASHFILE [MODEL]
''' </summary>
Module Radio
    Declare Function open Lib "libc" (path As String, flags As Integer) As Integer
    Declare Function grantpt Lib "libc" (fd As Integer) As Integer
    Declare Function unlockpt Lib "libc" (fd As Integer) As Integer
    Declare Function ptsname Lib "libc" (fd As Integer) As IntPtr
    Declare Function read Lib "libc" (fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    Declare Function write Lib "libc" (fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    Declare Function symlink Lib "libc" (target As String, link As String) As Integer
    Declare Function unlink Lib "libc" (path As String) As Integer
    Const O_RDWR_NOCTTY = &H102

    Dim master As Integer
    Dim flash As String

    Sub Main(args As String())
        flash = args(1)
        If Not File.Exists(flash) Then File.WriteAllBytes(flash, Enumerable.Repeat(CByte(&HFF), &H100000).ToArray())
        Dim model As String = If(args.Length > 2, args(2), "RADIO")
        master = open("/dev/ptmx", O_RDWR_NOCTTY)
        grantpt(master)
        unlockpt(master)
        Dim slave As String = Marshal.PtrToStringAnsi(ptsname(master))
        ' The slave side stays open here, so that the line lives on between the program's sessions.
        open(slave, O_RDWR_NOCTTY)
        unlink(args(0))
        symlink(slave, args(0))
        Dim pcmode As Boolean = False
        Do
            Dim command As Byte = receive(1)(0)
            If command = Asc("P") Then
                If Text.Encoding.ASCII.GetString(receive(6)) = "ROGRAM" Then
                    pcmode = True
                    send({Asc("Q"), Asc("X"), 6})
                End If
            ElseIf Not pcmode Then
                ' Outside PC mode nothing but PROGRAM is answered.
            ElseIf command = Asc("E") Then
                If Text.Encoding.ASCII.GetString(receive(2)) = "ND" Then pcmode = False
            ElseIf command = 2 Then
                send(Text.Encoding.ASCII.GetBytes(model).Concat({6}).ToArray())
            ElseIf command = Asc("R") Then
                Dim header As Byte() = receive(5)
                If inside(header) Then
                    Dim data As Byte() = load(address(header), header(4))
                    send(New Byte() {Asc("W")}.Concat(header).Concat(data).Concat({checksum(header, data), 6}).ToArray())
                End If
            ElseIf command = Asc("W") Then
                Dim header As Byte() = receive(5)
                Dim data As Byte() = receive(header(4))
                Dim trailer As Byte() = receive(2)
                If Not inside(header) Then
                    ' Past the end of the flash nothing is written or answered.
                ElseIf trailer(0) = checksum(header, data) Then
                    store(address(header), data)
                    send({6})
                Else
                    send({&H15})
                End If
            End If
        Loop
    End Sub

    Function receive(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Dim one(0) As Byte
        For i = 0 To count - 1
            If read(master, one, 1) <> 1 Then End
            bytes(i) = one(0)
        Next
        Return bytes
    End Function

    Sub send(bytes As Byte())
        write(master, bytes, bytes.Length)
    End Sub

    Function address(header As Byte()) As Long
        Return (CLng(header(0)) << 24) Or (CLng(header(1)) << 16) Or (CLng(header(2)) << 8) Or header(3)
    End Function

    Function checksum(header As Byte(), data As Byte()) As Byte
        Return header.Concat(data).Sum(Function(b) CInt(b)) And &HFF
    End Function

    Function inside(header As Byte()) As Boolean
        Return address(header) + header(4) <= New FileInfo(flash).Length
    End Function

    Function load(at As Long, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Using fs As FileStream = File.Open(flash, FileMode.Open)
            fs.Position = at
            fs.Read(data, 0, count)
        End Using
        Return data
    End Function

    Sub store(at As Long, data As Byte())
        Using fs As FileStream = File.Open(flash, FileMode.Open)
            fs.Position = at
            fs.Write(data, 0, data.Length)
        End Using
    End Sub
End Module
