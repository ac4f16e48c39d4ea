''' <summary>
''' Test helper: a board stand-in on its own link and folder, and FormUI run on its own STA thread
''' with Application.Run, as the program runs it. Jobs run through their own *Target methods, after
''' g_strFileName is set as their click handlers set it from the file dialogs.
''' </summary>
Friend Class Bench
    Implements IDisposable

    Private Shared count As Integer
    Public ReadOnly Link As String = "/dev/ttyACMtest" & Interlocked.Increment(count)
    Public ReadOnly Board As IndexerBoard
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Form As FormUI

    ''' <summary>Starts the board, on the given EEPROM image where one is given, then the form.</summary>
    Public Sub New(Optional ByVal eeprom As Byte() = Nothing)
        Directory.CreateDirectory(folder)
        If eeprom IsNot Nothing Then File.WriteAllBytes(Path.Combine(folder, "eeprom.bin"), eeprom)
        Board = New IndexerBoard(Link, folder)
        DataReceivedPump.Start()
        Form = StartForm()
    End Sub

    Public Shared Function StartForm() As FormUI
        Dim form As FormUI = Nothing
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 form = New FormUI()
                                 AddHandler form.Shown, Sub() shown.Set()
                                 Application.Run(form)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        shown.WaitOne()
        Return form
    End Function

    Public Shared Function Ui(Of T)(ByVal form As FormUI, ByVal work As Func(Of T)) As T
        Return CType(form.Invoke(work), T)
    End Function

    Public Shared Sub Ui(ByVal form As FormUI, ByVal work As Action)
        form.Invoke(work)
    End Sub

    Public Shared Function Message(ByVal form As FormUI, ByVal label As String) As String
        Return Ui(form, Function() form.Controls(label).Text)
    End Function

    Public Shared Function Ports(ByVal form As FormUI) As ToolStripComboBox
        Return CType(GetType(FormUI).GetProperty("cbbToolStripCOMports", Any).GetValue(form), ToolStripComboBox)
    End Function

    ''' <summary>Chooses the port (the board's by default) and connects, as Connection > Connect does.</summary>
    Public Function Connect(Optional ByVal port As String = Nothing) As String
        Ui(Form, Sub()
                     Ports(Form).Text = If(port, Link)
                     Form.ComConnect()
                 End Sub)
        Return Message(Form, "lblComMessage")
    End Function

    ''' <summary>Runs a job on a file, for the pocket (0 for ALL) that Restore Name takes.</summary>
    Public Function Run(ByVal job As String, ByVal file As String, Optional ByVal pocket As Integer = 0) As String
        SetField(Form, "g_strFileName", file)
        SetField(Form, "g_intRestorePocket", pocket - 1)
        GetType(FormUI).GetMethod(job, Any).Invoke(Form, Nothing)
        Return Message(Form, "lblInfoMessage")
    End Function

    ''' <summary>Closes a form with no port chosen, so that none stays saved for the next start.</summary>
    Public Shared Sub Close(ByVal form As FormUI)
        If form.IsDisposed Then Return
        Ui(form, Sub()
                     Ports(form).Text = ""
                     form.Close()
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close(Form)
        Board.Dispose()
        Directory.Delete(folder, True)
    End Sub

End Class
