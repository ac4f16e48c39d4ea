''' <summary>
''' Test helpers: FormUI's private state, reached as its own handlers reach it, and HEX files.
''' </summary>
Friend Module Reach

    Friend Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Function GetField(ByVal form As FormUI, ByVal name As String) As Object
        Return GetType(FormUI).GetField(name, Any).GetValue(form)
    End Function

    Sub SetField(ByVal form As FormUI, ByVal name As String, ByVal value As Object)
        GetType(FormUI).GetField(name, Any).SetValue(form, value)
    End Sub

    ''' <summary>One HEX record with its checksum.</summary>
    Function Rec(ByVal type As Integer, ByVal offset As Integer, ParamArray data As Integer()) As String
        Dim bytes = New Integer() {data.Length, offset >> 8, offset And &HFF, type}.Concat(data).ToList()
        bytes.Add(-bytes.Sum() And &HFF)
        Return ":" & String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>A product header record.</summary>
    Function Product(ByVal name As String) As String
        Return Rec(&HBF, 0, name.Select(Function(c) AscW(c)).ToArray())
    End Function

    Function WriteFile(ParamArray lines As String()) As String
        Dim name = Path.GetTempFileName()
        File.WriteAllLines(name, lines)
        Return name
    End Function

End Module
