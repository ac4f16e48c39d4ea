' Drives a serial link to a device that speaks Intel HEX style records. It sends HEX files to the
' device section by section, and it restores configuration and pocket-name data into the device
' EEPROM from a HEX file. Each menu action starts one worker thread, and only after ThreadsClear
' confirms no worker is alive, because all workers share the out_ and in_ record fields, the
' g_eeprom image, g_fileReader and the single serial port. A worker builds a record in the out_
' fields, BuildOutstring formats it with a checksum, and TxRecord sends it and spins until
' SerialPort1_DataReceived has parsed a whole reply into the in_ fields and raised in_HexRecord.
' Timer events only raise flags that workers poll, UI updates go through Invoke wrappers, and
' setting shutdown makes every wait and transfer loop return.
Option Explicit On
Option Strict On

Public Class FormUI

    Private Const c_intAPPstartAddrs As Integer = &H801F000
    Private Const c_intBMPstartAddrs As Integer = &H803F000
    Private Const c_intTOPflashAddrs As Integer = &H8080000
    ''' <summary>
    ''' Compared with the device's reply to the product query record, read as characters; any
    ''' mismatch aborts a download before the file is opened.
    ''' </summary>
    Private Const c_strProductIndexer As String = "396-0600-1"

    ''' <summary>
    ''' Sets the size of the pocket list in frmUI_Load, which puts ALL ahead of pockets 1 to 32.
    ''' </summary>
    Private Const c_intNumberOfPockets As Integer = 32
    Private Const c_intNumberOfCrucibleTypes As Integer = 4
    ''' <summary>
    ''' The names region spans 0x8000 to 0xBFFF in four 0x1000 regions. Each name slot is 0x80
    ''' bytes, so one region holds exactly 32 slots, one per pocket.
    ''' </summary>
    Private Const c_intNamesDataAddress As Integer = &H8000
    Private Const c_intNamesDataLength As Integer = &H4000
    Private Const c_intNameDataLength As Integer = &H80
    ''' <summary>
    ''' System data is kept in two blocks, 0x00-0x7F and 0x84-0xFF (0x84 + 0x7C = 0x100). The four
    ''' bytes 0x80-0x83 between them are never sent, and LoadEEPROMfromHEXfile rejects data records
    ''' that start there.
    ''' </summary>
    Private Const c_intSystem1DataAddress As Integer = 0
    Private Const c_intSystem1DataLength As Integer = &H80
    Private Const c_intSystem2DataAddress As Integer = &H84
    Private Const c_intSystem2DataLength As Integer = &H7C

    Private Const c_intEEPROMsize As Integer = &H10000
    ''' <summary>
    ''' Largest number of data bytes per generated record. Records are also cut at 16-byte address
    ''' boundaries, so a record starting mid-line is shorter.
    ''' </summary>
    Private Const c_intRecordLength As Integer = 16
    ''' <summary>
    ''' Fixed records sent as they are, bypassing BuildOutstring. The first goes out before the
    ''' first block of every restore and the second after the last block, and SendStrLine requires
    ''' an ACK for each.
    ''' </summary>
    Private Const c_strMemTypeRecord As String = ":01000080027D"
    Private Const c_strEndRecord As String = ":00000001FF"

    ''' <summary>
    ''' Set by a click handler before its worker starts and read by that worker. g_fileWriter must
    ''' already be open when SaveEEPROM or UploadEEPROMdisk runs.
    ''' </summary>
    Private g_strFileName As String
    Private g_fileWriter As System.IO.StreamWriter
    Private g_fileReader As System.IO.StreamReader

    ''' <summary>
    ''' shutdown is only ever set, by CloseForm, and every worker wait and transfer loop polls it
    ''' and leaves. The two timeout flags are raised by timer threads and cleared and polled by
    ''' workers.
    ''' </summary>
    Private shutdown As Boolean = False
    Private coms_timeout As Boolean = False
    Private dot_timeout As Boolean = False

    ''' <summary>
    ''' Written only by SerialPort1_DataReceived when a record's last checksum digit arrives.
    ''' Workers read them after TxRecord returns True or the erase wait sees in_HexRecord.
    ''' in_strHexRecord holds the record text as received, colon included.
    ''' </summary>
    Private in_data_buff(256) As Integer
    Private in_load_offset As Integer
    Private in_checksum As Integer
    Private checksum_in As Integer
    Private in_record_type As Integer
    Private in_record_length As Integer
    Private in_strHexRecord As String = ""
    Private in_HexRecord As Boolean = False
    ''' <summary>
    ''' Staging area for an outgoing record. BuildOutBuff and BuildDataHexRecord fill it from file
    ''' text, the EEPROM loops fill it from g_eeprom, and BuildOutstring formats it. The 257-element
    ''' buffer fits any length a two-digit length field allows (0 to 255).
    ''' </summary>
    Private out_data_buff(256) As Integer
    Private out_load_offset As Integer
    Private checksum_out As Integer
    Private out_record_type As Integer
    Private out_record_length As Integer
    ''' <summary>
    ''' Working image of the device EEPROM, indexed by device address. The upper bound is inclusive,
    ''' so it has 0x10001 elements. It persists between actions: restore workers preset their
    ''' regions to 0xFF, LoadEEPROMfromHEXfile overlays the file, and DownloadEEPROM sends regions
    ''' back out.
    ''' </summary>
    Private g_eeprom(c_intEEPROMsize) As Integer
    ''' <summary>
    ''' Segment base from the latest extended segment address record. It is multiplied by 16 when
    ''' forming a data address.
    ''' </summary>
    Private g_intAddrsUSBA As Integer
    ''' <summary>
    ''' g_intLineCount is the progress divisor for one whole restore and must be nonzero.
    ''' g_intLineCounter is reset once per restore, not per block, so the bar keeps rising across
    ''' blocks.
    ''' </summary>
    Private g_intLineCount As Integer
    Private g_intLineCounter As Integer
    ''' <summary>
    ''' Inputs read by DownloadEEPROM and the upload functions. Callers set both before each call.
    ''' </summary>
    Private g_intStartAddrs As Integer
    Private g_intBlockSize As Integer
    ''' <summary>
    ''' Pocket chosen for a name restore: -1 for ALL, otherwise 0 to 31.
    ''' </summary>
    Private g_intRestorePocket As Integer

    ''' <summary>
    ''' Both timers are set up in frmUI_Load as one-shot timers. Their Elapsed events run on a pool
    ''' thread and only raise a flag.
    ''' </summary>
    Private DotTimer As New System.Timers.Timer
    Private COMStimeoutTimer As New System.Timers.Timer
    ''' <summary>
    ''' Created unstarted so that ThreadsClear can query them before any action has run. An
    ''' unstarted thread is not alive.
    ''' </summary>
    Private UpdateSoftware As New System.Threading.Thread(AddressOf UpdateSoftwareTarget)
    Private FullBackup As New System.Threading.Thread(AddressOf FullBackupTarget)
    Private RestoreFull As New System.Threading.Thread(AddressOf RestoreFullTarget)
    Private RestoreName As New System.Threading.Thread(AddressOf RestoreNameTarget)
    Private RestoreConfig As New System.Threading.Thread(AddressOf RestoreConfigTarget)

    ''' <summary>
    ''' Each delegate matches one UI helper below, so that helper can re-invoke itself on the UI
    ''' thread.
    ''' </summary>
    Public Delegate Sub ProgressCallback(ByVal value As Integer)
    Public Delegate Sub ClearInfoMessageCallback()
    Public Delegate Sub InfoMessageCallback(ByVal msg As String)
    Public Delegate Sub AppendInfoCallback(ByVal msg As String)
    Public Delegate Sub ComMessageCallback(ByVal msg As String)
    ''' <summary>
    ''' One state per character of an incoming record. The _1 states take the high hex digit and the
    ''' _0 states the low one, and LOAD_OFFSET_3 to LOAD_OFFSET_0 take the four address digits from
    ''' most to least significant.
    ''' </summary>
    Enum ihexTstates
        SEARCH_HEADER
        RECLEN_1
        RECLEN_0
        LOAD_OFFSET_3
        LOAD_OFFSET_2
        LOAD_OFFSET_1
        LOAD_OFFSET_0
        RECTYPE_1
        RECTYPE_0
        DATA_1
        DATA_0
        CHKSUM_1
        CHKSUM_0
    End Enum
    ''' <summary>
    ''' Values are the memory code carried in a 0x80 record's first data byte. MEM_TOOMANY (3) only
    ''' serves as a bound: a code of 3 or more is rejected, and a file may hold at most three
    ''' sections.
    ''' </summary>
    Enum memTypes
        MEM_STM_CODE_FLASH
        MEM_STM_BMP_FLASH
        MEM_EEPROM
        MEM_TOOMANY
    End Enum
    ''' <summary>
    ''' Values 0 to 5 are the standard Intel HEX types. Each member after an explicit value counts
    ''' up by one, so REC_READ is 0x84, NACK_CRC is 0xC1 and NACK_EEPROM_ACK is 0xC9. Abort messages
    ''' print in_record_type in decimal, so a NACK_CRC reply shows as 193.
    ''' </summary>
    Enum recTypes
        REC_DATA = 0
        REC_EOF = 1
        REC_EXTD_SEG_ADDRS = 2
        REC_START_SEG_ADDRS = 3
        REC_EXTD_LIN_ADDRS = 4
        REC_START_LIN_ADDRS = 5
        REC_MEMtype = &H80
        REC_WRITE_OPEN
        REC_WRITE_CLOSE
        REC_READ_OPEN
        REC_READ
        REC_READ_CLOSE
        '
        REC_PRODUCT = &HBF
        '
        ACK = &HC0
        NACK_CRC
        NACK_BADTYPE
        NACK_MEMTYPE
        NACK_ERASE_HAL
        NACK_ERASE_VERIFY
        NACK_WRITE_HAL
        NACK_WRITE_VERIFY
        NACK_WRITE_ADDR
        NACK_EEPROM_ACK
        ACK_NULL = &HFF
    End Enum

    ''' <summary>
    ''' Closing the window by any route runs the same cleanup.
    ''' </summary>
    Private Sub frmUI_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        CloseForm()
    End Sub

    ''' <summary>
    ''' CloseForm runs here and then again from FormClosed, which Me.Close raises.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        CloseForm()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sets shutdown first so running workers leave their loops. It then disables and disposes both
    ''' timers and closes the port, ignoring errors. Finally it saves the selected port name, which
    ''' ComConnect falls back on at the next start.
    ''' </summary>
    Public Sub CloseForm()

        shutdown = True

        DotTimer.Enabled = False
        DotTimer.Dispose()

        COMStimeoutTimer.Enabled = False
        COMStimeoutTimer.Dispose()

        ' A failure while closing the port is swallowed so the port setting below is still saved.
        Try
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
                SerialPort1.Dispose()
            End If
        Catch ex As Exception
        End Try

        My.Settings.cbbToolStripCOMport = cbbToolStripCOMports.Text
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Timers are configured before ComConnect, so they are ready before any worker can start.
    ''' </summary>
    Private Sub frmUI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer

        ' DotTimer paces one erase dot per second, and COMStimeoutTimer allows 10 seconds for each
        ' reply. AutoReset False makes each fire once, and a worker re-arms it by setting Enabled
        ' again.
        DotTimer.Interval = 1000
        AddHandler DotTimer.Elapsed, AddressOf DotTimerEvent
        DotTimer.AutoReset = False
        DotTimer.Enabled = False

        COMStimeoutTimer.Interval = 10000
        AddHandler COMStimeoutTimer.Elapsed, AddressOf COMStimeoutTimerEvent
        COMStimeoutTimer.AutoReset = False
        COMStimeoutTimer.Enabled = False

        '
        cbbRestoreName.Items.Clear()
        ' Index 0 is ALL and index n is pocket n. RestoreNameOk_Click therefore maps SelectedIndex
        ' 0 to -1 and pocket n to n-1.
        cbbRestoreName.Items.Add("ALL")
        For i = 1 To c_intNumberOfPockets
            cbbRestoreName.Items.Add(i.ToString)
        Next
        cbbRestoreName.SelectedIndex = 0
        '
        ComFind()
        ' ComFind runs first because ComConnect accepts only a port name present in the refreshed
        ' list.
        ComConnect()

    End Sub

    ''' <summary>
    ''' Only raises dot_timeout. The erase wait loop appends the dot and re-enables the timer for
    ''' the next second.
    ''' </summary>
    Private Sub DotTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        dot_timeout = True
        DotTimer.Enabled = False

    End Sub

    ''' <summary>
    ''' Raises coms_timeout, which TxRecord and the erase wait loop poll in order to abort.
    ''' </summary>
    Private Sub COMStimeoutTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        coms_timeout = True
        COMStimeoutTimer.Enabled = False

    End Sub

    Private Sub FindPortsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindPortsToolStripMenuItem.Click
        ComFind()
    End Sub

    Private Sub ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectToolStripMenuItem.Click
        ComConnect()
    End Sub

    ''' <summary>
    ''' Rebuilds the port list from the serial port names the system currently reports.
    ''' </summary>
    Public Sub ComFind()
        Dim i As Integer
        '
        cbbToolStripCOMports.Items.Clear()
        For i = 0 To (My.Computer.Ports.SerialPortNames.Count - 1)
            cbbToolStripCOMports.Items.Add(My.Computer.Ports.SerialPortNames(i))
        Next
        '
    End Sub

    ''' <summary>
    ''' Takes the port from the combo box text, falling back on the saved setting, and rejects any
    ''' name not in the list. It reopens SerialPort1 on that name, clears both buffers and sends two
    ''' 0x03 bytes, the same pair every worker sends before its first record. Each failure only
    ''' updates the status label.
    ''' </summary>
    Public Sub ComConnect()
        Dim cbbCOMPorts_Text As String
        '
        cbbCOMPorts_Text = cbbToolStripCOMports.Text
        If (cbbCOMPorts_Text <> "") Then cbbToolStripCOMports.Text = cbbCOMPorts_Text
        If (cbbToolStripCOMports.Text = "") Then cbbToolStripCOMports.Text = My.Settings.cbbToolStripCOMport
        If (cbbToolStripCOMports.Text = "") Then
            ComMessage("COM port not selected.")
            Exit Sub
        End If
        '
        If (cbbToolStripCOMports.Items.IndexOf(cbbToolStripCOMports.Text) = (-1)) Then
            ComMessage("Invalid COM port.")
            Exit Sub
        End If
        '
        Try
            If (SerialPort1.IsOpen) Then
                SerialPort1.Close()
                SerialPort1.Dispose()
            End If
        Catch ex As Exception
            If (SerialPort1.PortName = cbbToolStripCOMports.Text) Then
                ComMessage(SerialPort1.PortName & " lost, not ready.")
                Exit Sub
            End If
        End Try
        '
        Try
            SerialPort1.PortName = cbbToolStripCOMports.Text
            SerialPort1.Open()
        Catch ex As Exception
            ComMessage(SerialPort1.PortName & " in use.")
            Exit Sub
        End Try
        ' Drops bytes queued before this connection, so old replies cannot be read as answers to
        ' new records.
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try
        ComMessage(SerialPort1.PortName & " ready.")
        '
    End Sub

    ''' <summary>
    ''' On a worker thread, Invoke runs this same method on the UI thread and waits for it, so the
    ''' label is only touched there. The helpers below follow the same pattern.
    ''' </summary>
    Private Sub ComMessage(ByVal msg As String)

        If Me.lblComMessage.InvokeRequired Then
            Dim d As New ComMessageCallback(AddressOf ComMessage)
            Me.Invoke(d, New Object() {(msg)})
        Else
            Me.lblComMessage.Text = msg
        End If

    End Sub

    ''' <summary>
    ''' Callers pass percentages from 0 to 100.
    ''' </summary>
    Private Sub Progress(ByVal value As Integer)

        If Me.ProgressBar.InvokeRequired Then
            Dim d As New ProgressCallback(AddressOf Progress)
            Me.Invoke(d, New Object() {value})
        Else
            Me.ProgressBar.Value = value
        End If

    End Sub

    Private Sub ClearInfoMessage()

        If Me.lblInfoMessage.InvokeRequired Then
            Dim d As New ClearInfoMessageCallback(AddressOf ClearInfoMessage)
            Me.Invoke(d)
        Else
            Me.lblInfoMessage.Text = ""
        End If

    End Sub

    Private Sub InfoMessage(ByVal msg As String)

        If Me.lblInfoMessage.InvokeRequired Then
            Dim d As New InfoMessageCallback(AddressOf InfoMessage)
            Me.Invoke(d, New Object() {msg})
        Else
            Me.lblInfoMessage.Text = msg
        End If

    End Sub

    ''' <summary>
    ''' Adds to the current text rather than replacing it. The erase wait uses this to grow a row of
    ''' dots after "Erasing .".
    ''' </summary>
    Private Sub AppendInfo(ByVal msg As String)

        If Me.lblInfoMessage.InvokeRequired Then
            Dim d As New AppendInfoCallback(AddressOf AppendInfo)
            Me.Invoke(d, New Object() {msg})
        Else
            Me.lblInfoMessage.Text &= msg
        End If

    End Sub

    ''' <summary>
    ''' Parses incoming bytes one character at a time with the ihexTstates machine. The state lives
    ''' in Static locals, so a record split across several events continues where the last event
    ''' stopped. When the second checksum digit arrives, the record is published into the in_
    ''' fields, in_HexRecord is raised and the parser returns to searching for a colon. The event
    ''' runs on a thread other than the UI thread.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Static in_data_buff_stl() As Integer = New Integer(256) {}
        Static in_data_buff_ctr_stl As Integer = 0
        Static load_offset_stl As Integer
        Static hexbyte_stl As Integer
        Static checksum_stl As Integer
        Static record_type_stl As Integer
        Static record_length_stl As Integer
        Static strHexRecord_stl As String = ""
        Static ihexTstate_stl As Integer = ihexTstates.SEARCH_HEADER
        Dim inbyte As Integer
        Dim idx As Integer
        Dim nibble As Integer
        '
        Try
            ' The upper bound is evaluated once, when the loop starts. Bytes that arrive later
            ' wait for the next event.
            For idx = 1 To SerialPort1.BytesToRead
                inbyte = SerialPort1.ReadByte()
                '
                If (strHexRecord_stl <> "") Then
                    strHexRecord_stl &= Chr(inbyte)
                End If
                '
                If (inbyte >= AscW("a")) Then
                    nibble = inbyte - 97 + 10
                ElseIf (inbyte >= AscW("A")) Then
                    nibble = inbyte - 65 + 10
                Else
                    nibble = inbyte - 48 + 0
                End If
                '
                Select Case ihexTstate_stl
                    '
                    Case ihexTstates.SEARCH_HEADER
                        ' Bytes before a colon are discarded, so anything between records is
                        ' skipped.
                        If (inbyte = AscW(":")) Then
                            strHexRecord_stl = ":"
                            ihexTstate_stl = ihexTstates.RECLEN_1
                        End If
                    Case ihexTstates.RECLEN_1
                        hexbyte_stl = 16 * nibble
                        ihexTstate_stl = ihexTstates.RECLEN_0
                    Case ihexTstates.RECLEN_0
                        hexbyte_stl += nibble
                        record_length_stl = hexbyte_stl
                        ' The length byte seeds the running sum, and each later byte pair is added
                        ' to it.
                        checksum_stl = hexbyte_stl
                        ihexTstate_stl = ihexTstates.LOAD_OFFSET_3
                    Case ihexTstates.LOAD_OFFSET_3
                        hexbyte_stl = 16 * nibble
                        ihexTstate_stl = ihexTstates.LOAD_OFFSET_2
                    Case ihexTstates.LOAD_OFFSET_2
                        hexbyte_stl += nibble
                        ' The high address byte is scaled by 256 and the low byte added. For
                        ' example, digits 8, 0, 1, 0 give 0x80 * 256 + 0x10 = 0x8010.
                        load_offset_stl = 256 * hexbyte_stl
                        checksum_stl += hexbyte_stl
                        ihexTstate_stl = ihexTstates.LOAD_OFFSET_1
                    Case ihexTstates.LOAD_OFFSET_1
                        hexbyte_stl = 16 * nibble
                        ihexTstate_stl = ihexTstates.LOAD_OFFSET_0
                    Case ihexTstates.LOAD_OFFSET_0
                        hexbyte_stl += nibble
                        load_offset_stl += hexbyte_stl
                        checksum_stl += hexbyte_stl
                        ihexTstate_stl = ihexTstates.RECTYPE_1
                    Case ihexTstates.RECTYPE_1
                        hexbyte_stl = 16 * nibble
                        ihexTstate_stl = ihexTstates.RECTYPE_0
                    Case ihexTstates.RECTYPE_0
                        hexbyte_stl += nibble
                        record_type_stl = hexbyte_stl
                        checksum_stl += hexbyte_stl
                        ' A zero-length record skips the data states and goes straight to the
                        ' checksum digits.
                        in_data_buff_ctr_stl = 0
                        If (record_length_stl = 0) Then
                            ihexTstate_stl = ihexTstates.CHKSUM_1
                        Else
                            ihexTstate_stl = ihexTstates.DATA_1
                        End If
                    Case ihexTstates.DATA_1
                        hexbyte_stl = 16 * nibble
                        ihexTstate_stl = ihexTstates.DATA_0
                    Case ihexTstates.DATA_0
                        hexbyte_stl += nibble
                        checksum_stl += hexbyte_stl
                        ' Bytes collect in the static buffer, so in_data_buff keeps the previous
                        ' complete record until this one ends.
                        in_data_buff_stl(in_data_buff_ctr_stl) = hexbyte_stl
                        in_data_buff_ctr_stl += 1
                        If (in_data_buff_ctr_stl = record_length_stl) Then
                            ihexTstate_stl = ihexTstates.CHKSUM_1
                        Else
                            ihexTstate_stl = ihexTstates.DATA_1
                        End If
                    Case ihexTstates.CHKSUM_1
                        hexbyte_stl = 16 * nibble
                        ihexTstate_stl = ihexTstates.CHKSUM_0
                    Case ihexTstates.CHKSUM_0
                        hexbyte_stl += nibble
                        ' Two's complement of the low byte of the sum. For example, bytes 01 and
                        ' 41 sum to 0x42, which gives 0xBE. The computed value goes to checksum_in
                        ' and the received digits to in_checksum.
                        checksum_stl = ((-checksum_stl) And &HFF)
                        checksum_in = checksum_stl
                        in_checksum = hexbyte_stl
                        in_record_length = record_length_stl
                        in_load_offset = load_offset_stl
                        in_record_type = record_type_stl
                        '
                        For in_data_buff_ctr_stl = 0 To record_length_stl
                            in_data_buff(in_data_buff_ctr_stl) = in_data_buff_stl(in_data_buff_ctr_stl)
                        Next
                        '
                        in_strHexRecord = strHexRecord_stl
                        ' Set after every other in_ field, so a worker polling this flag reads a
                        ' record that is already fully written.
                        in_HexRecord = True
                        '
                        strHexRecord_stl = ""
                        ihexTstate_stl = ihexTstates.SEARCH_HEADER
                    Case Else
                        ' Any unexpected state falls back to the header search.
                        ihexTstate_stl = ihexTstates.SEARCH_HEADER
                End Select
            Next
        Catch ex As Exception
            ' A read error clears the pending-record flag, but the parser state is kept.
            in_HexRecord = False
        End Try

    End Sub

    ''' <summary>
    ''' Sends one record and blocks the calling worker until a reply record arrives, 10 seconds pass
    ''' or shutdown is set. It clears in_HexRecord before writing so that only a reply to this
    ''' record ends the wait, and clears it again afterwards for the next call. On True the reply is
    ''' in the in_ fields, and the caller must still check in_record_type.
    ''' </summary>
    Private Function TxRecord(ByVal strRecord As String) As Boolean
        '
        in_HexRecord = False
        Try
            SerialPort1.Write(strRecord)
        Catch ex As Exception
            Return (False)
        End Try
        '
        coms_timeout = False
        ' Each call re-arms the one-shot timeout for a fresh 10 seconds.
        COMStimeoutTimer.Enabled = True
        '
        While (in_HexRecord = False)
            If shutdown Then
                Return (False)
            End If
            If coms_timeout Then
                Return (False)
            End If
            ' Sleep(0) only yields the rest of the time slice, so the loop polls without a fixed
            ' delay.
            System.Threading.Thread.Sleep(0) 'Sleep(milliseconds)
        End While
        '
        COMStimeoutTimer.Enabled = False
        '
        in_HexRecord = False
        '
        Return (True)

    End Function

    ''' <summary>
    ''' Runs only when no worker is alive and the port is open. The file name is stored before the
    ''' worker starts. A new Thread object is created because a finished thread cannot be started
    ''' again.
    ''' </summary>
    Private Sub UpdateIndexerSoftware_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateIndexerSoftware.Click
        '
        If Not ThreadsClear() Then Exit Sub
        If Not SerialPort1.IsOpen Then
            MsgBox("COM port to Indexer not open", , "")
            Exit Sub
        End If
        '
        If ofdDownloadFileName.ShowDialog() <> DialogResult.OK Then Exit Sub
        g_strFileName = ofdDownloadFileName.FileName
        If (System.IO.File.Exists(g_strFileName) = False) Then
            MsgBox("No Download HEX file selected", , "")
            Exit Sub
        End If
        '
        ClearInfoMessage()
        Progress(0)
        UpdateSoftware = New System.Threading.Thread(AddressOf UpdateSoftwareTarget)
        UpdateSoftware.Start()
        '
    End Sub

    ''' <summary>
    ''' Sends a HEX file to the device in two passes. The first pass only reads: it checks the
    ''' product header and counts data records per memory section. The second pass sends every
    ''' record through TxRecord, requires an ACK for each and drives the progress bar section by
    ''' section. ErrorExit reports a lost port, ErrorExit2 just returns, and any Exit Do lands on
    ''' the error-code message.
    ''' </summary>
    Private Sub UpdateSoftwareTarget()
        Dim sectionMemType As Integer()
        Dim eraseCount As Integer()
        Dim downloadCount As Integer()
        Dim memoryCount As Integer
        Dim x, y, sectionLines As Integer
        '
        sectionMemType = New Integer((memTypes.MEM_TOOMANY)) {}
        eraseCount = New Integer((memTypes.MEM_TOOMANY)) {}
        downloadCount = New Integer((memTypes.MEM_TOOMANY)) {}
        memoryCount = 0
        '
        Dim strLine As String
        Dim strFileProduct As String
        Dim strData As String
        Dim myMemType As Integer
        Dim merase As Boolean
        '
        For x = 1 To memTypes.MEM_TOOMANY
            sectionMemType(x) = 0
            eraseCount(x) = 0
            downloadCount(x) = 0
        Next
        '
        Try
            ' The two 0x03 bytes go out before the first record, as in ComConnect.
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            InfoMessage("Aborted - COM port timeout.")
            GoTo ErrorExit
        End Try
        '
        out_record_length = 0
        out_load_offset = 0
        out_record_type = recTypes.REC_PRODUCT
        strLine = BuildOutstring()
        If (TxRecord(strLine) = False) Then
            GoTo ErrorExit2
        End If
        If (in_record_type <> recTypes.ACK) Then
            InfoMessage("Aborted - Illegal record type.")
            GoTo ErrorExit2
        End If
        strFileProduct = ""
        strData = ""
        For x = 0 To (in_record_length - 1)
            strData = strData & Chr(in_data_buff(x))
        Next
        If (strData <> c_strProductIndexer) Then
            InfoMessage("Aborted - Target is not a sweep.")
            GoTo ErrorExit2
        End If
        '
        Dim lineCount As Integer
        '
        lineCount = 0
        g_fileReader = New System.IO.StreamReader(g_strFileName)
        ' First pass: nothing is sent. A shutdown leaves without any message.
        Do
            strLine = g_fileReader.ReadLine
            If (strLine Is Nothing) Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                If (memoryCount = 0) Then
                    InfoMessage("Aborted - No target memory specified.")
                    GoTo ErrorExit2
                End If
                Exit Do
            End If
            If (strLine.Length = 0) Then
                Continue Do
            End If
            ' Characters 8 and 9 of ":LLAAAATT..." hold the record type. "00" marks a data record,
            ' "BF" the product header, "80" a section start and "01" the end record.
            If (Mid$(strLine, 8, 2) = "00") Then
                '
                lineCount = (lineCount + 1)
                '
            End If
            ' Only one header is allowed, and it must come before any data record. Its data bytes
            ' become strFileProduct. BuildDataHexRecord throws on a bad hex pair, and the Catch
            ' below reports that.
            If (Mid$(strLine, 8, 2) = "BF") Then
                If (strFileProduct <> "") Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - More than one product header specified.")
                    GoTo ErrorExit2
                End If
                '
                Try
                    BuildDataHexRecord(strLine)
                    For y = 0 To (out_record_length - 1)
                        strFileProduct = (strFileProduct & Chr(out_data_buff(y)))
                    Next
                    If (lineCount <> 0) Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        InfoMessage("Aborted - Product header not first record.")
                        GoTo ErrorExit2
                    End If
                Catch ex As Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid product header.")
                    MsgBox(strLine)
                    GoTo ErrorExit2
                End Try
                '
            End If
            ' Each 0x80 record starts a section, and its first data byte (characters 10 and 11)
            ' selects the memory. eraseCount records how many data records came before the section
            ' and also closes the previous section's downloadCount.
            If (Mid$(strLine, 8, 2) = "80") Then
                memoryCount = (memoryCount + 1)
                If (memoryCount > memTypes.MEM_TOOMANY) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - More than three target memories specified.")
                    GoTo ErrorExit2
                End If
                '
                Try
                    sectionMemType(memoryCount) = System.Convert.ToInt32(Mid$(strLine, 10, 2), 16)
                Catch ex As Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid target memory specifier.")
                    GoTo ErrorExit2
                End Try
                If (sectionMemType(memoryCount) >= memTypes.MEM_TOOMANY) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid target memory specified.")
                    GoTo ErrorExit2
                End If
                ' Example: header, section 1 with 20 data records, section 2 with 5, then end.
                ' That gives eraseCount 0 and 20 and downloadCount 20 and 25, so the sections span
                ' 20 and 5 records.
                eraseCount(memoryCount) = lineCount
                If (memoryCount > 1) Then
                    downloadCount((memoryCount - 1)) = lineCount
                End If
                '
            End If
            ' The end record closes the count of the last section.
            If (Mid$(strLine, 8, 2) = "01") Then
                downloadCount(memoryCount) = lineCount
            End If
            If shutdown Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                Exit Sub
            End If
        Loop
        '
        memoryCount = 0
        sectionLines = 0
        lineCount = 0
        g_fileReader = New System.IO.StreamReader(g_strFileName)
        Do
            strLine = g_fileReader.ReadLine
            If (strLine Is Nothing) Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                InfoMessage("WARNING - No end record encountered.")
                GoTo ErrorExit2
            End If
            If (strLine.Length = 0) Then
                Continue Do
            End If
            ' An ACK to the end record completes the download. Any other reply type exits the loop
            ' into the error-code message.
            If (Mid$(strLine, 8, 2) = "01") Then
                '
                If (TxRecord(strLine) = False) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ErrorExit
                End If
                If (in_record_type <> recTypes.ACK) Then Exit Do
                '
                g_fileReader.Close()
                g_fileReader.Dispose()
                '
                InfoMessage("Complete.")
                GoTo ErrorExit2
                '
            End If
            If (Mid$(strLine, 8, 2) = "BF") Then
                ' strData holds the product string the device returned, and strFileProduct the one
                ' from the file's header, read in the first pass.
                If (strData <> strFileProduct) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Product headers not compatible.")
                    GoTo ErrorExit2
                End If
            End If
            ' Every record other than 0x80, including the product header and the data records,
            ' goes out through the Else branch below. A 0x80 record shows the memory name, resets
            ' section progress, is sent itself, and is followed by one of two fixed records and a
            ' wait.
            If (Mid$(strLine, 8, 2) = "80") Then
                memoryCount = (memoryCount + 1)
                myMemType = sectionMemType(memoryCount)
                Select Case myMemType
                    Case memTypes.MEM_STM_CODE_FLASH
                        InfoMessage("Application code FLASH.")
                    Case memTypes.MEM_STM_BMP_FLASH
                        InfoMessage("LCD bitmap data FLASH.")
                    Case memTypes.MEM_EEPROM
                        InfoMessage("Data EEPROM.")
                End Select
                System.Threading.Thread.Sleep(1000)
                '
                sectionLines = (downloadCount(memoryCount) - eraseCount(memoryCount))
                lineCount = 0
                Progress(0)
                '
                If (TxRecord(strLine) = False) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ErrorExit
                End If
                If (in_record_type <> recTypes.ACK) Then Exit Do
                '
                Select Case myMemType
                    Case memTypes.MEM_STM_CODE_FLASH
                        InfoMessage("Erasing .")
                        System.Threading.Thread.Sleep(1000)
                        merase = True
                    Case memTypes.MEM_STM_BMP_FLASH
                        InfoMessage("Erasing .")
                        System.Threading.Thread.Sleep(1000)
                        merase = True
                    Case memTypes.MEM_EEPROM
                        merase = False
                End Select
                ' The fixed record is written directly rather than through TxRecord, because the
                ' device may answer with a run of ACK_NULL records before its final reply.
                If (merase = True) Then
                    strLine = ":01000081FF7F"
                Else
                    strLine = ":01000081007E"
                End If
                Try
                    SerialPort1.Write(strLine)
                Catch ex As Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - COM port timeout.")
                    GoTo ErrorExit
                End Try
                '
                dot_timeout = False
                DotTimer.Enabled = True
                coms_timeout = False
                COMStimeoutTimer.Enabled = True
                Do
                    If (merase = True) Then
                        If (dot_timeout = True) Then
                            AppendInfo(".")
                            dot_timeout = False
                            DotTimer.Enabled = True
                        End If
                    End If
                    If (in_HexRecord = True) Then
                        If (in_record_type <> recTypes.ACK_NULL) Then
                            GoTo ErrorExit5
                        End If
                        in_HexRecord = False
                        COMStimeoutTimer.Enabled = False
                        coms_timeout = False
                        COMStimeoutTimer.Enabled = True
                    End If
                    If coms_timeout Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        InfoMessage("Aborted - COM port timeout.")
                        GoTo ErrorExit
                    End If
                    If (shutdown = True) Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        Exit Sub
                    End If
                    System.Threading.Thread.Sleep(0) 'Sleep(milliseconds)
                Loop
' Reached only from the wait above. The final reply must be ACK before data records may follow.
ErrorExit5:
                in_HexRecord = False
                If (in_record_type <> recTypes.ACK) Then Exit Do
                If (merase = True) Then
                    AppendInfo(" Done.")
                    System.Threading.Thread.Sleep(1000)
                End If
                InfoMessage("Downloading ...")
                System.Threading.Thread.Sleep(1000)
                '
            Else
                ' Each remaining record is sent unchanged and must be ACKed. Only data records
                ' advance the bar.
                If (TxRecord(strLine) = False) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ErrorExit
                End If
                If (in_record_type <> recTypes.ACK) Then Exit Do
                '
                If (Mid$(strLine, 8, 2) = "00") Then
                    lineCount = (lineCount + 1)
                    ' With sectionLines = 20, each data record moves the bar 5 percent. sectionLines is
                    ' nonzero for any section that holds data records.
                    Progress(((100 * lineCount) \ sectionLines))
                    ' When the section's last data record is sent, the bar is set to 100 and "
                    ' Done." is appended.
                    If (lineCount = sectionLines) Then
                        AppendInfo(" Done.")
                        Progress(100)
                        System.Threading.Thread.Sleep(1000)
                    End If
                End If
            End If
            If shutdown Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                Exit Sub
            End If
        Loop
        '
        InfoMessage(("Aborted - error code = " & in_record_type.ToString))
        g_fileReader.Close()
        g_fileReader.Dispose()
        GoTo ErrorExit2
        '
ErrorExit:

        ' Write failures and timeouts mark the port as lost, then fall through to the plain
        ' return.
        ComMessage(SerialPort1.PortName & " lost, not ready.")

ErrorExit2:

Return

    End Sub

    ''' <summary>
    ''' Applies the same checks as UpdateIndexerSoftware_Click, then starts FullBackupTarget on a
    ''' new thread.
    ''' </summary>
    Private Sub FullBackupToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FullBackupToolStripMenuItem.Click
        '
        If Not ThreadsClear() Then Exit Sub
        If Not SerialPort1.IsOpen Then
            MsgBox("COM port to Indexer not open", , "")
            Exit Sub
        End If
        '
        If ofdDownloadFileName.ShowDialog() <> DialogResult.OK Then Exit Sub
        g_strFileName = ofdDownloadFileName.FileName
        If (System.IO.File.Exists(g_strFileName) = False) Then
            MsgBox("No Full Backup HEX file selected", , "")
            Exit Sub
        End If
        '
        ClearInfoMessage()
        Progress(0)
        FullBackup = New System.Threading.Thread(AddressOf FullBackupTarget)
        FullBackup.Start()
        '
    End Sub

    ''' <summary>
    ''' Performs the same two-pass HEX download as UpdateSoftwareTarget, step for step: it reads the
    ''' chosen file and sends its records to the device, writing nothing to disk. A change to either
    ''' routine usually belongs in both.
    ''' </summary>
    Private Sub FullBackupTarget()
        Dim sectionMemType As Integer()
        Dim eraseCount As Integer()
        Dim downloadCount As Integer()
        Dim memoryCount As Integer
        Dim x, y, sectionLines As Integer
        '
        sectionMemType = New Integer((memTypes.MEM_TOOMANY)) {}
        eraseCount = New Integer((memTypes.MEM_TOOMANY)) {}
        downloadCount = New Integer((memTypes.MEM_TOOMANY)) {}
        memoryCount = 0
        '
        Dim strLine As String
        Dim strFileProduct As String
        Dim strData As String
        Dim myMemType As Integer
        Dim merase As Boolean
        '
        For x = 1 To memTypes.MEM_TOOMANY
            sectionMemType(x) = 0
            eraseCount(x) = 0
            downloadCount(x) = 0
        Next
        '
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            InfoMessage("Aborted - COM port timeout.")
            GoTo ErrorExit
        End Try
        '
        out_record_length = 0
        out_load_offset = 0
        out_record_type = recTypes.REC_PRODUCT
        ' Same product query as in UpdateSoftwareTarget. The reply text must match
        ' c_strProductIndexer.
        strLine = BuildOutstring()
        If (TxRecord(strLine) = False) Then
            GoTo ErrorExit2
        End If
        If (in_record_type <> recTypes.ACK) Then
            InfoMessage("Aborted - Illegal record type.")
            GoTo ErrorExit2
        End If
        strFileProduct = ""
        strData = ""
        For x = 0 To (in_record_length - 1)
            strData = strData & Chr(in_data_buff(x))
        Next
        If (strData <> c_strProductIndexer) Then
            InfoMessage("Aborted - Target is not a sweep.")
            GoTo ErrorExit2
        End If
        '
        Dim lineCount As Integer
        '
        lineCount = 0
        g_fileReader = New System.IO.StreamReader(g_strFileName)
        Do
            strLine = g_fileReader.ReadLine
            If (strLine Is Nothing) Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                If (memoryCount = 0) Then
                    InfoMessage("Aborted - No target memory specified.")
                    GoTo ErrorExit2
                End If
                Exit Do
            End If
            If (strLine.Length = 0) Then
                Continue Do
            End If
            If (Mid$(strLine, 8, 2) = "00") Then
                '
                lineCount = (lineCount + 1)
                '
            End If
            If (Mid$(strLine, 8, 2) = "BF") Then
                If (strFileProduct <> "") Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - More than one product header specified.")
                    GoTo ErrorExit2
                End If
                '
                Try
                    BuildDataHexRecord(strLine)
                    For y = 0 To (out_record_length - 1)
                        strFileProduct = (strFileProduct & Chr(out_data_buff(y)))
                    Next
                    If (lineCount <> 0) Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        InfoMessage("Aborted - Product header not first record.")
                        GoTo ErrorExit2
                    End If
                Catch ex As Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid product header.")
                    MsgBox(strLine)
                    GoTo ErrorExit2
                End Try
                '
            End If
            ' Section bookkeeping as in UpdateSoftwareTarget: eraseCount and downloadCount bracket
            ' each section's data records.
            If (Mid$(strLine, 8, 2) = "80") Then
                memoryCount = (memoryCount + 1)
                If (memoryCount > memTypes.MEM_TOOMANY) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - More than three target memories specified.")
                    GoTo ErrorExit2
                End If
                '
                Try
                    sectionMemType(memoryCount) = System.Convert.ToInt32(Mid$(strLine, 10, 2), 16)
                Catch ex As Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid target memory specifier.")
                    GoTo ErrorExit2
                End Try
                If (sectionMemType(memoryCount) >= memTypes.MEM_TOOMANY) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid target memory specified.")
                    GoTo ErrorExit2
                End If
                eraseCount(memoryCount) = lineCount
                If (memoryCount > 1) Then
                    downloadCount((memoryCount - 1)) = lineCount
                End If
                '
            End If
            If (Mid$(strLine, 8, 2) = "01") Then
                downloadCount(memoryCount) = lineCount
            End If
            If shutdown Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                Exit Sub
            End If
        Loop
        '
        memoryCount = 0
        sectionLines = 0
        lineCount = 0
        g_fileReader = New System.IO.StreamReader(g_strFileName)
        Do
            strLine = g_fileReader.ReadLine
            If (strLine Is Nothing) Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                InfoMessage("WARNING - No end record encountered.")
                GoTo ErrorExit2
            End If
            If (strLine.Length = 0) Then
                Continue Do
            End If
            If (Mid$(strLine, 8, 2) = "01") Then
                '
                If (TxRecord(strLine) = False) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ErrorExit
                End If
                If (in_record_type <> recTypes.ACK) Then Exit Do
                '
                g_fileReader.Close()
                g_fileReader.Dispose()
                '
                InfoMessage("Complete.")
                GoTo ErrorExit2
                '
            End If
            If (Mid$(strLine, 8, 2) = "BF") Then
                If (strData <> strFileProduct) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Product headers not compatible.")
                    GoTo ErrorExit2
                End If
            End If
            If (Mid$(strLine, 8, 2) = "80") Then
                memoryCount = (memoryCount + 1)
                myMemType = sectionMemType(memoryCount)
                Select Case myMemType
                    Case memTypes.MEM_STM_CODE_FLASH
                        InfoMessage("Application code FLASH.")
                    Case memTypes.MEM_STM_BMP_FLASH
                        InfoMessage("LCD bitmap data FLASH.")
                    Case memTypes.MEM_EEPROM
                        InfoMessage("Data EEPROM.")
                End Select
                System.Threading.Thread.Sleep(1000)
                '
                sectionLines = (downloadCount(memoryCount) - eraseCount(memoryCount))
                lineCount = 0
                Progress(0)
                '
                If (TxRecord(strLine) = False) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ErrorExit
                End If
                If (in_record_type <> recTypes.ACK) Then Exit Do
                '
                Select Case myMemType
                    Case memTypes.MEM_STM_CODE_FLASH
                        InfoMessage("Erasing .")
                        System.Threading.Thread.Sleep(1000)
                        merase = True
                    Case memTypes.MEM_STM_BMP_FLASH
                        InfoMessage("Erasing .")
                        System.Threading.Thread.Sleep(1000)
                        merase = True
                    Case memTypes.MEM_EEPROM
                        merase = False
                End Select
                If (merase = True) Then
                    strLine = ":01000081FF7F"
                Else
                    strLine = ":01000081007E"
                End If
                Try
                    SerialPort1.Write(strLine)
                Catch ex As Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - COM port timeout.")
                    GoTo ErrorExit
                End Try
                '
                dot_timeout = False
                DotTimer.Enabled = True
                coms_timeout = False
                COMStimeoutTimer.Enabled = True
                ' Same erase wait: ACK_NULL replies restart the timeout, and dots are drawn only
                ' while erasing.
                Do
                    If (merase = True) Then
                        If (dot_timeout = True) Then
                            AppendInfo(".")
                            dot_timeout = False
                            DotTimer.Enabled = True
                        End If
                    End If
                    If (in_HexRecord = True) Then
                        If (in_record_type <> recTypes.ACK_NULL) Then
                            GoTo ErrorExit5
                        End If
                        in_HexRecord = False
                        COMStimeoutTimer.Enabled = False
                        coms_timeout = False
                        COMStimeoutTimer.Enabled = True
                    End If
                    If coms_timeout Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        InfoMessage("Aborted - COM port timeout.")
                        GoTo ErrorExit
                    End If
                    If (shutdown = True) Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        Exit Sub
                    End If
                    System.Threading.Thread.Sleep(0) 'Sleep(milliseconds)
                Loop
ErrorExit5:
                in_HexRecord = False
                If (in_record_type <> recTypes.ACK) Then Exit Do
                If (merase = True) Then
                    AppendInfo(" Done.")
                    System.Threading.Thread.Sleep(1000)
                End If
                InfoMessage("Downloading ...")
                System.Threading.Thread.Sleep(1000)
                '
            Else
                If (TxRecord(strLine) = False) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ErrorExit
                End If
                If (in_record_type <> recTypes.ACK) Then Exit Do
                '
                If (Mid$(strLine, 8, 2) = "00") Then
                    lineCount = (lineCount + 1)
                    Progress(((100 * lineCount) \ sectionLines))
                    If (lineCount = sectionLines) Then
                        AppendInfo(" Done.")
                        Progress(100)
                        System.Threading.Thread.Sleep(1000)
                    End If
                End If
            End If
            If shutdown Then
                g_fileReader.Close()
                g_fileReader.Dispose()
                Exit Sub
            End If
        Loop
        '
        InfoMessage(("Aborted - error code = " & in_record_type.ToString))
        g_fileReader.Close()
        g_fileReader.Dispose()
        GoTo ErrorExit2
        '
ErrorExit:

        ComMessage(SerialPort1.PortName & " lost, not ready.")

ErrorExit2:

Return

    End Sub

    ''' <summary>
    ''' Opens the backup file dialog rather than the download dialog, then starts RestoreFullTarget.
    ''' </summary>
    Private Sub FullRestoreToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FullRestoreToolStripMenuItem.Click
        '
        If Not ThreadsClear() Then Exit Sub
        If Not SerialPort1.IsOpen Then
            MsgBox("COM port to Indexer not open", , "")
            Exit Sub
        End If
        '
        If ofdBackupFileName.ShowDialog() <> DialogResult.OK Then Exit Sub
        g_strFileName = ofdBackupFileName.FileName
        If (System.IO.File.Exists(g_strFileName) = False) Then
            MsgBox("No restore .backup file selected", , "")
            Exit Sub
        End If
        '
        ClearInfoMessage()
        Progress(0)
        RestoreFull = New System.Threading.Thread(AddressOf RestoreFullTarget)
        RestoreFull.Start()
        '
    End Sub

    ''' <summary>
    ''' Restores both system blocks and the whole names region from the EEPROM section of a HEX
    ''' file, then sends them as data records between the two fixed records.
    ''' </summary>
    Private Sub RestoreFullTarget()
        Dim i As Integer
        Dim strError As String

        ' g_eeprom keeps data from earlier actions. Presetting these regions to 0xFF means any
        ' byte the file leaves out is sent as 0xFF instead.
        For i = c_intSystem1DataAddress To &H7F
            g_eeprom(i) = &HFF
        Next i
        For i = c_intSystem2DataAddress To &HFF
            g_eeprom(i) = &HFF
        Next i
        For i = c_intNamesDataAddress To &HBFFF
            g_eeprom(i) = &HFF
        Next i
        strError = LoadEEPROMfromHEXfile()
        If (strError <> "") Then
            InfoMessage("Aborted - " & strError)
            GoTo ErrorExit
        End If
        ' A shutdown during loading returns an empty string, so shutdown is checked separately
        ' before sending.
        If shutdown Then Exit Sub
        InfoMessage("Downloading ...")
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            InfoMessage("Aborted - COM port timeout.")
            GoTo ErrorExit2
        End Try
        If (SendStrLine(c_strMemTypeRecord) = False) Then Exit Sub
        ' configuration .. 9 including the null byte followed by 2 carriage returns
        g_intLineCount = 9
        g_intLineCount = g_intLineCount + 2 * 4
        ' names
        g_intLineCount = g_intLineCount + c_intNamesDataLength \ c_intRecordLength
        ' Total: 9 + 8 + 1024 = 1041. The blocks below send 8 + 8 + 1024 = 1040 records, so the
        ' bar stands at 100 * 1040 \ 1041 = 99 until Progress(100).
        g_intLineCounter = 0
        ' Blocks are sent in the order 0x00-0x7F, 0x84-0xFF, 0x8000-0xBFFF. The second block
        ' starts with a 12-byte record at 0x84.
        g_intStartAddrs = c_intSystem1DataAddress
        g_intBlockSize = c_intSystem1DataLength
        If (DownloadEEPROM() = False) Then Exit Sub
        g_intStartAddrs = c_intSystem2DataAddress
        g_intBlockSize = c_intSystem2DataLength
        If (DownloadEEPROM() = False) Then Exit Sub
        g_intStartAddrs = c_intNamesDataAddress
        g_intBlockSize = c_intNamesDataLength
        If (DownloadEEPROM() = False) Then Exit Sub
        Progress(100)
        AppendInfo(" Done.")

        ' The end record is sent only after all blocks are ACKed.
        If (SendStrLine(c_strEndRecord) = False) Then Exit Sub
        InfoMessage("Full restore complete.")

        Exit Sub

' ErrorExit follows a load error, whose message is already shown. ErrorExit2 also marks the port
' lost.
ErrorExit:
        Exit Sub

ErrorExit2:
        ComMessage(SerialPort1.PortName & " lost, not ready.")
        Exit Sub

    End Sub

    Private Sub RestoreNameOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RestoreNameOk.Click

        If Not ThreadsClear() Then Exit Sub
        If Not SerialPort1.IsOpen Then
            MsgBox("COM port to Indexer not open", , "")
            Exit Sub
        End If
        '
        If ofdBackupFileName.ShowDialog() <> DialogResult.OK Then Exit Sub
        g_strFileName = ofdBackupFileName.FileName
        If (System.IO.File.Exists(g_strFileName) = False) Then
            MsgBox("No full restore .backup file selected", , "")
            Exit Sub
        End If
        '
        g_intRestorePocket = (cbbRestoreName.SelectedIndex - 1)
        ClearInfoMessage()
        Progress(0)
        RestoreName = New System.Threading.Thread(AddressOf RestoreNameTarget)
        RestoreName.Start()
        '
    End Sub

    ''' <summary>
    ''' Restores either all pocket names or one pocket's four name slots from the EEPROM section of
    ''' a HEX file.
    ''' </summary>
    Private Sub RestoreNameTarget()
        Dim i As Integer
        Dim strError As String

        ' Only the names region is preset. System bytes loaded from the file stay in g_eeprom but
        ' are not sent here.
        For i = c_intNamesDataAddress To &HBFFF
            g_eeprom(i) = &HFF
        Next i
        strError = LoadEEPROMfromHEXfile()
        If (strError <> "") Then
            InfoMessage("Aborted - " & strError)
            GoTo ErrorExit
        End If
        If shutdown Then Exit Sub
        InfoMessage("Downloading ...")
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            InfoMessage("Aborted - COM port timeout.")
            GoTo ErrorExit2
        End Try
        If (SendStrLine(c_strMemTypeRecord) = False) Then Exit Sub
        ' ALL sends 0x4000 \ 16 = 1024 records. One pocket sends four 0x80-byte slots of 8 records
        ' each, 32 in all; the expression 4 * 0x80 \ 16 gives that because * binds before \.
        If (g_intRestorePocket < 0) Then
            g_intLineCount = (c_intNamesDataLength \ c_intRecordLength)
        Else
            g_intLineCount = (4 * c_intNameDataLength \ c_intRecordLength)
        End If
        g_intLineCounter = 0
        If (g_intRestorePocket < 0) Then
            g_intStartAddrs = c_intNamesDataAddress
            g_intBlockSize = c_intNamesDataLength
            If (DownloadEEPROM() = False) Then Exit Sub
        Else
            ' Each 0x1000 region holds 32 slots of 0x80 bytes, one per pocket. For example, pocket
            ' 3 (index 2) starts at 0x8100 here, and at 0x9100, 0xA100 and 0xB100 below.
            g_intStartAddrs = (c_intNamesDataAddress + (c_intNameDataLength * g_intRestorePocket))
            g_intBlockSize = c_intNameDataLength
            If (DownloadEEPROM() = False) Then Exit Sub
            g_intStartAddrs = (&H9000 + (c_intNameDataLength * g_intRestorePocket))
            g_intBlockSize = c_intNameDataLength
            If (DownloadEEPROM() = False) Then Exit Sub
            g_intStartAddrs = (&HA000 + (c_intNameDataLength * g_intRestorePocket))
            g_intBlockSize = c_intNameDataLength
            If (DownloadEEPROM() = False) Then Exit Sub
            g_intStartAddrs = (&HB000 + (c_intNameDataLength * g_intRestorePocket))
            g_intBlockSize = c_intNameDataLength
            If (DownloadEEPROM() = False) Then Exit Sub
        End If
        Progress(100)
        AppendInfo(" Done.")

        If (SendStrLine(c_strEndRecord) = False) Then Exit Sub
        ' The completion message depends only on whether ALL was chosen.
        If (g_intRestorePocket < 0) Then
            InfoMessage("Names restore complete.")
        Else
            InfoMessage("Name restore complete.")
        End If

        Exit Sub

ErrorExit:
        Exit Sub

ErrorExit2:
        ComMessage(SerialPort1.PortName & " lost, not ready.")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Same checks and dialog as the full restore, then starts RestoreConfigTarget.
    ''' </summary>
    Private Sub RestoreConfigToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RestoreConfigToolStripMenuItem.Click
        '
        If Not ThreadsClear() Then Exit Sub
        If Not SerialPort1.IsOpen Then
            MsgBox("COM port to Indexer not open", , "")
            Exit Sub
        End If
        '
        If ofdBackupFileName.ShowDialog() <> DialogResult.OK Then Exit Sub
        g_strFileName = ofdBackupFileName.FileName
        If (System.IO.File.Exists(g_strFileName) = False) Then
            MsgBox("No restore .backup file selected", , "")
            Exit Sub
        End If
        '
        ClearInfoMessage()
        Progress(0)
        RestoreConfig = New System.Threading.Thread(AddressOf RestoreConfigTarget)
        RestoreConfig.Start()
        '
    End Sub

    ''' <summary>
    ''' Restores only the two system blocks: 16 records sent, against a progress count of 17.
    ''' </summary>
    Private Sub RestoreConfigTarget()
        Dim i As Integer
        Dim strError As String

        ' Presets both system blocks to 0xFF, so bytes missing from the file are sent as 0xFF.
        For i = c_intSystem1DataAddress To &H7F
            g_eeprom(i) = &HFF
        Next i
        For i = c_intSystem2DataAddress To &HFF
            g_eeprom(i) = &HFF
        Next i
        strError = LoadEEPROMfromHEXfile()
        If (strError <> "") Then
            InfoMessage("Aborted - " & strError)
            GoTo ErrorExit
        End If
        If shutdown Then Exit Sub
        InfoMessage("Downloading ...")
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            InfoMessage("Aborted - COM port timeout.")
            GoTo ErrorExit2
        End Try
        If (SendStrLine(c_strMemTypeRecord) = False) Then Exit Sub
        ' configuration .. 9 including the null byte followed by 2 carriage returns
        g_intLineCount = 9
        g_intLineCount = g_intLineCount + 2 * 4
        g_intLineCounter = 0
        g_intStartAddrs = c_intSystem1DataAddress
        g_intBlockSize = c_intSystem1DataLength
        If (DownloadEEPROM() = False) Then Exit Sub
        g_intStartAddrs = c_intSystem2DataAddress
        g_intBlockSize = c_intSystem2DataLength
        If (DownloadEEPROM() = False) Then Exit Sub
        Progress(100)
        AppendInfo(" Done.")

        If (SendStrLine(c_strEndRecord) = False) Then Exit Sub
        InfoMessage("Configuration restore complete.")

        Exit Sub

ErrorExit:
        Exit Sub

ErrorExit2:
        ComMessage(SerialPort1.PortName & " lost, not ready.")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Stores a value as two bytes, high byte first, at an even address. A bad address or value
    ''' shows a message box and then End stops the whole application.
    ''' </summary>
    Private Sub PutEEPROMsignedWord16(ByVal intAddrs As Integer, ByVal intData16 As Integer)
        ' put a signed integer data16 at eeprom address addrs
        '           -32768 <= int16  <= 32767
        '           0      <= word16 <= 65536
        If (intAddrs < 0 Or intAddrs > &HFFFE) Then
            MsgBox("Invalid PutEEPROMword16 address", , "")
            End
        End If
        If ((intAddrs And 1) = 1) Then
            MsgBox("Invalid PutEEPROMword16 address", , "")
            End
        End If
        ' check limits
        If (intData16 < -&H8000 Or intData16 > 32767) Then
            MsgBox("Invalid PutEEPROMword16 data", , "")
            End
        End If
        ' A negative value gets c_intEEPROMsize (0x10000) added. For example, -2 becomes 0xFFFE,
        ' stored as 0xFF then 0xFE.
        If (intData16 < 0) Then
            intData16 += c_intEEPROMsize
        End If
        g_eeprom(intAddrs + 0) = (intData16 >> 8) And &HFF
        g_eeprom(intAddrs + 1) = (intData16 >> 0) And &HFF
        Return
    End Sub

    ''' <summary>
    ''' Reads two bytes, high byte first, and maps 32768 to 65535 onto negatives. For example, 0xFF,
    ''' 0xFE gives 65534 - 65536 = -2.
    ''' </summary>
    Public Function GetEEPROMsignedWord16(ByVal intAddrs As Integer) As Integer
        ' get a signed integer word16 from eeprom address addrs
        '           -32768 <= int16  <= 32767
        '           0      <= word16 <= 65536
        Dim result As Integer

        ' An odd address is not rejected; its low bit is cleared, so 0x0101 reads from 0x0100.
        intAddrs = intAddrs And &HFFFE
        result = 0
        result += (g_eeprom(intAddrs + 0) << 8)
        result += (g_eeprom(intAddrs + 1) << 0)
        If (result > 32767) Then
            result -= c_intEEPROMsize
        End If
        Return result

    End Function

    ''' <summary>
    ''' Uses the same record layout as DownloadEEPROM, written to g_fileWriter, which the caller
    ''' must have opened.
    ''' </summary>
    Public Function SaveEEPROM(ByVal intStartAddress As Integer, ByVal intBlockSize As Integer) As Boolean
        Dim intLoadOffset As Integer
        Dim i As Integer
        Dim strTemp As String

        intLoadOffset = intStartAddress
        '
        Do
            ' The first record is cut short to reach a 16-byte boundary. For example, a start of
            ' 0x84 gives 16 - 4 = 12 bytes, and every record after that is 16 bytes.
            out_record_length = (c_intRecordLength - (intLoadOffset And &HF))
            out_load_offset = (intLoadOffset And &HFFFF)
            out_record_type = recTypes.REC_DATA

            For i = 0 To (out_record_length - 1)
                out_data_buff(i) = g_eeprom((intLoadOffset + i))
            Next
            '
            strTemp = BuildOutstring()
            Try
                g_fileWriter.WriteLine(strTemp)
            Catch ex As Exception
                InfoMessage("File write exception.")
                Return (False)
            End Try
            '
            intLoadOffset += out_record_length
            '
            If shutdown Then Return False

        Loop While (intLoadOffset < (intStartAddress + intBlockSize))

        ' Returns False early on a write error or shutdown, leaving the file partly written.
        Return (True)

    End Function

    ''' <summary>
    ''' Sends g_intBlockSize bytes of g_eeprom from g_intStartAddrs as data records, each ACKed
    ''' through SendStrLine, and adds each record to the shared progress counter. The do-while
    ''' always sends at least one record. Records end exactly at the block end only when that end is
    ''' a multiple of 16, as it is for every block the restores pass in.
    ''' </summary>
    Public Function DownloadEEPROM() As Boolean
        Dim intLoadOffset As Integer
        Dim i As Integer
        Dim strTemp As String

        intLoadOffset = g_intStartAddrs
        '
        Do
            out_record_length = (c_intRecordLength - (intLoadOffset And &HF))
            ' The load offset keeps the low 16 bits of the address, which covers every address the
            ' restores use.
            out_load_offset = (intLoadOffset And &HFFFF)
            out_record_type = recTypes.REC_DATA

            For i = 0 To (out_record_length - 1)
                out_data_buff(i) = g_eeprom((intLoadOffset + i))
            Next
            '
            strTemp = BuildOutstring()
            If (SendStrLine(strTemp) = False) Then
                Return (False)
            End If
            '
            g_intLineCounter = (g_intLineCounter + 1)
            ' Integer division: 520 of 1041 records gives 52000 \ 1041 = 49.
            Progress(((100 * g_intLineCounter) \ g_intLineCount))
            intLoadOffset += out_record_length
            '
            If shutdown Then Return False

        Loop While (intLoadOffset < (g_intStartAddrs + g_intBlockSize))

        Return (True)

    End Function

    ''' <summary>
    ''' Reads a block back into g_eeprom. Each request is a REC_READ record whose single data byte
    ''' is the number of bytes wanted: 16 minus the low four bits of the offset, as on download. The
    ''' reply must be a data-type record.
    ''' </summary>
    Public Function UploadEEPROM() As Boolean

        Dim intLoadOffset As Integer
        Dim i As Integer
        Dim strTemp As String

        intLoadOffset = g_intStartAddrs
        '
        Do
            out_data_buff(0) = (c_intRecordLength - (intLoadOffset And &HF))
            out_record_length = 1
            out_load_offset = (intLoadOffset And &HFFFF)
            out_record_type = recTypes.REC_READ
            '
            strTemp = BuildOutstring()
            If (SendStrLineRead(strTemp) = False) Then Return False

            ' out_data_buff(0) still holds the requested count, because a reply changes only the
            ' in_ fields. The copy uses that count, not the reply's length.
            For i = 0 To (out_data_buff(0) - 1)
                g_eeprom((intLoadOffset + i)) = in_data_buff(i)
            Next
            '
            g_intLineCounter = (g_intLineCounter + 1)
            Progress(((100 * g_intLineCounter) \ g_intLineCount))
            intLoadOffset += out_data_buff(0)
            '
            If shutdown Then Return False

        Loop While (intLoadOffset < (g_intStartAddrs + g_intBlockSize))

        Return True

    End Function

    ''' <summary>
    ''' Works like UploadEEPROM, but also writes each reply record's text, from its colon through
    ''' its checksum, as one line to g_fileWriter.
    ''' </summary>
    Public Function UploadEEPROMdisk() As Boolean

        Dim intLoadOffset As Integer
        Dim i As Integer
        Dim strTemp As String

        intLoadOffset = g_intStartAddrs
        '
        Do
            out_data_buff(0) = (c_intRecordLength - (intLoadOffset And &HF))
            out_record_length = 1
            out_load_offset = (intLoadOffset And &HFFFF)
            out_record_type = recTypes.REC_READ
            '
            strTemp = BuildOutstring()
            If (SendStrLineRead(strTemp) = False) Then Return False
            '
            Try
                g_fileWriter.WriteLine(in_strHexRecord)
            Catch ex As Exception
                InfoMessage("File write exception.")
                Return (False)
            End Try
            '
            For i = 0 To (out_data_buff(0) - 1)
                g_eeprom((intLoadOffset + i)) = in_data_buff(i)
            Next
            '
            g_intLineCounter = (g_intLineCounter + 1)
            Progress(((100 * g_intLineCounter) \ g_intLineCount))
            intLoadOffset += out_data_buff(0)
            '
            If shutdown Then Return False

        Loop While (intLoadOffset < (g_intStartAddrs + g_intBlockSize))

        Return True

    End Function

    ''' <summary>
    ''' Fills g_eeprom from the EEPROM section of g_strFileName. It returns an empty string on
    ''' success or on shutdown, and an error text otherwise; a close failure is appended to any
    ''' error already set. Only data records between that section's 0x80 record and the next 0x80 or
    ''' end record are used.
    ''' </summary>
    Public Function LoadEEPROMfromHEXfile() As String
        ' function should only be called inside a thread

        Dim strLine As String
        Dim intAddr As Integer
        Dim i As Integer
        Dim memType As Integer

        Try
            g_fileReader = New System.IO.StreamReader(g_strFileName)
        Catch ex As Exception
            Return "Open file exception."
        End Try
        ' Phase one skips records until a section whose memory code is MEM_EEPROM. Every record is
        ' still verified by BuildOutBuff, so one bad line before that section aborts the load.
        Do
            Try
                strLine = g_fileReader.ReadLine()
            Catch ex As Exception
                LoadEEPROMfromHEXfile = "Read file exception."
                GoTo CloseFile
            End Try
            If strLine Is Nothing Then
                LoadEEPROMfromHEXfile = "No target memory found."
                GoTo CloseFile
            End If
            If (strLine.Length = 0) Then Continue Do
            If (BuildOutBuff(strLine) = False) Then
                LoadEEPROMfromHEXfile = "Invalid HEX record " & strLine
                GoTo CloseFile
            End If
            If (out_record_type = recTypes.REC_MEMtype) Then
                memType = out_data_buff(0)
                If (memType >= memTypes.MEM_TOOMANY) Then
                    LoadEEPROMfromHEXfile = "Invalid target memory specified."
                    GoTo CloseFile
                End If
                If (memType = memTypes.MEM_EEPROM) Then
                    Exit Do
                End If
            End If
            If shutdown Then
                LoadEEPROMfromHEXfile = ""
                GoTo CloseFile
            End If
        Loop
        ' The segment base starts at 0 for the EEPROM section.
        g_intAddrsUSBA = 0
        Do
            Try
                strLine = g_fileReader.ReadLine()
            Catch ex As Exception
                LoadEEPROMfromHEXfile = "Read file exception."
                GoTo CloseFile
            End Try
            If strLine Is Nothing Then
                LoadEEPROMfromHEXfile = "No end record encountered."
                GoTo CloseFile
            End If
            If (strLine.Length = 0) Then Continue Do
            If (BuildOutBuff(strLine) = False) Then
                LoadEEPROMfromHEXfile = "Invalid HEX record " & strLine
                GoTo CloseFile
            End If
            If (out_record_type = recTypes.REC_EOF) Then Exit Do
            If (out_record_type = recTypes.REC_MEMtype) Then Exit Do
            If (out_record_type = recTypes.REC_EXTD_SEG_ADDRS) Then
                ' The base is formed from two data bytes, high byte first, and values above 4096
                ' are rejected.
                g_intAddrsUSBA = (out_data_buff(0) * 256 + out_data_buff(1))
                If (g_intAddrsUSBA > 4096) Then
                    LoadEEPROMfromHEXfile = "Invalid EXTENDED SEGMENT ADDRESS."
                    GoTo CloseFile
                End If
            End If
            If (out_record_type = recTypes.REC_DATA) Then
                ' Example: base 0x0800 and offset 0x0010 give 0x8000 + 0x10 = 0x8010.
                intAddr = (g_intAddrsUSBA * 16 + out_load_offset)
                ' The check uses the record's start address. Starting at 0x80-0x83 or anywhere in
                ' 0x100-0x1FF aborts the load.
                If (((intAddr >= &H80) And (intAddr <= &H83)) Or ((intAddr >= &H100) And (intAddr <= &H1FF))) Then
                    LoadEEPROMfromHEXfile = "Invalid ADDRESS."
                    GoTo CloseFile
                End If
                For i = 0 To (out_record_length - 1)
                    g_eeprom((intAddr + i)) = out_data_buff(i)
                Next
            End If
            If shutdown Then
                LoadEEPROMfromHEXfile = ""
                GoTo CloseFile
            End If
        Loop
        ' Reached on an end record or the next 0x80 record, both counted as success.
        LoadEEPROMfromHEXfile = ""
CloseFile:
        Try
            g_fileReader.Close()
            g_fileReader.Dispose()
        Catch ex As Exception
            If (LoadEEPROMfromHEXfile = "") Then
                LoadEEPROMfromHEXfile = "File close exception."
            Else
                LoadEEPROMfromHEXfile = LoadEEPROMfromHEXfile & " File close exception."
            End If
        End Try

    End Function

    ''' <summary>
    ''' Parses one record line into the out_ fields and checks its checksum. It returns False on a
    ''' missing colon, a bad hex pair or a checksum mismatch. Example ":0100000041BE": length 1,
    ''' offset 0, type 0, data 0x41. The bytes sum to 0x42, whose two's complement 0xBE matches.
    ''' </summary>
    Public Function BuildOutBuff(ByVal strLine As String) As Boolean
        Dim data As Integer
        Dim i As Integer

        If (Mid$(strLine, 1, 1) <> ":") Then Return (False)

        Try
            out_record_length = System.Convert.ToInt32(Mid$(strLine, 2, 2), 16)
        Catch ex As Exception
            Return (False)
        End Try
        checksum_out = out_record_length

        Try
            data = System.Convert.ToInt32(Mid$(strLine, 4, 2), 16)
            out_load_offset = (data * 256)
            checksum_out += data
            checksum_out = (checksum_out And &HFF)
            data = System.Convert.ToInt32(Mid$(strLine, 6, 2), 16)
            out_load_offset += data
            checksum_out += data
            checksum_out = (checksum_out And &HFF)
        Catch ex As Exception
            Return (False)
        End Try

        Try
            data = System.Convert.ToInt32(Mid$(strLine, 8, 2), 16)
            out_record_type = data
            checksum_out += data
            checksum_out = (checksum_out And &HFF)
        Catch ex As Exception
            Return (False)
        End Try

        ' Data pairs start at character 10, and the checksum pair follows the 2 * length data
        ' digits.
        For i = 0 To (out_record_length - 1)
            Try
                data = System.Convert.ToInt32(Mid$(strLine, ((i * 2) + 10), 2), 16)
            Catch ex As Exception
                Return (False)
            End Try
            out_data_buff(i) = data
            checksum_out += data
            checksum_out = (checksum_out And &HFF)
        Next

        '// get ROM Check Sum value from end of string
        checksum_out = ((-checksum_out) And &HFF)
        '
        Try
            data = System.Convert.ToInt32(Mid$(strLine, ((out_record_length * 2) + 10), 2), 16)
        Catch ex As Exception
            Return (False)
        End Try
        If (data <> checksum_out) Then Return (False)

        Return (True)

    End Function

    ''' <summary>
    ''' Parses a record without checking the colon or the checksum, after removing spaces. A bad hex
    ''' pair throws to the caller, which UpdateSoftwareTarget reports as an invalid product header.
    ''' </summary>
    Private Sub BuildDataHexRecord(ByVal strHexRecord As String)
        Dim i As Integer

        '//  remove the space between each funcode
        strHexRecord = strHexRecord.Replace(" ", "")

        out_record_length = System.Convert.ToInt32(Mid$(strHexRecord, 2, 2), 16)
        out_load_offset = System.Convert.ToInt32(Mid$(strHexRecord, 4, 4), 16)
        out_record_type = System.Convert.ToInt32(Mid$(strHexRecord, 8, 2), 16)

        For i = 0 To (out_record_length - 1)
            out_data_buff(i) = System.Convert.ToInt32(Mid$(strHexRecord, ((i * 2) + 10), 2), 16)
        Next

    End Sub

    ''' <summary>
    ''' Formats the out_ fields as ":LLAAAATT", then the data, then a checksum, all in uppercase
    ''' hex. Example: length 2, offset 0x8010, type 0, data 0x12 0x34 sum to 0x02 + 0x80 + 0x10 +
    ''' 0x12 + 0x34 = 0xD8, whose checksum 0x28 gives ":02801000123428".
    ''' </summary>
    Public Function BuildOutstring() As String
        Dim j As Integer
        Dim chksum As Integer
        Dim strLine As String

        strLine = ":"
        chksum = out_record_length

        strLine += String.Format("{0:X2}", out_record_length)

        strLine += String.Format("{0:X4}", out_load_offset)
        ' The offset is split into its high and low bytes for the sum.
        chksum += (out_load_offset \ 256) And &HFF
        chksum += out_load_offset And &HFF

        strLine += String.Format("{0:X2}", out_record_type)
        chksum += out_record_type And &HFF

        For j = 0 To (out_record_length - 1)
            strLine += String.Format("{0:X2}", out_data_buff(j))
            chksum += out_data_buff(j) And &HFF
        Next

        chksum = chksum And &HFF
        chksum = -chksum
        chksum = chksum And &HFF
        '
        strLine += String.Format("{0:X2}", chksum)

        Return (strLine)

    End Function

    ''' <summary>
    ''' Succeeds only on an ACK reply. A failed send or a timeout also marks the port lost, and a
    ''' non-ACK reply shows its type in decimal.
    ''' </summary>
    Public Function SendStrLine(ByVal strLine As String) As Boolean

        If (TxRecord(strLine) = False) Then
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Return (False)
        End If
        If (in_record_type <> recTypes.ACK) Then
            InfoMessage("Aborted - error code = " & in_record_type.ToString)
            Return (False)
        End If
        Return (True)

    End Function

    ''' <summary>
    ''' For read requests, success needs a REC_DATA (0) reply instead of ACK.
    ''' </summary>
    Public Function SendStrLineRead(ByVal strLine As String) As Boolean

        If (TxRecord(strLine) = False) Then
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Return (False)
        End If
        If (in_record_type <> recTypes.REC_DATA) Then
            InfoMessage("Aborted - error code = " & in_record_type.ToString)
            Return (False)
        End If
        Return (True)

    End Function

    ''' <summary>
    ''' True only when none of the five workers is alive. Every action handler checks it first,
    ''' because the workers share the serial port, g_eeprom and the in_ and out_ fields.
    ''' </summary>
    Public Function ThreadsClear() As Boolean

        If FullBackup.IsAlive Then Return (False)
        If RestoreFull.IsAlive Then Return (False)
        If RestoreName.IsAlive Then Return (False)
        If RestoreConfig.IsAlive Then Return (False)
        If UpdateSoftware.IsAlive Then Return (False)

        Return (True)

    End Function

    ''' <summary>
    ''' Shows the version in a message box. When a debugger is attached, a fixed label replaces the
    ''' version.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim strVersion As String

        If Not System.Diagnostics.Debugger.IsAttached Then
            ' Outside the debugger this reads the ClickOnce deployment version. That version
            ' exists only when the application was launched as a ClickOnce deployment, so any
            ' other copy shows its assembly version.
            strVersion = If(My.Application.IsNetworkDeployed, My.Application.Deployment.CurrentVersion.ToString, My.Application.Info.Version.ToString)
        Else
            strVersion = "Debug Mode"
        End If

        MsgBox("STM Indexer" & vbCrLf & "Version: " & strVersion & vbCrLf & "© 2022 Mellalin" & vbCrLf & "All Rights Reserved" & vbCrLf & "mellalin.com", , "About the Application")

    End Sub

End Class
