''' <summary>The record rules that every job rests on.</summary>
Public Class RecordTests

    <Fact>
    Public Sub BuildOutstringLaysOutTheRecordWithItsChecksum()
        Using form As New FormUI()
            SetField(form, "out_record_length", 0)
            SetField(form, "out_load_offset", 0)
            SetField(form, "out_record_type", &HBF)
            ' The checksum is the two's complement of the byte sum: 0xBF alone gives 0x41, and
            ' below 02+12+34+00+AB+CD is 0x1C0, whose low byte 0xC0 gives 0x40.
            Assert.Equal(":000000BF41", form.BuildOutstring())
            SetField(form, "out_record_length", 2)
            SetField(form, "out_load_offset", &H1234)
            SetField(form, "out_record_type", 0)
            ' GetValue hands back the form's own array, so writing into it sets the data that the
            ' record is built from.
            Dim data = CType(GetField(form, "out_data_buff"), Integer())
            data(0) = &HAB
            data(1) = &HCD
            Assert.Equal(":02123400ABCD40", form.BuildOutstring())
        End Using
    End Sub

    <Fact>
    Public Sub BuildOutBuffAcceptsAGoodRecordAndRefusesABadOne()
        Using form As New FormUI()
            Assert.True(form.BuildOutBuff(":02123400ABCD40"))
            Assert.Equal(&H1234, GetField(form, "out_load_offset"))
            Assert.Equal(&HCD, CType(GetField(form, "out_data_buff"), Integer())(1))
            ' The same record with its checksum off by one, then the good record without its
            ' leading colon.
            Assert.False(form.BuildOutBuff(":02123400ABCD41"))
            Assert.False(form.BuildOutBuff("02123400ABCD40"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadEEPROMfromHEXfileLoadsTheEepromSectionOnly()
        Using form As New FormUI()
            ' The array is taken before loading, so the asserts below hold only if loading fills
            ' this same array.
            Dim image = CType(GetField(form, "g_eeprom"), Integer())
            ' Only the section headed 0x80 with data 2 is loaded; the segment record 0x0800 moves
            ' the base to 0x8000, so offset 0x20 lands at 0x8020.
            Assert.Equal("", Load(form, Rec(&H80, 0, 0), Rec(0, &H10, 1), Rec(&H80, 0, 2), Rec(0, &H10, &HAB), Rec(2, 0, 8, 0), Rec(0, &H20, &HCD), Rec(1, 0)))
            Assert.Equal(&HAB, image(&H10))
            Assert.Equal(&HCD, image(&H8020))
        End Using
    End Sub

    <Fact>
    Public Sub LoadEEPROMfromHEXfileRefusesABadBackup()
        Using form As New FormUI()
            Assert.Equal("No target memory found.", Load(form, Rec(&H80, 0, 0), Rec(0, &H10, 1), Rec(1, 0)))
            Assert.Equal("Invalid ADDRESS.", Load(form, Rec(&H80, 0, 2), Rec(0, &H82, 1), Rec(1, 0)))
            ' Bytes 01+00+10+00+01 sum to 0x12, so the correct checksum would be 0xEE.
            Assert.Equal("Invalid HEX record :0100100001EF", Load(form, Rec(&H80, 0, 2), ":0100100001EF", Rec(1, 0)))
        End Using
    End Sub

    Private Shared Function Load(ByVal form As FormUI, ParamArray lines As String()) As String
        ' The file name is set here as the file dialog would set it; the good load above expects
        ' an empty message back.
        SetField(form, "g_strFileName", WriteFile(lines))
        Return form.LoadEEPROMfromHEXfile()
    End Function

End Class
