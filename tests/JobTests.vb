<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One test a job, through FormUI as the program runs it, against the board stand-in.</summary>
Public Class JobTests

    Private Const ThisProduct As String = "396-0600-1"

    <Fact>
    Public Sub StartListsTheBoardAndConnectTakesOnlyAListedPort()
        Using bench As New Bench()
            Assert.Equal("COM port not selected.", Bench.Message(bench.Form, "lblComMessage"))
            Assert.Contains(bench.Link, Bench.Ui(bench.Form, Function() Bench.Ports(bench.Form).Items.Cast(Of String)().ToArray()))
            Assert.Equal("Invalid COM port.", bench.Connect("/dev/ttyACMnone"))
            Assert.Equal(bench.Link & " ready.", bench.Connect())
            Assert.Equal("COM port not selected.", bench.Connect(""))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateIndexerSoftwareWritesEachSection()
        Using bench As New Bench()
            bench.Connect()
            Dim hex = WriteFile(Product(ThisProduct), Rec(&H80, 0, 0), Rec(4, 0, 8, 1), Rec(0, &HF000, 1, 2, 3), Rec(&H80, 0, 2), Rec(0, &H40, 5, 6), Rec(1, 0))
            Dim done As String = Nothing
            ' Started as the menu item starts it. While it sleeps after naming a section, no other job may start.
            Dim job As New Thread(Sub() done = bench.Run("UpdateSoftwareTarget", hex))
            SetField(bench.Form, "UpdateSoftware", job)
            job.Start()
            Assert.True(SpinWait.SpinUntil(Function() Bench.Message(bench.Form, "lblInfoMessage") = "Application code FLASH.", 10000))
            Assert.False(bench.Form.ThreadsClear())
            job.Join()
            Assert.Equal("Complete.", done)
            Assert.Equal(New Byte() {1, 2, 3, &HFF}, bench.Board.Memories(0).Take(4))
            Assert.Equal(New Byte() {&HFF, 5, 6, &HFF}, bench.Board.Memories(2).Skip(&H3F).Take(4))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateIndexerSoftwareRefusesAnotherProduct()
        Using bench As New Bench()
            bench.Connect()
            Dim hex = WriteFile(Product("396-0600-2"), Rec(&H80, 0, 2), Rec(0, &H40, 5, 6), Rec(1, 0))
            Assert.Equal("Aborted - Product headers not compatible.", bench.Run("UpdateSoftwareTarget", hex))
            Assert.True(bench.Board.Memories(2).All(Function(b) b = &HFF))
        End Using
    End Sub

    <Fact>
    Public Sub FullBackupDownloadsEverySection()
        Using bench As New Bench()
            bench.Connect()
            Dim hex = WriteFile(Product(ThisProduct), Rec(&H80, 0, 1), Rec(4, 0, 8, 3), Rec(0, &HF000, 7, 8), Rec(&H80, 0, 2), Rec(0, &H10, 9), Rec(1, 0))
            Assert.Equal("Complete.", bench.Run("FullBackupTarget", hex))
            Assert.Equal(New Byte() {7, 8, &HFF}, bench.Board.Memories(1).Take(3))
            Assert.Equal(9, bench.Board.Memories(2)(&H10))
        End Using
    End Sub

    <Fact>
    Public Sub ARecordTheBoardRefusesAbortsWithItsCode()
        Using bench As New Bench()
            bench.Connect()
            ' Linear base 0x10000 lies past the EEPROM, so the board answers NACK_WRITE_ADDR (0xC8).
            Dim hex = WriteFile(Product(ThisProduct), Rec(&H80, 0, 2), Rec(4, 0, 0, 1), Rec(0, 0, 1), Rec(1, 0))
            Assert.Equal("Aborted - error code = 200", bench.Run("UpdateSoftwareTarget", hex))
        End Using
    End Sub

    <Fact>
    Public Sub FullRestoreWritesConfigurationAndNames()
        Restores("RestoreFullTarget", 0, "Full restore complete.", 0, &H80, &H84, &H7C, &H8000, &H4000)
    End Sub

    <Fact>
    Public Sub RestoreConfigurationWritesOnlyTheConfiguration()
        Restores("RestoreConfigTarget", 0, "Configuration restore complete.", 0, &H80, &H84, &H7C)
    End Sub

    <Fact>
    Public Sub RestoreNameAllWritesOnlyTheNames()
        Restores("RestoreNameTarget", 0, "Names restore complete.", &H8000, &H4000)
    End Sub

    <Fact>
    Public Sub RestoreNameForOnePocketWritesOnlyItsFourSlots()
        Restores("RestoreNameTarget", 3, "Name restore complete.", &H8100, &H80, &H9100, &H80, &HA100, &H80, &HB100, &H80)
    End Sub

    ''' <summary>
    ''' Restores a .backup file onto a board whose EEPROM holds 0x5A throughout, and checks that it
    ''' then holds the file's bytes, or 0xFF where the file has none, in the given regions (start and
    ''' length pairs) and 0x5A everywhere else. The file has a code flash section first, and in its
    ''' EEPROM section configuration, a record outside every region and names in both pocket 1's
    ''' and pocket 3's slots (segment 0x0800, base 0x8000).
    ''' </summary>
    Private Shared Sub Restores(ByVal job As String, ByVal pocket As Integer, ByVal done As String, ParamArray regions As Integer())
        Dim starts = {&H0, &H70, &H84, &H200, &H8000, &H8100, &H9100, &HA000, &HA100, &HB100, &HBFF0}
        Dim filed As New Dictionary(Of Integer, Byte)
        Dim lines As New List(Of String) From {Rec(&H80, 0, 0), Rec(0, 0, 1), Rec(&H80, 0, 2)}
        For Each first In starts
            If first = &H8000 Then lines.Add(Rec(2, 0, 8, 0))
            Dim data = Enumerable.Range(first, 16).Select(Function(a) (a * 7 + 1) And &HFF).ToArray()
            lines.Add(Rec(0, first And &H7FFF, data))
            For i = 0 To 15
                filed(first + i) = CByte(data(i))
            Next
        Next
        lines.Add(Rec(1, 0))
        Dim expected = Enumerable.Repeat(CByte(&H5A), &H10000).ToArray()
        Using bench As New Bench(CType(expected.Clone(), Byte()))
            bench.Connect()
            Assert.Equal(done, bench.Run(job, WriteFile(lines.ToArray()), pocket))
            For r = 0 To regions.Length - 1 Step 2
                For a = regions(r) To regions(r) + regions(r + 1) - 1
                    expected(a) = If(filed.ContainsKey(a), filed(a), CByte(&HFF))
                Next
            Next
            Assert.Equal(expected, bench.Board.Memories(2))
        End Using
    End Sub

    <Fact>
    Public Sub ExitSavesThePortSoTheNextStartReconnects()
        Using bench As New Bench()
            bench.Connect()
            Bench.Ui(bench.Form, Sub() GetType(FormUI).GetMethod("ExitToolStripMenuItem_Click", Any).Invoke(bench.Form, {Nothing, EventArgs.Empty}))
            Dim settings = GetType(FormUI).Assembly.GetType("IndexerDownloadSTMcustomer.My.MySettings").GetProperty("Default").GetValue(Nothing)
            CType(settings, Configuration.ApplicationSettingsBase).Reload()
            Dim again = Bench.StartForm()
            Try
                Assert.Equal(bench.Link & " ready.", Bench.Message(again, "lblComMessage"))
            Finally
                Bench.Close(again)
            End Try
        End Using
    End Sub

End Class
