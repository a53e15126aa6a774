' Stand-in for Windows' sc and schtasks: copied as sc.exe and schtasks.exe onto PATH, it keeps the
' services or tasks that it was asked to create in the file <its name>.txt beside it, one
' "<name><TAB><program>" a line, and answers queries from that file.
'   sc create <name> binPath= <program> ... | sc delete|query|start|stop <name>
'   schtasks /Create /TN <name> /TR <program> ... | schtasks /Delete|/Query|/Run /TN <name>
' Exit code 0 on success; 1060 (sc) or 1 (schtasks) for an unknown name; 1073 or 1 when it exists.
Imports System.IO

Module ServiceTools
    Function Main(args As String()) As Integer
        Dim exe = Reflection.Assembly.GetEntryAssembly().Location
        Dim tool = Path.GetFileNameWithoutExtension(exe).ToLower
        Dim store = Path.ChangeExtension(exe, ".txt")
        Dim entries = If(File.Exists(store), File.ReadAllLines(store), {}).Select(Function(l) l.Split(ControlChars.Tab)).ToDictionary(Function(p) p(0), Function(p) p(1), StringComparer.OrdinalIgnoreCase)
        Dim verb = args(0).TrimStart("/"c).ToLower
        Dim name = If(tool = "sc", args(1), ValueAfter(args, "/TN"))
        Dim missing = If(tool = "sc", 1060, 1)
        Select Case verb
            Case "create"
                If entries.ContainsKey(name) AndAlso Not args.Contains("/F", StringComparer.OrdinalIgnoreCase) Then Return If(tool = "sc", 1073, 1)
                entries(name) = If(tool = "sc", ValueAfter(args, "binPath="), ValueAfter(args, "/TR"))
            Case "delete"
                If Not entries.Remove(name) Then Return missing
            Case Else
                If Not entries.ContainsKey(name) Then Return missing
                Console.WriteLine(name & ControlChars.Tab & entries(name))
                Return 0
        End Select
        File.WriteAllLines(store, entries.Select(Function(e) e.Key & ControlChars.Tab & e.Value))
        Return 0
    End Function

    Private Function ValueAfter(args As String(), key As String) As String
        Return args(Array.FindIndex(args, Function(a) a.Equals(key, StringComparison.OrdinalIgnoreCase)) + 1)
    End Function
End Module
