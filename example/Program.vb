Imports System.IO
Imports NXVersions

''' <summary>
''' A caller outside NX: prints the installs found, the versions read from the environment and from
''' ugraf.exe, and for each argument the installed release it maps to, or for a part file the
''' release that ug_inspect reads from it.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim vl As New VersLib()
        AddHandler vl.logmsg, Sub(msg) Console.WriteLine("log: " & msg)
        For Each msg In vl.GetPreLogs()
            Console.WriteLine("prelog: " & msg)
        Next
        For i As Integer = 0 To vl.NXVersions.Length - 1
            Console.WriteLine("installed: " & vl.NXVersions(i) & " in " & vl.NXInstallDirs(i))
        Next
        Console.WriteLine("environment: " & String.Join(", ", vl.GetNXVersionFromEnvironment()))
        Console.WriteLine("ugraf.exe: " & String.Join(", ", vl.GetNXVersionFromFile()))
        Console.WriteLine("NX version: " & vl.GetNXVersion())
        For Each arg In args
            If File.Exists(arg) Then
                Console.WriteLine(arg & " saved by " & vl.GetPartVersionFromUGInspect(vl.GetInspectExe(), arg))
            Else
                Console.WriteLine(arg & " maps to " & vl.GetCRMainVersion(arg))
            End If
        Next
    End Sub
End Module
