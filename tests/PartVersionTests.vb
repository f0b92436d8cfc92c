' Checks how GetPartVersion picks the release that last saved a part, from the part's history
' entries, the last modified version that the stub UFSession reports, and ug_inspect's reading of
' the file. The constructor registers two installs, points UGII_ROOT_DIR at NX 12.0's NXBIN and
' writes a part whose write time, 10:05, lies between the 10:04 and 10:30 entries the tests build.
' WithLastModified wraps the part in a library whose UFSession reports NX 1847, so each case
' varies only the history and the last modified version.
Imports System.IO
Imports NXOpen
Imports NXOpen.UF
Imports Xunit

''' <summary>
''' NX 12.0 and NX 1847 are installed, and the part file, written at 10:05, names NX 1847.1 for
''' ug_inspect.
''' </summary>
Public Class PartVersionTests
    Inherits NXTest
    Private prt As String

    Public Sub New()
        RegisterInstalls("NX 12.0", "NX 1847")
        Environment.SetEnvironmentVariable("UGII_ROOT_DIR", Path.Combine(tmp, "NX 12.0", "NXBIN"))
        prt = Path.Combine(tmp, "model.prt")
        File.WriteAllText(prt, "NX 1847.1" & vbLf)
        File.SetLastWriteTime(prt, New Date(2026, 1, 10, 10, 5, 0))
    End Sub
    Private Shared Function Save(ByVal version As Integer, ByVal time As String, ByVal program As String) As BasePart.HistoryEventInformation
        ' Every entry falls on the write time's day, so only the clock time each test gives places
        ' it before or after 10:05.
        Return New BasePart.HistoryEventInformation(version, "2026-01-10 " & time, program)
    End Function
    Private Function WithLastModified(ByVal lastmodified As Integer, ByVal ParamArray history() As BasePart.HistoryEventInformation) As Single
        Return NewLib(ufs:=New UFSession("NX 1847")).GetPartVersion(New BasePart(prt, history, lastmodified))
    End Function

    <Fact>
    Public Sub MissingOrDeadPartsGiveNoVersion()
        Dim vl = NewLib()
        Assert.Equal(-1.0F, vl.GetPartVersion(Nothing))
        ' An empty path gives -2, while Nothing and a path that does not exist both give -1.
        Assert.Equal(-2.0F, vl.GetPartVersion(New BasePart("", {Save(1, "10:04", "NX 12.0.1")})))
        Assert.Equal(-1.0F, vl.GetPartVersion(New BasePart(Path.Combine(tmp, "missing.prt"), {Save(1, "10:04", "NX 12.0.1")})))
    End Sub

    <Fact>
    Public Sub TheSaveNearestBeforeTheWriteTimeIsChosen()
        ' The 10:04 save is the nearest before 10:05, so its NX 12.0.1 decides although the 10:30
        ' entry is newer.
        Assert.Equal(12.0F, WithLastModified(7, Save(8, "10:30", "NX 1847.1"), Save(7, "10:04", "NX 12.0.1"), Save(6, "09:00", "Unigraphics V18")))
        ' A Refile Part name gives its number.
        Assert.Equal(10.0F, WithLastModified(7, Save(8, "10:30", "NX 1847.1"), Save(7, "10:04", "Refile Part V10.0")))
    End Sub

    <Fact>
    Public Sub LastModifiedVersionIsWeighedAgainstTheSave()
        ' The save is newer than the last change.
        Assert.Equal(12.0F, WithLastModified(6, Save(7, "10:04", "NX 12.0.1"), Save(6, "09:00", "NX 1847.1")))
        ' The last change is newer: the larger release.
        Assert.Equal(1847.0F, WithLastModified(8, Save(7, "10:04", "NX 12.0.1"), Save(8, "10:30", "NX 1847.1")))
        ' Equal to the first entry's version, the last change is lowered to the save.
        Assert.Equal(12.0F, WithLastModified(8, Save(8, "10:30", "NX 1847.1"), Save(7, "10:04", "NX 12.0.1")))
    End Sub

    <Fact>
    Public Sub WithoutUFSessionTheLatestEntryDecides()
        ' Both entries lie before 10:05, and the later one, NX 1847.1, gives the result, while the
        ' missing UFSession is logged.
        Assert.Equal(1847.0F, NewLib().GetPartVersion(New BasePart(prt, {Save(7, "10:04", "NX 1847.1"), Save(6, "09:00", "NX 12.0.1")})))
        Assert.Contains("NXVersions" & vbTab & "GetPartVersion" & vbTab & "No UFSession available, cannot evaluate LastModifiedVersion.", logs)
    End Sub

    <Fact>
    Public Sub UnknownProgramsLeaveItToUGInspect()
        ' Neither entry names a release, so the expected 1847.1 is what ug_inspect reads from the
        ' part file, with its fraction kept, unlike the whole numbers taken from history names.
        Assert.Equal(1847.1F, NewLib().GetPartVersion(New BasePart(prt, {Save(2, "10:04", "Part Tool"), Save(1, "09:00", "Part Tool")})))
    End Sub
End Class
