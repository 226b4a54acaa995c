' Stand-in for Windows Explorer, the host program that View Log opens: "/select,<file>" lists the
' file's folder with that file marked, "<folder>" lists the folder. Backslashes are read as "/".
Imports System.IO

Module Explorer
    Sub Main(ByVal Args As String())
        Dim Target As String = String.Join(" ", Args).Replace("\", "/").Replace("""", "")
        Dim Selected As String = ""
        If Target.StartsWith("/select,") Then
            Selected = Path.GetFullPath(Target.Substring(8))
            Target = Path.GetDirectoryName(Selected)
        End If
        If Not Directory.Exists(Target) Then
            Console.WriteLine("Folder not found: " & Target)
            Return
        End If
        Console.WriteLine(Path.GetFullPath(Target))
        For Each Entry As String In Directory.GetFileSystemEntries(Target)
            If Path.GetFullPath(Entry) = Selected Then
                Console.WriteLine("> " & Path.GetFileName(Entry))
            Else
                Console.WriteLine("  " & Path.GetFileName(Entry))
            End If
        Next
    End Sub
End Module
