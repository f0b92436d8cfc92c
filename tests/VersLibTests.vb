' Checks VersLib outside NX and its handling of release names. The first two tests give only
' UGII_BASE_DIR or UGII_ROOT_DIR and expect exactly one install taken from that folder, with
' prelog lines naming the fallback steps. The others check how names map to installs, how they
' parse to numbers, and which environment variables GetNXVersionFromEnvironment prefers.
Imports System.IO
Imports NXVersions
Imports Xunit

Public Class VersLibTests
    Inherits NXTest

    <Theory>
    <InlineData("NX 12.0", "NX 12.0")>
    <InlineData("NX2306", "NX 2306")>
    Public Sub OutsideNXTakesTheInstallFromUGII_BASE_DIR(ByVal folder As String, ByVal name As String)
        ' A folder spelled NX2306 is expected under the name NX 2306, while NX 12.0 keeps its
        ' spelling.
        Dim basedir As String = Install(folder)
        Environment.SetEnvironmentVariable("UGII_BASE_DIR", basedir)
        Dim vl = NewLib()
        Assert.Equal({name}, vl.NXVersions)
        Assert.Equal({basedir}, vl.NXInstallDirs)
        ' The prelog lines are expected in this order: the missing UGII_ROOT_DIR, the root taken
        ' as UGII_BASE_DIR's NXBIN, then the failed registry read.
        Assert.Equal({"VersLib Sub New" & vbTab & "Missing Environment Variable UGII_ROOT_DIR, trying to find alternative Solution.",
                      "VersLib Sub New" & vbTab & "Using Directory " & Path.Combine(basedir, "NXBIN") & " as UGII_ROOT_DIR",
                      "VersLib Sub New" & vbTab & "Error reading NX versions from Registry, please check your NX Installation."}, vl.GetPreLogs())
    End Sub

    <Fact>
    Public Sub OutsideNXTakesTheInstallFromUGII_ROOT_DIRsParent()
        Dim basedir As String = Install("NX 12.0")
        ' The trailing slash must not change the result: the parent of NXBIN is still the install.
        Environment.SetEnvironmentVariable("UGII_ROOT_DIR", Path.Combine(basedir, "NXBIN") & "/")
        Dim vl = NewLib()
        Assert.Equal({"NX 12.0"}, vl.NXVersions)
        Assert.Equal({basedir}, vl.NXInstallDirs)
    End Sub

    <Fact>
    Public Sub GetCRMainVersionMapsToTheInstallAtOrBelow()
        Environment.SetEnvironmentVariable("UGII_BASE_DIR", Install("NX 12.0"))
        Dim vl = NewLib()
        ' With NX 12.0 as the only install, NX 11 lies below it and comes back unchanged, NX
        ' 12.0.2 and NX 1500 map down to NX 12.0, and a name without a number comes back as given
        ' and logs the one line asserted below.
        Assert.Equal("NX 11", vl.GetCRMainVersion("NX 11"))
        Assert.Equal("NX 12.0", vl.GetCRMainVersion("NX 12.0.2"))
        Assert.Equal("NX 12.0", vl.GetCRMainVersion("NX 1500"))
        Assert.Equal("NX", vl.GetCRMainVersion("NX"))
        Assert.Equal({"NXVersions" & vbTab & "GetCRMainVersion" & vbTab & "Cannot read CR Version from ""NX"""}, logs)
    End Sub

    <Fact>
    Public Sub NamesParseToTheirVersion()
        Dim vl = NewLib()
        ' A name with no number gives Single.MinValue rather than -1; ReadDigitsAndDots keeps the
        ' dash in 3.1-, and that same name gives Single.MinValue.
        Assert.Equal(12.0F, vl.SingleFromName("NX 12.0.2"))
        Assert.Equal(18.0F, vl.SingleFromName("Unigraphics V18"))
        Assert.Equal(Single.MinValue, vl.SingleFromName("abc 3.1-x"))
        Assert.Equal(Single.MinValue, vl.SingleFromName(Nothing))
        Assert.Equal("3.1-", vl.ReadDigitsAndDots("abc 3.1-x"))
        Assert.Equal("2306", vl.ReadDigitsAndDots("NX2306 Series"))
        Assert.Equal("", vl.ReadDigitsAndDots(Nothing))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub GetNXVersionFromEnvironmentPrefersNXNames(ByVal insidenx As Boolean)
        Environment.SetEnvironmentVariable("UGII_BASE_DIR", Install("NX 12.0"))
        ' UGII_VERSION's leading v is expected to be dropped, NX_FULL_VERSION wins over
        ' UGII_FULL_VERSION, and the third entry comes from the install NX 12.0.
        Environment.SetEnvironmentVariable("UGII_VERSION", "v12.0.2")
        Environment.SetEnvironmentVariable("NX_FULL_VERSION", "12.0.2.9")
        Environment.SetEnvironmentVariable("UGII_FULL_VERSION", "11")
        ' The same answers are expected with and without a Session, since the stub Session reads
        ' the process environment.
        Dim vl = NewLib(If(insidenx, New NXOpen.Session, Nothing))
        Assert.Equal({"NX 12.0.2", "NX 12.0.2.9", "NX 12.0"}, vl.GetNXVersionFromEnvironment())
        ' NX_VERSION, set after the first call, takes over the first entry, so the variables are
        ' read on each call and not kept from construction.
        Environment.SetEnvironmentVariable("NX_VERSION", "1847")
        Assert.Equal({"NX 1847", "NX 12.0.2.9", "NX 12.0"}, vl.GetNXVersionFromEnvironment())
    End Sub
End Class
