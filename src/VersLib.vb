Imports System
Imports System.Text
Imports System.Globalization
Imports System.Collections
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.IO
Imports NXOpen

''' <summary>
''' Finds the installed NX releases when constructed, maps any version to the installed release at
''' or below it, and works out the release that last saved a part. The constructor fills the install
''' tables once, from the registry or a single directory fallback. GetCRMainVersion relies on those
''' tables being in ascending order. GetPartVersion falls back from part history to the
''' last-modified version and finally to the ug_inspect tool.
''' </summary>
Public Class VersLib
    ''' <summary>
    ''' IsAlive returns these values. The values from Deleted to Alive are a cast of the result of
    ''' ufs.Obj.AskStatus, and None stands for a failed or impossible check.
    ''' </summary>
    Public Enum ObjectStatus
        None = -1
        Deleted = 0
        Temporary = 1
        Condemned = 2
        Alive = 3
    End Enum
    ''' <summary>
    ''' Holds the most recently constructed instance. DirectoryComparer calls SingleFromName through
    ''' it, so sorting needs an instance to exist, and each new instance takes over this field.
    ''' </summary>
    Private Shared vlib As VersLib
    Private sess As NXOpen.Session
    Private ufs As NXOpen.UF.UFSession
    Private nxui As NXOpen.UI
    ''' <summary>
    ''' Holds the directory that should contain ugraf.exe and ug_inspect.exe. GetInspectExe and
    ''' GetNXVersionFromFile replace it through GetRootDir when it is Nothing or no longer exists.
    ''' </summary>
    Private ugrd As String
    ''' <summary>
    ''' Holds the version number that the GetVersion predicate looks for. GetPartVersion must set it
    ''' before each Array.Find call.
    ''' </summary>
    Private ufver As Integer
    ''' <summary>
    ''' A fixed en-US culture, so that parsing and formatting always use '.' as the decimal point
    ''' whatever the machine locale is.
    ''' </summary>
    Private nxci As CultureInfo
    ''' <summary>
    ''' Recognises program names in text, for example "NX 12.0" out of "NX 12.0.2", "NX 1847",
    ''' "NX2306", "NXV3.0", "Refile Part V10.0" and "Unigraphics V18".
    ''' </summary>
    Private _versre As Regex
    ''' <summary>
    ''' Maps a release name such as "NX 12.0" to its base install directory. The two arrays below
    ''' are copied from its Keys and Values, so index i of one array matches index i of the other,
    ''' and GetCRMainVersion expects the names in ascending version order.
    ''' </summary>
    Private _installedversions As Dictionary(Of String, String)
    Private _installedversionnames() As String
    Private _installedversionvalues() As String
    ''' <summary>
    ''' No handler can be attached while the constructor runs, so the constructor keeps its own
    ''' messages in prelogs, which GetPreLogs returns.
    ''' </summary>
    Public Event logmsg(msg As String)
    Private prelogs As List(Of String)
    ''' <summary>
    ''' The steps must run in this order: find the root directory, read the registry, fall back to a
    ''' single directory, then build the name and directory arrays. The constructor runs outside NX
    ''' when sess is Nothing.
    ''' </summary>
    Public Sub New(Optional sess As Session = Nothing, Optional ufs As UF.UFSession = Nothing, Optional nxui As NXOpen.UI = Nothing)
        vlib = Me
        Me.sess = sess
        Me.ufs = ufs
        Me.nxui = nxui
        prelogs = New List(Of String)
        nxci = CultureInfo.GetCultureInfo("en-US")
        _versre = New Regex("(NX\s(\d|\d{2}|\d{4})\.\d{1,4}|NX\s{0,1}(\d{4}|V\d{1,2}\.\d)|Refile Part\sV\d{1,2}\.\d|Unigraphics\sV\d{1,2})")
        Dim UGII_ROOT_DIR As String = "UGII_ROOT_DIR"
        Dim UGII_BASE_DIR As String = "UGII_BASE_DIR"
        Dim ugbd As String
        ' Outside NX the root comes from UGII_ROOT_DIR. Inside NX it is UGII_BASE_DIR\NXBIN, taken
        ' from the session.
        If sess Is Nothing Then
            ugrd = Environment.GetEnvironmentVariable(UGII_ROOT_DIR)
        Else
            ugrd = Path.Combine(sess.GetEnvironmentVariableValue(UGII_BASE_DIR), "NXBIN")
        End If
        ' GetRootDir always returns a path, ending with the current directory, so after this block
        ' ugrd is never Nothing. The usage message is logged only when that path exists.
        If ugrd Is Nothing Then
            prelogs.Add("VersLib Sub New" & vbTab & "Missing Environment Variable " & UGII_ROOT_DIR & ", trying to find alternative Solution.")
            ugrd = GetRootDir()
            If ugrd IsNot Nothing AndAlso Directory.Exists(ugrd) Then
                prelogs.Add("VersLib Sub New" & vbTab & "Using Directory " & ugrd & " as " & UGII_ROOT_DIR)
            End If
        End If
        ' The result is Nothing only when the 64-bit HKLM hive or its SOFTWARE key can't be
        ' opened. An empty dictionary skips the fallback and leaves both arrays with length 0.
        _installedversions = ReadNXVersionsFromRegistry()
        If _installedversions Is Nothing Then
            prelogs.Add("VersLib Sub New" & vbTab & "Error reading NX versions from Registry, please check your NX Installation.")
            If sess Is Nothing Then
                ugbd = Environment.GetEnvironmentVariable(UGII_BASE_DIR)
            Else
                ugbd = sess.GetEnvironmentVariableValue(UGII_BASE_DIR)
            End If
            ' Takes the version from the folder name. For example "...\NX 12.0" parses to 12 and
            ' becomes "NX 12.0", while "...\NX2306" parses to 2306 and, being over 12, is
            ' formatted with F0 as "NX 2306".
            Dim fs As String = "F1"
            If Not ugbd Is Nothing AndAlso Directory.Exists(ugbd) Then
                Dim v = SingleFromName(ugbd)
                If v > 12 Then fs = "F0"
                _installedversions = New Dictionary(Of String, String)
                _installedversions.Add("NX " & v.ToString(fs, nxci), ugbd)
            ElseIf ugrd IsNot Nothing AndAlso Directory.Exists(ugrd) Then
                Dim v = SingleFromName(ugrd)
                If v > 12 Then fs = "F0"
                ' ugrd points at ...\NXBIN, so its parent is the base directory. Trimming a
                ' trailing separator first stops GetDirectoryName from returning the NXBIN folder
                ' itself, so "...\NX 12.0\NXBIN\" gives "...\NX 12.0".
                ugbd = Path.GetDirectoryName(ugrd.TrimEnd("/"c, "\"c))
                _installedversions = New Dictionary(Of String, String)
                _installedversions.Add("NX " & v.ToString(fs, nxci), ugbd)
            End If
        End If
        If _installedversions IsNot Nothing Then
            ReDim _installedversionnames(_installedversions.Count - 1)
            _installedversions.Keys.CopyTo(_installedversionnames, 0)
            ReDim _installedversionvalues(_installedversions.Count - 1)
            _installedversions.Values.CopyTo(_installedversionvalues, 0)
        End If
    End Sub
    ''' <summary>
    ''' Orders pairs by the version read from their Key, scaled by 10 before the integer cast. For
    ''' example 11.0 against 12.0 gives -10, while 12.0 against 12.04 gives CInt(-0.4), which is 0,
    ''' so the two count as equal.
    ''' </summary>
    Private Class DirectoryComparer
        Implements IComparer(Of KeyValuePair(Of String, String))
        Public Function Compare(x As KeyValuePair(Of String, String), y As KeyValuePair(Of String, String)) As Integer Implements IComparer(Of KeyValuePair(Of String, String)).Compare
            Dim fx = vlib.SingleFromName(x.Key) * 10
            Dim fy = vlib.SingleFromName(y.Key) * 10
            Return CInt(fx - fy)
        End Function
    End Class
    Private Function ReadNXVersionsFromRegistry() As Dictionary(Of String, String)
        Dim rkbs, sw, nx, rx, nxi, nxbin, ugraf, vbase, vinst As String
        Dim knames() As String
        Dim k As RegistryKey = Nothing
        Dim lnxdirs As List(Of KeyValuePair(Of String, String))
        Try
            ' Always reads the 64-bit view, so the same keys are found whether the host process is
            ' 32-bit or 64-bit.
            k = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        Catch ex As Exception
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Registry Key " & RegistryHive.LocalMachine.ToString & " not found, exiting ...", True)
            Return Nothing
        End Try
        If k Is Nothing Then Return Nothing
        knames = k.GetSubKeyNames
        rkbs = "SOFTWARE"
        If Array.IndexOf(knames, rkbs) = -1 Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Registry Key " & RegistryHive.LocalMachine.ToString & "\" & rkbs & " not found, exiting ...", True)
            k.Close()
            Return Nothing
        End If
        Dim rksw As RegistryKey = k.OpenSubKey(rkbs)
        knames = rksw.GetSubKeyNames
        rx = ""
        nx = ""
        lnxdirs = New List(Of KeyValuePair(Of String, String))
        sw = "Unigraphics Solutions"
        vbase = "UGII_BASE_DIR"
        vinst = "INSTALLDIR"
        If Array.IndexOf(knames, sw) = -1 Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Registry Key " & rkbs & "\" & sw & " not found.", True)
        Else
            Dim rksws As RegistryKey = rksw.OpenSubKey(sw)
            Dim rknxbin As RegistryKey
            knames = rksws.GetSubKeyNames
            Dim ts As String = "NX"
            If Array.IndexOf(knames, ts) = -1 Then
                Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Registry Key " & sw & "\" & ts & " not found.", True)
            Else
                Dim rknx As RegistryKey = rksws.OpenSubKey(ts)
                knames = rknx.GetSubKeyNames
                For i As Integer = 0 To knames.Length - 1
                    rknxbin = rknx.OpenSubKey(knames(i))
                    nx = ""
                    If Array.IndexOf(rknxbin.GetValueNames, vbase) > -1 Then
                        nx = CStr(rknxbin.GetValue(vbase)).TrimEnd("\")
                    End If
                    Dim r As Single
                    ' A numeric subkey name such as "12.0" is used directly. Any other name takes
                    ' its version from the last folder of the base directory. Either way F1
                    ' formatting is applied, so 1847 becomes "NX 1847.0".
                    If Single.TryParse(knames(i), Globalization.NumberStyles.Float, nxci, r) = False Then
                        r = SingleFromName(Path.GetFileName(nx))
                    End If
                    rx = ts & " " & r.ToString("F1", nxci)
                    lnxdirs.Add(New KeyValuePair(Of String, String)(rx, nx))
                    rknxbin.Close()
                Next
                rknx.Close()
            End If
            rksws.Close()
        End If
        nxi = "Siemens"
        knames = rksw.GetSubKeyNames
        If Array.IndexOf(knames, nxi) = -1 Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Registry Key " & rkbs & "\" & nxi & " not found.", True)
        Else
            Dim rknxi As RegistryKey = rksw.OpenSubKey(nxi)
            Dim rknxbin As RegistryKey
            knames = rknxi.GetSubKeyNames
            For i As Integer = 0 To knames.Length - 1
                If Not knames(i).StartsWith("NX ") Then Continue For
                rknxbin = rknxi.OpenSubKey(knames(i))
                nx = ""
                If Array.IndexOf(rknxbin.GetValueNames, vbase) > -1 Then
                    nx = CStr(rknxbin.GetValue(vbase)).TrimEnd("\")
                End If
                ' Falls back to INSTALLDIR when the UGII_BASE_DIR value is missing or empty.
                If nx = "" Then
                    nx = CStr(rknxbin.GetValue(vinst, "")).TrimEnd("\")
                End If
                rx = knames(i)
                lnxdirs.Add(New KeyValuePair(Of String, String)(rx, nx))
                rknxbin.Close()
            Next
            rknxi.Close()
        End If
        rksw.Close()
        k.Close()
        ' Sorting ascending here puts the keys in ascending order in the result, and both
        ' GetCRMainVersion and the constructor arrays rely on that order.
        lnxdirs.Sort(New DirectoryComparer)
        ReadNXVersionsFromRegistry = New Dictionary(Of String, String)
        nxbin = "NXBIN"
        sw = ""
        ugraf = "ugraf.exe"
        For i As Integer = 0 To lnxdirs.Count - 1
            If Directory.Exists(lnxdirs(i).Value) = False Then Continue For
            sw = Path.Combine(lnxdirs(i).Value, nxbin)
            If Directory.Exists(sw) AndAlso File.Exists(Path.Combine(sw, ugraf)) Then
                ReadNXVersionsFromRegistry.Item(lnxdirs(i).Key) = lnxdirs(i).Value
            End If
        Next
    End Function
    ''' <summary>
    ''' Maps a version string to the installed release name at or just below it. With "NX 11.0", "NX
    ''' 12.0" and "NX 1847" installed: "NX 12.0.2" gives "NX 12.0", "NX 1500" gives "NX 12.0", "NX
    ''' 1872" gives "NX 1847", and "NX 10" is returned unchanged.
    ''' </summary>
    Public Function GetCRMainVersion(ByVal version As String) As String
        Dim fversion As Single
        Dim nmatch, vmatch As String
        Dim regvers As New Regex("\d{1,4}\.?\d?")
        Dim vmin, vmax, vn As Single
        ' The pattern takes the first number, with at most one decimal digit, so "NX 12.0.2"
        ' yields "12.0" and "NX 1847" yields "1847".
        nmatch = regvers.Match(version).Value
        If Single.TryParse(nmatch, NumberStyles.Any, nxci, fversion) = False Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Cannot read CR Version from """ & version & """", True)
            Return version
        End If
        If _installedversionnames Is Nothing OrElse _installedversionnames.Length = 0 Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Cannot determine CR Version due to missing install data.", True)
            Return version
        End If
        ' Input older than the first, oldest installed name is returned as it is.
        vmin = Single.Parse(regvers.Match(_installedversionnames(0)).Value, NumberStyles.Any, nxci)
        If fversion < vmin Then
            'return given input for to far in the past installations
            Return version
        End If
        ' Index 0 never takes the vn > fversion branch, because its value equals vmin and fversion
        ' is at least vmin, so i - 1 is never negative.
        For i As Integer = 0 To _installedversionnames.Length - 1
            vmatch = regvers.Match(_installedversionnames(i)).Value
            If Single.TryParse(vmatch, NumberStyles.Any, nxci, vn) Then
                If vn = fversion Then Return _installedversionnames(i)
                If vn > fversion Then
                    Return _installedversionnames(i - 1)
                End If
            End If
        Next
        ' Reached when every installed release is below the input. The newest release is then
        ' rebuilt from its number, using F0 above 12 and F1 otherwise.
        vmax = Single.Parse(regvers.Match(_installedversionnames(_installedversionnames.Length - 1)).Value, NumberStyles.Any, nxci)
        If fversion >= vmax Then
            Dim fs As String = "F1"
            If vmax > 12 Then fs = "F0"
            Return "NX " & vmax.ToString(fs, nxci)
        End If
        Return version
    End Function
    ''' <summary>
    ''' Returns the dictionary field itself. NXVersions and NXInstallDirs were copied from it in the
    ''' constructor and do not follow later changes to it. It can be Nothing when neither the
    ''' registry nor the fallback found anything.
    ''' </summary>
    Public ReadOnly Property NXInstallations() As Dictionary(Of String, String)
        Get
            Return _installedversions
        End Get
    End Property
    Public ReadOnly Property NXVersions() As String()
        Get
            Return _installedversionnames
        End Get
    End Property
    Public ReadOnly Property NXInstallDirs() As String()
        Get
            Return _installedversionvalues
        End Get
    End Property
    Public ReadOnly Property VersionRegex() As Regex
        Get
            Return _versre
        End Get
    End Property
    ''' <summary>
    ''' Narrows the name to the first program-name match, keeps its digits, dots and minus signs,
    ''' and parses the rest. For example "NX 12.0.2" gives 12, and "Unigraphics V18" gives 18.
    ''' Nothing, or text that does not parse, returns Single.MinValue.
    ''' </summary>
    Public Function SingleFromName(ByVal name As String) As Single
        If name Is Nothing Then Return Single.MinValue
        If _versre.IsMatch(name) Then name = _versre.Match(name).Value
        Dim digits As String = ReadDigitsAndDots(name)
        Dim num As Single
        If Single.TryParse(digits, Globalization.NumberStyles.Float, nxci, num) Then Return num
        Return Single.MinValue
    End Function
    ''' <summary>
    ''' Without a regex match, every digit in the text is concatenated, so "abc 3.1-x" gives "3.1-",
    ''' which SingleFromName then fails to parse.
    ''' </summary>
    Public Function ReadDigitsAndDots(ByVal strval As String) As String
        Dim chars As String = ""
        If strval Is Nothing Then Return ""
        If _versre.IsMatch(strval) Then strval = _versre.Match(strval).Value
        For i As Integer = 0 To strval.Length - 1
            If strval.Chars(i) = """"c Then Continue For
            If Char.IsDigit(strval.Chars(i)) OrElse strval.Chars(i) = "."c OrElse strval.Chars(i) = "-"c Then
                chars &= strval.Chars(i)
            End If
        Next
        Return chars
    End Function
    ''' <summary>
    ''' Returns -1 for a missing part, -1 for a part with one history entry and no file, and -2 for
    ''' a part that is not alive; otherwise it returns the release that last saved the part. It
    ''' picks the history save nearest before the file's write time, compares that with the
    ''' last-modified version from ufs, and resolves program names through
    ''' PartVersionFromHistoryEvent. Failing that, it uses the latest timestamped entry, and finally
    ''' ug_inspect.
    ''' </summary>
    Public Function GetPartVersion(prt As BasePart) As Single
        If prt Is Nothing Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Partvariable is not set.", True)
            Return -1
        End If
        If prt IsNot Nothing AndAlso Me.IsAlive(prt) <> ObjectStatus.Alive Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Part is not alive anymore.", True)
            Return -2
        End If
        ' Without ufs only a message is logged. lmodver then stays -1, so the timestamp path or
        ' ug_inspect decides the result.
        If ufs Is Nothing Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "No UFSession available, cannot evaluate LastModifiedVersion.", True)
        End If
        Dim mingap, gap As System.TimeSpan
        Dim texecut As DateTime
        Dim tdchange As TimeSpan
        Dim hinfo = prt.GetHistoryInformation
        ' This file time is the reference for every history timestamp in the loop below.
        Dim tsave As DateTime = File.GetLastWriteTime(prt.FullPath)
        Dim vsave As Integer = -1
        gap = System.TimeSpan.MinValue
        Dim tavailable As DateTime()
        Dim lmodver As Integer = -1
        Dim tag As Tag
        Dim lmatch As Match
        ' tavailable and saveversions are parallel to hinfo. They are sorted together later to
        ' find the version with the latest timestamp.
        ReDim tavailable(hinfo.Length - 1)
        Dim saveversions(hinfo.Length - 1) As Integer
        Dim ismodified As Boolean
        If hinfo.Length = 1 AndAlso File.Exists(prt.FullPath) = False Then Return -1
        mingap = System.TimeSpan.MaxValue
        ' Keeps the history entry with the smallest non-negative gap to the write time. For
        ' example, with the file written at 10:05 and entries at 10:04 (version 7) and 09:00
        ' (version 6), the gaps are 1 and 65 minutes, so vsave becomes 7.
        For i As Integer = 0 To hinfo.Length - 1
            If Date.TryParse(hinfo(i).Time, texecut) AndAlso _versre.IsMatch(hinfo(i).Program) Then
                gap = tsave.Subtract(texecut)
                ' A timestamp that falls in daylight saving time is shifted back by the year's DST
                ' delta before the gap is computed. With a one-hour delta, 14:30 becomes 13:30.
                If texecut.IsDaylightSavingTime Then
                    tdchange = TimeZone.CurrentTimeZone.GetDaylightChanges(texecut.Year).Delta
                    'execute date had DST, we have to adjust this, so DST is corectly considered.
                    texecut = texecut.Subtract(tdchange)
                    gap = tsave.Subtract(texecut)
                End If
                If gap.TotalMinutes < 0 Then Continue For
                tavailable(i) = texecut    'timestamp available
                If gap < mingap Then
                    mingap = gap
                    vsave = hinfo(i).Version  'lastest available version
                End If
            Else
                gap = System.TimeSpan.MaxValue
                If Date.Compare(texecut, System.DateTime.MinValue) > 0 Then
                    tavailable(i) = texecut
                Else
                    tavailable(i) = System.DateTime.MinValue
                End If
            End If
            saveversions(i) = hinfo(i).Version
        Next
        lmodver = -1
        tag = NXOpen.Tag.Null
        Try
            tag = prt.Tag
        Catch ex As Exception
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & ex.Message & vbNewLine & "Error reading Part Tag.", True)
        End Try
        If ufs IsNot Nothing AndAlso tag <> NXOpen.Tag.Null Then
            Try
                ufs.Part.AskLastModifiedVersion(tag, lmodver)
            Catch ex As Exception
                Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & ex.Message & vbNewLine & "Error reading LastModifiedVersion", True)
            End Try
            ismodified = ufs.Part.IsModified(prt.Tag)
            'adjusting the last modified version
            If lmodver = hinfo(0).Version Then
                ' A last-modified version equal to the first history entry's version is lowered by
                ' one, but never below 1, so 5 becomes 4 and 1 stays 1.
                lmodver = Math.Max(1, lmodver - 1)
            End If
        End If
        'trying to find the correct version from the part
        Dim lmversion, svnum, ivernum As Single
        lmversion = -1
        If vsave > -1 AndAlso lmodver > -1 Then
            ' When the nearest save and the last change share a version, that save's program name
            ' decides the result directly.
            If lmodver = vsave Then
                'current object was saved after last change
                ufver = lmodver
                lmversion = PartVersionFromHistoryEvent(Array.Find(hinfo, AddressOf GetVersion))
                If lmversion > -1 Then
                    'a version could be evaluated with the correct program info, return
                    Return lmversion
                End If
            End If
            ufver = vsave
            ' When the nearest save is newer than the last change, the save's release wins.
            ' Otherwise the larger of the two resolved releases is returned.
            svnum = PartVersionFromHistoryEvent(Array.Find(hinfo, AddressOf GetVersion))
            'We are in a second save of a part without modification

            If svnum > -1 AndAlso vsave > lmodver Then Return svnum
            'from serial version number and modification version a single version could be evaluated with the correct program info, return it
            ufver = lmodver
            ivernum = PartVersionFromHistoryEvent(Array.Find(hinfo, AddressOf GetVersion))
            If ivernum = svnum Then Return ivernum
            Return Math.Max(ivernum, svnum)
        End If
        'if lmodver = -1 we try now another method
        Array.Sort(tavailable, saveversions)
        ' Array.Sort sorted tavailable ascending and carried saveversions along, so the last
        ' element is the version with the latest timestamp.
        ufver = saveversions(saveversions.Length - 1)
        Dim hevent = Array.Find(hinfo, AddressOf GetVersion)
        lmatch = _versre.Match(hevent.Program)
        If lmatch.Success Then
            lmversion = PartVersionFromHistoryEvent(hevent)
            'the oldest found HistoryEvent can also be successfully interpreted
            If lmversion > -1 Then
                Return lmversion
            End If
        End If
        'first less or current version was saved with CR, we are still not sure if the CR was installed if NX was patched
        lmversion = GetPartVersionFromUGInspect(GetInspectExe(Nothing), prt.FullPath)
        ' This value comes from running ug_inspect from the current root directory. It is -1 when
        ' the tool is not found or reports no release line.
        Return lmversion
    End Function
    ''' <summary>
    ''' Turns a history program name into an installed release number. For example "NX 12.0.2"
    ''' matches "NX 12.0", parses to 12 and maps through GetCRMainVersion to "NX 12.0", which gives
    ''' 12. "NX 1847.1" is truncated to 1847. A match below the oldest installed release comes back
    ''' unchanged, as in "NX 10", which gives 10.
    ''' </summary>
    Private Function PartVersionFromHistoryEvent(ByVal hevent As BasePart.HistoryEventInformation) As Single
        Dim pmatch, pname As String
        Dim fversion As Single = -1
        Dim vmatch As Match = _versre.Match(hevent.Program)
        If vmatch.Success Then
            pname = vmatch.Value
            ' Keeping digits and dots makes "NX 12.0", "NXV3.0" and "Refile Part V10.0" plain numbers.
            pmatch = ReadDigitsAndDots(pname)
            If Single.TryParse(pmatch, NumberStyles.Any, nxci, fversion) Then
                'truncate point position
                If fversion > 12 Then fversion = Math.Truncate(fversion)
                pname = GetCRMainVersion("NX " & fversion.ToString(nxci))
                Single.TryParse(pname.Replace("NX ", "").Trim, NumberStyles.Any, nxci, fversion)
            End If
        Else
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Cannot find Program Information of Part Version " & hevent.Version & " saved at " & hevent.Time, True)
        End If
        Return fversion
    End Function
    ''' <summary>
    ''' A part counts as Alive when reading its Leaf name gives a non-empty string; any failure
    ''' leaves None. Other tagged objects need ufs and report the status that ufs gives for their
    ''' tag.
    ''' </summary>
    Private Function IsAlive(ByVal tobj As TaggedObject) As ObjectStatus
        IsAlive = ObjectStatus.None
        If TypeOf tobj Is BasePart Then
            Try
                Dim bp As BasePart = CType(tobj, BasePart)
                If bp.Leaf.Length > 0 Then Return ObjectStatus.Alive
            Catch ex As Exception
                IsAlive = ObjectStatus.None
            End Try
        Else    'handling any NXOpen.Tagged Object
            If ufs Is Nothing Then
                Write2Log("UFSession not avaliable", True)
                Return ObjectStatus.None
            End If
            Try
                IsAlive = ufs.Obj.AskStatus(tobj.Tag)
            Catch ex As NXOpen.NXException
                If ex.ErrorCode = 3615013 Then
                    '3615013 - operation only allowed on input alive object
                End If
            Catch ex As Exception
                IsAlive = ObjectStatus.None
            End Try
        End If
    End Function
    ''' <summary>
    ''' Prefixes the message with the application title when asked. If building that text throws,
    ''' the exception message is raised in place of the original message.
    ''' </summary>
    Private Sub Write2Log(ByVal msg As String, ByVal useprefix As Boolean)
        Try
            If useprefix Then
                RaiseEvent logmsg(My.Application.Info.Title & vbTab & msg)
            Else
                RaiseEvent logmsg(msg)
            End If
        Catch ex As Exception
            RaiseEvent logmsg(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Predicate for Array.Find. It compares each event with the ufver field, because the predicate
    ''' signature cannot take the wanted version as an argument.
    ''' </summary>
    Private Function GetVersion(ByVal histevent As BasePart.HistoryEventInformation) As Boolean
        If histevent.Version = ufver Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Tries, in order: the UGII_ROOT_DIR variable, UGII_BASE_DIR\NXBIN from the environment and
    ''' then from the session, then the Siemens\NX* folders under the Program Files directories,
    ''' newest first and only those with ugraf.exe, then the home directory, and finally the current
    ''' directory. It never returns Nothing.
    ''' </summary>
    Private Function GetRootDir() As String
        Dim UGII_ROOT_DIR, UGII_BASE_DIR, nxbin As String
        UGII_ROOT_DIR = "UGII_ROOT_DIR"
        GetRootDir = Environment.GetEnvironmentVariable(UGII_ROOT_DIR)
        If GetRootDir IsNot Nothing AndAlso Directory.Exists(GetRootDir) Then Return GetRootDir
        UGII_BASE_DIR = "UGII_BASE_DIR"
        nxbin = "NXBIN"
        Dim nxbasedir As String = Environment.GetEnvironmentVariable(UGII_BASE_DIR)
        If nxbasedir IsNot Nothing AndAlso Directory.Exists(nxbasedir) Then
            GetRootDir = Path.Combine(nxbasedir, nxbin)
            If GetRootDir IsNot Nothing AndAlso Directory.Exists(GetRootDir) Then
                Return GetRootDir
            End If
        End If
        If sess IsNot Nothing Then
            nxbasedir = sess.GetEnvironmentVariableValue(UGII_BASE_DIR)
            If nxbasedir IsNot Nothing AndAlso Directory.Exists(nxbasedir) Then
                GetRootDir = Path.Combine(nxbasedir, nxbin)
                If GetRootDir IsNot Nothing AndAlso Directory.Exists(GetRootDir) Then
                    Return GetRootDir
                End If
            End If
        End If
        Dim lprogdirs As New List(Of String)
        Dim ldir As String
        ldir = Environment.GetEnvironmentVariable("ProgramFiles")
        If ldir IsNot Nothing AndAlso Directory.Exists(ldir) Then lprogdirs.Add(ldir)
        ldir = Environment.GetEnvironmentVariable("ProgramW6432")
        ' ProgramFiles and ProgramW6432 can name the same folder, and the Contains check stops it
        ' from being scanned twice.
        If ldir IsNot Nothing AndAlso Directory.Exists(ldir) AndAlso lprogdirs.Contains(ldir) = False Then lprogdirs.Add(ldir)
        ldir = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        If ldir IsNot Nothing AndAlso Directory.Exists(ldir) AndAlso lprogdirs.Contains(ldir) = False Then lprogdirs.Add(ldir)
        Dim ugraf As String = "ugraf.exe"
        Dim sn, snx As String
        Dim dirs() As String
        Dim ndirs As List(Of KeyValuePair(Of String, String))
        'to keep the environments a little clean, we will not setup the environment var UGII_ROOT_DIR at this point
        For i As Integer = 0 To lprogdirs.Count - 1
            sn = Path.Combine(lprogdirs(i), "Siemens")
            If sn IsNot Nothing AndAlso Directory.Exists(sn) Then
                dirs = Directory.GetDirectories(sn, "NX*")
                ndirs = New List(Of KeyValuePair(Of String, String))
                For j As Integer = 0 To dirs.Length - 1
                    ' The folder filter "NX*" alone would also accept names without a version. The
                    ' regex keeps only folders such as "NX 12.0" or "NX2306".
                    If _versre.IsMatch(dirs(j)) Then
                        ndirs.Add(New KeyValuePair(Of String, String)(dirs(j), ""))
                    End If
                Next
                ndirs.Sort(New DirectoryComparer)
                For j As Integer = ndirs.Count - 1 To 0 Step -1
                    snx = ndirs(j).Key
                    GetRootDir = Path.Combine(snx, nxbin)
                    If GetRootDir IsNot Nothing AndAlso Directory.Exists(GetRootDir) AndAlso File.Exists(Path.Combine(GetRootDir, ugraf)) Then
                        Return GetRootDir
                    End If
                Next
            End If
        Next
        'not NX installed or no admin rights, still need a home to make our things work
        Dim hdrive As String = Environment.GetEnvironmentVariable("HOMEDRIVE")
        Dim hpath As String = Environment.GetEnvironmentVariable("HOMEPATH")
        ' HOMEDRIVE and HOMEPATH are joined directly, for example "C:" and "\Users\name" give
        ' "C:\Users\name".
        If hdrive IsNot Nothing AndAlso hpath IsNot Nothing Then
            GetRootDir = hdrive & hpath
        End If
        If GetRootDir IsNot Nothing AndAlso Directory.Exists(GetRootDir) Then
            Return GetRootDir
        End If
        Return Environment.CurrentDirectory
    End Function
    ''' <summary>
    ''' Runs the inspector with "-release" and the quoted part path, then parses the text after the
    ''' first colon of the first stdout line that starts with "Release". For example "Release: NX
    ''' 12.0.2" gives 12. With no such line, "-1" parses to -1. With no colon, IndexOf returns -1,
    ''' so the whole line is used.
    ''' </summary>
    Public Function GetPartVersionFromUGInspect(ByVal inspexe As String, ByVal p As String) As Single
        If inspexe Is Nothing Then
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "No UGInspect given to determine Part Version.", True)
            Return -1
        End If
        Dim lineval As String
        Dim outline As String
        Dim inspproc As New System.Diagnostics.Process()
        inspproc.StartInfo.FileName = inspexe
        inspproc.StartInfo.RedirectStandardOutput = True
        inspproc.StartInfo.StandardOutputEncoding = Encoding.UTF8
        inspproc.StartInfo.UseShellExecute = False
        inspproc.StartInfo.CreateNoWindow = True
        inspproc.StartInfo.Arguments = " -release """ & p & """"
        inspproc.Start()
        Dim s As StreamReader = inspproc.StandardOutput
        lineval = "-1"
        Do Until s.EndOfStream
            outline = s.ReadLine
            If outline.StartsWith("Release") Then
                lineval = outline.Substring(outline.IndexOf(":") + 1)
                Exit Do
            End If
        Loop
        s.Close()
        inspproc.Dispose()
        ' SingleFromName applies the program-name regex first, so any extra words after the colon
        ' are dropped.
        Return SingleFromName(lineval)
    End Function
    ''' <summary>
    ''' Looks for ug_inspect.exe in the given folder or in the refreshed root directory. It returns
    ''' that path with the extension removed, or Nothing after logging when the file is missing.
    ''' </summary>
    Public Function GetInspectExe(Optional ByVal rootdir As String = Nothing) As String
        Dim rdir As String
        If rootdir Is Nothing Then
            If ugrd Is Nothing OrElse Directory.Exists(ugrd) = False Then
                ugrd = GetRootDir()
            End If
            rdir = System.IO.Path.Combine(ugrd, "ug_inspect.exe")
        Else
            rdir = System.IO.Path.Combine(rootdir, "ug_inspect.exe")
        End If

        If System.IO.File.Exists(rdir) Then
            Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(rdir), System.IO.Path.GetFileNameWithoutExtension(rdir))
        Else
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & rdir & " not found", True)
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns a copy of the messages the constructor stored before any logmsg handler could be
    ''' attached.
    ''' </summary>
    Public Function GetPreLogs() As String()
        If prelogs Is Nothing Then prelogs = New List(Of String)
        Return prelogs.ToArray
    End Function
    ''' <summary>
    ''' Without ufs it first tries the main release derived from ugraf.exe and returns it when it is
    ''' positive. Otherwise the release string stays empty and the result is -1.
    ''' </summary>
    Public Function GetNXVersion() As Single
        If ufs Is Nothing Then
            Write2Log("UFSession not avaliable", True)
            GetNXVersion = SingleFromName(GetNXVersionFromFile(Nothing)(2))
            If GetNXVersion > 0 Then Return GetNXVersion
        End If
        Dim r, value As String
        Dim c As Char
        r = ""
        value = ""
        If ufs IsNot Nothing Then
            ufs.UF.GetRelease(r)
        End If
        ' Keeps digits and punctuation and restarts on every space, so only the last
        ' space-separated token counts. For example "NX 1847" gives 1847. That token must parse as
        ' one number with an optional sign and a single decimal point.
        For Each c In r.ToCharArray
            If Char.IsDigit(c) OrElse Char.IsPunctuation(c) Then
                value &= c
            End If
            If Char.IsSeparator(c) Then value = ""
        Next
        If Single.TryParse(value, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign, nxci, GetNXVersion) = False Then
            Write2Log("Cannot evaluate NX Version", True)
            Return -1
        End If
    End Function
    Public Function GetNXVersionFromFile(Optional ByVal rootdir As String = Nothing) As String()
        Dim r As String
        Dim nxvers() As String
        If rootdir Is Nothing Then
            If ugrd Is Nothing OrElse Not Directory.Exists(ugrd) Then
                ugrd = GetRootDir()
            End If
            r = System.IO.Path.Combine(ugrd, "ugraf.exe")
        Else
            r = System.IO.Path.Combine(rootdir, "ugraf.exe")
        End If
        nxvers = New String(2) {}
        If File.Exists(r) Then
            Try
                Dim finfo As System.Diagnostics.FileVersionInfo
                finfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(r)
                nxvers(0) = "NX " & finfo.FileMajorPart
                nxvers(1) = "NX " & finfo.FileVersion
                nxvers(2) = GetCRMainVersion(nxvers(0))
            Catch ex As Exception
                Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & ex.Message, True)
            End Try
        Else
            ' Falls back to the first folder segment of the root directory that starts with "NX"
            ' and has a positive version. The segment "NXBIN" parses to Single.MinValue, so it is
            ' skipped.
            Write2Log(System.Reflection.MethodBase.GetCurrentMethod.Name & vbTab & "Cannot read NX Version from " & r & ", trying Path " & ugrd, True)
            Dim fv As Single
            Dim ptxt() As String
            ptxt = ugrd.Split(New Char() {System.IO.Path.DirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
            For Each p As String In ptxt
                p = p.Trim
                If p.StartsWith("NX") Then
                    fv = SingleFromName(p)
                    If fv > 0 Then
                        ' Element 0 is formatted in the current culture and element 1 in en-US, so
                        ' on a comma-decimal machine the two can differ for fractional versions.
                        nxvers(0) = "NX " & fv.ToString
                        nxvers(1) = "NX " & fv.ToString(nxci)
                        nxvers(2) = GetCRMainVersion(nxvers(0))
                        Exit For
                    End If
                End If
            Next
            ' In this branch, elements that are still empty become "NX", so callers always get
            ' three non-null strings here.
            For i As Integer = 0 To nxvers.Length - 1
                If nxvers(i) Is Nothing Then nxvers(i) = "NX"
            Next
        End If
        Return nxvers
    End Function
    ''' <summary>
    ''' Inside NX, session variables are read before process variables, and NX_ names before UGII_
    ''' names. In VB, comparing a string with Nothing is also true for an empty string, so an empty
    ''' value falls through to the next source as well.
    ''' </summary>
    Public Function GetNXVersionFromEnvironment() As String()
        Dim nxvers() As String = New String(2) {}
        If sess Is Nothing Then
            nxvers(0) = Environment.GetEnvironmentVariable("NX_VERSION")
            If nxvers(0) = Nothing Then nxvers(0) = Environment.GetEnvironmentVariable("UGII_VERSION")
            nxvers(1) = Environment.GetEnvironmentVariable("NX_FULL_VERSION")
            If nxvers(1) = Nothing Then nxvers(1) = Environment.GetEnvironmentVariable("UGII_FULL_VERSION")
            nxvers(2) = Environment.GetEnvironmentVariable("NX_COMPATIBLE_BASE_RELEASE_VERSION")
            If nxvers(2) = Nothing Then nxvers(2) = Environment.GetEnvironmentVariable("UGII_VERSION")
        Else
            nxvers(0) = sess.GetEnvironmentVariableValue("NX_VERSION")
            If nxvers(0) = Nothing Then nxvers(0) = sess.GetEnvironmentVariableValue("UGII_VERSION")
            If nxvers(0) = Nothing Then nxvers(0) = Environment.GetEnvironmentVariable("NX_VERSION")
            If nxvers(0) = Nothing Then nxvers(0) = Environment.GetEnvironmentVariable("UGII_VERSION")
            nxvers(1) = sess.GetEnvironmentVariableValue("NX_FULL_VERSION")
            If nxvers(1) = Nothing Then nxvers(1) = sess.GetEnvironmentVariableValue("UGII_FULL_VERSION")
            If nxvers(1) = Nothing Then nxvers(1) = Environment.GetEnvironmentVariable("NX_FULL_VERSION")
            If nxvers(1) = Nothing Then nxvers(1) = Environment.GetEnvironmentVariable("UGII_FULL_VERSION")
            nxvers(2) = sess.GetEnvironmentVariableValue("NX_COMPATIBLE_BASE_RELEASE_VERSION")
            If nxvers(2) = Nothing Then nxvers(2) = sess.GetEnvironmentVariableValue("UGII_VERSION")
            If nxvers(2) = Nothing Then nxvers(2) = Environment.GetEnvironmentVariable("NX_COMPATIBLE_BASE_RELEASE_VERSION")
            If nxvers(2) = Nothing Then nxvers(2) = Environment.GetEnvironmentVariable("UGII_VERSION")
        End If
        ' Only digits, dots and minus signs are kept. A missing variable gives "NX ", and
        ' GetCRMainVersion returns that unchanged because no number can be read from it.
        nxvers(0) = "NX " & ReadDigitsAndDots(nxvers(0))
        nxvers(1) = "NX " & ReadDigitsAndDots(nxvers(1))
        ' Element 2 is recomputed from element 0 as the installed main release at or below it.
        nxvers(2) = GetCRMainVersion(nxvers(0))
        Return nxvers
    End Function
End Class
