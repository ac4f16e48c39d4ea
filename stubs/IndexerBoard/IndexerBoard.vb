''' <summary>
''' Stand-in for the indexer board (a sweep controller), which cannot be had here; written from
''' what FormUI sends and expects. It offers a pseudo-terminal linked under a serial port name,
''' answers each record that arrives there with one record, and keeps the board's three memories
''' as image files in its folder, from which it also starts.
''' </summary>
Public Class IndexerBoard
    Implements IDisposable

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function symlink Lib "libc" (ByVal target As String, ByVal link As String) As Integer
    Private Declare Function unlink Lib "libc" (ByVal path As String) As Integer
    Private Const O_RDWR_NOCTTY As Integer = &H102

    Private Shared ReadOnly Product As String = CStr(GetType(FormUI).GetField("c_strProductIndexer", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
    ''' <summary>First address and image file of each memory, in memTypes order.</summary>
    Private Shared ReadOnly Starts As Integer() = {&H801F000, &H803F000, 0}
    Private Shared ReadOnly Images As String() = {"code_flash.bin", "bmp_flash.bin", "eeprom.bin"}
    ''' <summary>Code flash 0x0801F000-0x0803EFFF, bitmap flash 0x0803F000-0x0807FFFF, EEPROM 0x0000-0xFFFF.</summary>
    Public ReadOnly Memories As Byte()() = {New Byte(&H1FFFF) {}, New Byte(&H40FFF) {}, New Byte(&HFFFF) {}}

    Private ReadOnly folder As String
    Private ReadOnly link As String
    Private ReadOnly master As Integer
    Private ReadOnly slave As Integer
    Private selected As Integer = -1
    Private base As Integer

    Public Sub New(ByVal link As String, ByVal folder As String)
        Me.link = link
        Me.folder = folder
        Directory.CreateDirectory(folder)
        For m = 0 To 2
            Dim image = Path.Combine(folder, Images(m))
            If File.Exists(image) Then File.ReadAllBytes(image).CopyTo(Memories(m), 0) Else EraseMemory(m)
        Next
        master = posix_openpt(O_RDWR_NOCTTY)
        grantpt(master)
        unlockpt(master)
        Dim slaveName = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(master))
        ' Held open, or reads on the master fail once the program closes the port.
        slave = open(slaveName, O_RDWR_NOCTTY)
        unlink(link)
        If symlink(slaveName, link) <> 0 Then Throw New IOException("Cannot link " & link & " to " & slaveName)
        Dim reader As New Thread(AddressOf Serve) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub EraseMemory(ByVal m As Integer)
        For i = 0 To Memories(m).Length - 1
            Memories(m)(i) = &HFF
        Next
    End Sub

    ''' <summary>Collects records (":" length, offset, type, data, checksum), skipping the 0x03 bytes.</summary>
    Private Sub Serve()
        Dim buffer(255) As Byte
        Dim record As New System.Text.StringBuilder()
        Dim length As Integer
        Do
            Dim count = CInt(read(master, buffer, New IntPtr(buffer.Length)))
            If count <= 0 Then Exit Do
            For i = 0 To count - 1
                If buffer(i) = AscW(":") Then record.Clear()
                If buffer(i) = 3 OrElse (record.Length = 0 AndAlso buffer(i) <> AscW(":")) Then Continue For
                record.Append(ChrW(buffer(i)))
                If record.Length = 3 Then Integer.TryParse(record.ToString(1, 2), Globalization.NumberStyles.HexNumber, Nothing, length)
                If record.Length = 11 + 2 * length Then
                    Answer(record.ToString())
                    record.Clear()
                End If
            Next
        Loop
        close(master)
    End Sub

    Private Sub Answer(ByVal record As String)
        Dim bytes As Byte()
        Try
            bytes = Enumerable.Range(0, record.Length \ 2).Select(Function(i) Convert.ToByte(record.Substring(1 + 2 * i, 2), 16)).ToArray()
        Catch ex As FormatException
            Send(FormUI.recTypes.NACK_CRC)
            Return
        End Try
        If (bytes.Sum(Function(b) CInt(b)) And &HFF) <> 0 Then
            Send(FormUI.recTypes.NACK_CRC)
            Return
        End If
        Dim offset = bytes(1) * 256 + bytes(2)
        Dim data = bytes.Skip(4).Take(bytes(0)).ToArray()
        Select Case bytes(3)
            Case FormUI.recTypes.REC_PRODUCT
                ' The query has no data and is answered with the product string; a file's header is only ACKed.
                Send(FormUI.recTypes.ACK, 0, If(data.Length = 0, System.Text.Encoding.ASCII.GetBytes(Product), Nothing))
            Case FormUI.recTypes.REC_MEMtype
                If data(0) >= FormUI.memTypes.MEM_TOOMANY Then
                    Send(FormUI.recTypes.NACK_MEMTYPE)
                    Return
                End If
                selected = data(0)
                base = 0
                Send(FormUI.recTypes.ACK)
            Case FormUI.recTypes.REC_WRITE_OPEN
                If data(0) = &HFF AndAlso selected >= 0 AndAlso selected <> FormUI.memTypes.MEM_EEPROM Then
                    EraseMemory(selected)
                    For busy = 1 To 2
                        Thread.Sleep(1000)
                        Send(FormUI.recTypes.ACK_NULL)
                    Next
                    Thread.Sleep(1000)
                End If
                Send(FormUI.recTypes.ACK)
            Case FormUI.recTypes.REC_EXTD_LIN_ADDRS
                base = (data(0) * 256 + data(1)) << 16
                Send(FormUI.recTypes.ACK)
            Case FormUI.recTypes.REC_EXTD_SEG_ADDRS
                base = (data(0) * 256 + data(1)) * 16
                Send(FormUI.recTypes.ACK)
            Case FormUI.recTypes.REC_START_SEG_ADDRS, FormUI.recTypes.REC_START_LIN_ADDRS
                Send(FormUI.recTypes.ACK)
            Case FormUI.recTypes.REC_DATA
                Dim at = base + offset - If(selected < 0, 0, Starts(selected))
                If selected < 0 OrElse at < 0 OrElse at + data.Length > Memories(selected).Length Then
                    Send(FormUI.recTypes.NACK_WRITE_ADDR)
                    Return
                End If
                data.CopyTo(Memories(selected), at)
                Send(FormUI.recTypes.ACK)
            Case FormUI.recTypes.REC_READ
                Send(FormUI.recTypes.REC_DATA, offset, Memories(FormUI.memTypes.MEM_EEPROM).Skip(offset).Take(data(0)).ToArray())
            Case FormUI.recTypes.REC_EOF
                For m = 0 To 2
                    File.WriteAllBytes(Path.Combine(folder, Images(m)), Memories(m))
                Next
                Send(FormUI.recTypes.ACK)
            Case Else
                Send(FormUI.recTypes.NACK_BADTYPE)
        End Select
    End Sub

    Private Sub Send(ByVal type As Integer, Optional ByVal offset As Integer = 0, Optional ByVal data As Byte() = Nothing)
        Dim bytes As New List(Of Byte) From {CByte(If(data Is Nothing, 0, data.Length)), CByte(offset >> 8), CByte(offset And &HFF), CByte(type)}
        If data IsNot Nothing Then bytes.AddRange(data)
        bytes.Add(CByte(-bytes.Sum(Function(b) CInt(b)) And &HFF))
        Dim raw = System.Text.Encoding.ASCII.GetBytes(":" & String.Concat(bytes.Select(Function(b) b.ToString("X2"))))
        write(master, raw, New IntPtr(raw.Length))
    End Sub

    ''' <summary>Removes the link and lets go of the pseudo-terminal once the program has closed it too.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        unlink(link)
        close(slave)
    End Sub

End Class
