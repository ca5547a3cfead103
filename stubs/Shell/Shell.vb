' Stand-in for the Windows shell programs the program starts: explorer.exe ("/select,<file>" or a
' folder) and notepad.exe (<file>). This machine has neither a file manager nor Notepad, so the
' stand-in reports on standard output which folder and file it would show, or prints the text
' file it would open; it fails with exit code 1 when the path does not exist.
Imports System.IO

Public Module Shell
    Public Function Main(args As String()) As Integer
        Dim arg = String.Join(" ", args).Trim()
        Dim isExplorer = Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs()(0)).Equals("explorer", StringComparison.OrdinalIgnoreCase)
        Dim selects = arg.StartsWith("/select,", StringComparison.OrdinalIgnoreCase)
        Dim target = (If(selects, arg.Substring(8), arg)).Trim(""""c)
        If Not File.Exists(target) AndAlso Not Directory.Exists(target) Then
            Console.Error.WriteLine("not found: " & target)
            Return 1
        End If
        If Not isExplorer Then
            Console.Write(File.ReadAllText(target))
        ElseIf selects Then
            Console.WriteLine("folder: " & Path.GetDirectoryName(Path.GetFullPath(target)) & Environment.NewLine & "selected: " & Path.GetFileName(target))
        Else
            Console.WriteLine("folder: " & Path.GetFullPath(target))
        End If
        Return 0
    End Function
End Module
