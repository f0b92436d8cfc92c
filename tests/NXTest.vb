Imports System.IO
Imports Microsoft.Win32
Imports NXVersions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test a process environment without NX variables, a temporary folder and an empty
''' registry, and puts them back when the test ends.
''' </summary>
Public MustInherit Class NXTest
    Implements IDisposable
    Private Declare Function symlink Lib "libc" (ByVal target As String, ByVal linkpath As String) As Integer
    Private Shared ReadOnly vars() As String = {"UGII_ROOT_DIR", "UGII_BASE_DIR", "ProgramFiles", "ProgramW6432", "ProgramFiles(x86)", "HOMEDRIVE", "HOMEPATH", "NX_VERSION", "UGII_VERSION", "NX_FULL_VERSION", "UGII_FULL_VERSION", "NX_COMPATIBLE_BASE_RELEASE_VERSION"}
    Private Shared ReadOnly stubbin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/NX2306/NXBIN"))
    Private saved As New Dictionary(Of String, String)
    Private links As New List(Of String)
    Protected tmp As String
    Protected logs As New List(Of String)
    ''' <summary>
    ''' Mono reads MONO_REGISTRY_PATH once, at the first registry call of the run, so each run has its own.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    End Sub
    Public Sub New()
        For Each v In vars
            saved(v) = Environment.GetEnvironmentVariable(v)
            Environment.SetEnvironmentVariable(v, Nothing)
        Next
        tmp = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(tmp)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each v In vars
            Environment.SetEnvironmentVariable(v, saved(v))
        Next
        For Each l In links
            File.Delete(l)
        Next
        Using k = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
            k.DeleteSubKeyTree("SOFTWARE", False)
        End Using
        Directory.Delete(tmp, True)
    End Sub
    Protected Function NewLib(Optional ByVal sess As NXOpen.Session = Nothing, Optional ByVal ufs As NXOpen.UF.UFSession = Nothing) As VersLib
        Dim vl As New VersLib(sess, ufs)
        AddHandler vl.logmsg, Sub(msg) logs.Add(msg)
        Return vl
    End Function
    ''' <summary>
    ''' Makes the install folder tmp/name with NXBIN, and copies the stand-in ugraf.exe and
    ''' ug_inspect into NXBIN unless bare is set.
    ''' </summary>
    Protected Function Install(ByVal name As String, Optional ByVal bare As Boolean = False) As String
        Dim nxbin As String = Directory.CreateDirectory(Path.Combine(tmp, name, "NXBIN")).FullName
        If Not bare Then
            File.Copy(Path.Combine(stubbin, "ugraf.exe"), Path.Combine(nxbin, "ugraf.exe"))
            File.Copy(Path.Combine(stubbin, "ug_inspect"), Path.Combine(nxbin, "ug_inspect"))
            symlink("ug_inspect", Path.Combine(nxbin, "ug_inspect.exe"))
        End If
        Return Path.GetDirectoryName(nxbin)
    End Function
    ''' <summary>
    ''' Installs each release in tmp and registers it under HKLM\SOFTWARE\Siemens.
    ''' </summary>
    Protected Sub RegisterInstalls(ByVal ParamArray names() As String)
        For Each name In names
            RegValue("SOFTWARE\Siemens\" & name, "UGII_BASE_DIR", Install(name))
        Next
    End Sub
    ''' <summary>
    ''' Writes HKLM\keypath\name. Mono keeps key folders in lower case, so each folder gets a link
    ''' under its Windows spelling as well, which VersLib's look-ups need. Lower-case names get none,
    ''' so they are listed once.
    ''' </summary>
    Protected Sub RegValue(ByVal keypath As String, ByVal name As String, ByVal value As String)
        Using k = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64), sk = k.CreateSubKey(keypath)
            sk.SetValue(name, value)
        End Using
        Dim dir As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "LocalMachine")
        For Each p In keypath.Split("\"c)
            Dim link As String = Path.Combine(dir, p)
            dir = Path.Combine(dir, p.ToLower)
            If p <> p.ToLower AndAlso Not links.Contains(link) Then
                symlink(p.ToLower, link)
                links.Add(link)
            End If
        Next
    End Sub
End Class
