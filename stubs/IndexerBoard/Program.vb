''' <summary>
''' Stand-in start: the board on a pseudo-terminal linked under the first argument (default
''' /dev/ttyACM0), with its images in this program's folder, then the program's own entry point,
''' with DataReceived raised as Windows does (see DataReceivedPump).
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args As String())
        Using board As New IndexerBoard(If(args.Length > 0, args(0), "/dev/ttyACM0"), AppDomain.CurrentDomain.BaseDirectory)
            DataReceivedPump.Start()
            GetType(FormUI).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        End Using
    End Sub

End Module

''' <summary>
''' Part of the stand-in: Mono's SerialPort never raises DataReceived, so this raises it, as
''' Windows does, for each open SerialPort of the open forms whenever bytes wait to be read.
''' </summary>
Public Module DataReceivedPump

    Private started As Boolean

    Public Sub Start()
        If started Then Return
        started = True
        Dim pump As New Thread(AddressOf Run) With {.IsBackground = True}
        pump.Start()
    End Sub

    Private Sub Run()
        Dim raise = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim chars = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {SerialData.Chars}, Nothing)
        Do
            Try
                For Each form In Application.OpenForms.Cast(Of Form)().ToArray()
                    For Each field In form.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                        If field.FieldType IsNot GetType(SerialPort) Then Continue For
                        Dim port = CType(field.GetValue(form), SerialPort)
                        If port IsNot Nothing AndAlso port.IsOpen AndAlso port.BytesToRead > 0 Then raise.Invoke(port, New Object() {chars})
                    Next
                Next
            Catch ex As Exception
                ' A form or port closed while it was read; the next round sees the change.
            End Try
            Thread.Sleep(1)
        Loop
    End Sub

End Module
