Imports System.IO
Imports NXOpen.UF
Imports Xunit

Public Class InstallTests
    Inherits NXTest

    <Fact>
    Public Sub RegistryListsTheInstallsWithUgrafAscending()
        ' Each of these four folders gets ugraf.exe and is expected in the result, while NX1953
        ' below is bare and is expected to be left out.
        Dim nx11 As String = Install("NX 11.0"), nx12 As String = Install("NX 12.0"), nx1847 As String = Install("NX1847"), nx2306 As String = Install("NX2306")
        RegValue("SOFTWARE\Unigraphics Solutions\NX\1847", "UGII_BASE_DIR", nx1847)
        ' Lower case, so that no link lists it twice.
        RegValue("SOFTWARE\Unigraphics Solutions\NX\current", "UGII_BASE_DIR", nx11)
        RegValue("SOFTWARE\Siemens\NX 2306", "INSTALLDIR", nx2306)
        RegValue("SOFTWARE\Siemens\NX 12.0", "UGII_BASE_DIR", nx12)
        RegValue("SOFTWARE\Siemens\NX 1953", "UGII_BASE_DIR", Install("NX1953", bare:=True))
        ' The same release under both keys, and a key with neither directory value.
        RegValue("SOFTWARE\Unigraphics Solutions\NX\12.0", "UGII_BASE_DIR", nx12)
        RegValue("SOFTWARE\Siemens\NX 1980", "UGII_LANG", "english")
        Dim vl = NewLib()
        ' The expected order is by release number, not by the order written: 1847 was registered
        ' first yet comes third, and NX 12.0, registered under both keys, appears once. The
        ' install registered as 1847 is expected under the name NX 1847.0.
        Assert.Equal({"NX 11.0", "NX 12.0", "NX 1847.0", "NX 2306"}, vl.NXVersions)
        ' The directories run parallel to the names, index by index, as Program.vb relies on when
        ' it prints them in pairs.
        Assert.Equal({nx11, nx12, nx1847, nx2306}, vl.NXInstallDirs)
    End Sub

    <Fact>
    Public Sub RegistryWithoutInstallsSkipsTheFallback()
        ' The registry holds a key but its folder has no ugraf.exe, while UGII_BASE_DIR points at
        ' a complete install; the empty result shows that this environment fallback is not taken
        ' once the registry has entries.
        RegValue("SOFTWARE\Siemens\NX 12.0", "UGII_BASE_DIR", Install("NX 12.0", bare:=True))
        Environment.SetEnvironmentVariable("UGII_BASE_DIR", Install("NX 11.0"))
        Dim vl = NewLib()
        Assert.Empty(vl.NXVersions)
        ' With no install to map to, the name comes back unchanged.
        Assert.Equal("NX 12.0.2", vl.GetCRMainVersion("NX 12.0.2"))
    End Sub

    <Fact>
    Public Sub GetCRMainVersionMapsAcrossInstalls()
        RegisterInstalls("NX 11.0", "NX 12.0", "NX 1847")
        Dim vl = NewLib()
        ' A name maps to the highest install at or below its number: 12.0.2 to NX 12.0, 1500 lies
        ' between 12 and 1847 so it also gives NX 12.0, 1872 gives NX 1847, and 10, below every
        ' install, is returned as given.
        Assert.Equal("NX 12.0", vl.GetCRMainVersion("NX 12.0.2"))
        Assert.Equal("NX 12.0", vl.GetCRMainVersion("NX 1500"))
        Assert.Equal("NX 1847", vl.GetCRMainVersion("NX 1872"))
        Assert.Equal("NX 10", vl.GetCRMainVersion("NX 10"))
    End Sub

    <Fact>
    Public Sub RootDirIsTheNewestProgramFilesInstallWithUgrafElseHome()
        Install("Program Files/Siemens/NX 11.0")
        Dim nx12 As String = Install("Program Files/Siemens/NX 12.0")
        Install("Program Files/Siemens/NX2306", bare:=True)
        Environment.SetEnvironmentVariable("ProgramFiles", Path.Combine(tmp, "Program Files"))
        Dim vl = NewLib()
        ' NX2306 is newer but bare and NX 11.0 is older, so only NX 12.0 is expected.
        Assert.Equal({"NX 12.0"}, vl.NXVersions)
        Assert.Equal({nx12}, vl.NXInstallDirs)
        Environment.SetEnvironmentVariable("ProgramFiles", Nothing)
        ' Without ProgramFiles, the expected root is HOMEDRIVE and HOMEPATH joined as plain text,
        ' tmp followed by /Program Files, as the prelog line shows.
        Environment.SetEnvironmentVariable("HOMEDRIVE", tmp)
        Environment.SetEnvironmentVariable("HOMEPATH", "/Program Files")
        Assert.Contains("VersLib Sub New" & vbTab & "Using Directory " & tmp & "/Program Files as UGII_ROOT_DIR", NewLib().GetPreLogs())
    End Sub

    <Fact>
    Public Sub NXVersionIsReadFromUgraf()
        Environment.SetEnvironmentVariable("UGII_BASE_DIR", Install("NX2306"))
        Dim vl = NewLib()
        Assert.Equal({"NX 2306", "NX 2306.1700.0.0", "NX 2306"}, vl.GetNXVersionFromFile())
        Assert.Equal(2306.0F, vl.GetNXVersion())
    End Sub

    <Fact>
    Public Sub NXVersionFromFileFallsBackToTheFolderName()
        ' No ugraf.exe exists under this root, so all three entries come from the folder name NX
        ' 12.0: twice as NX 12 and once as the folder spells it.
        Environment.SetEnvironmentVariable("UGII_ROOT_DIR", Path.Combine(Install("NX 12.0", bare:=True), "NXBIN"))
        Assert.Equal({"NX 12", "NX 12", "NX 12.0"}, NewLib().GetNXVersionFromFile())
    End Sub

    <Fact>
    Public Sub NXVersionWithUFSessionIsTheReleasesLastToken()
        Assert.Equal(1847.0F, NewLib(ufs:=New UFSession("NX 1847")).GetNXVersion())
        ' The last token 12.0.2 has two dots and is not one number, so -1 is expected, while NX
        ' 1847 gives 1847.
        Assert.Equal(-1.0F, NewLib(ufs:=New UFSession("NX 12.0.2")).GetNXVersion())
        ' logs gathers the messages of both libraries, so a single line means the NX 1847 session
        ' logged nothing.
        Assert.Equal({"NXVersions" & vbTab & "Cannot evaluate NX Version"}, logs)
    End Sub

    <Fact>
    Public Sub UGInspectReadsTheReleaseThatSavedAPart()
        Dim nxbin As String = Path.Combine(Install("NX 12.0"), "NXBIN")
        Dim part As String = Path.Combine(tmp, "a.prt"), nopart As String = Path.Combine(tmp, "b.prt")
        File.WriteAllText(part, "NX 12.0.2" & vbLf)
        File.WriteAllText(nopart, "")
        Dim vl = NewLib()
        Dim exe As String = vl.GetInspectExe(nxbin)
        ' The path is expected without .exe, although Install also links ug_inspect.exe into
        ' NXBIN.
        Assert.Equal(Path.Combine(nxbin, "ug_inspect"), exe)
        Assert.Equal(12.0F, vl.GetPartVersionFromUGInspect(exe, part))
        Assert.Equal(-1.0F, vl.GetPartVersionFromUGInspect(exe, nopart))
        ' A folder without ug_inspect gives Nothing, and passing that Nothing on gives -1 rather
        ' than an exception.
        Assert.Null(vl.GetInspectExe(tmp))
        Assert.Equal(-1.0F, vl.GetPartVersionFromUGInspect(vl.GetInspectExe(tmp), part))
    End Sub
End Class
