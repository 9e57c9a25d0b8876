''' <summary>
''' Checks IniFile against real files in fresh temporary folders, opening each by path and asserting
''' on Config lookups, the Sections list, remarks and section text. Assignments through Config are
''' expected on disk at once, while Save rewrites the file from memory. The last test runs the
''' example as a separate process, because the parameterless constructor picks its file from the
''' running executable.
''' </summary>
Public Class IniFileTests
    ''' <summary>
    ''' Apostrophe lines are comments, one before any section and one before key a; the blank line
    ''' separates Main from Other.
    ''' </summary>
    Private Const Sample As String = "'top" & vbCrLf & "[Main]" & vbCrLf & "'about a" & vbCrLf & "a=1" & vbCrLf &
        "b=2" & vbCrLf & vbCrLf & "[Other]" & vbCrLf & "c=3" & vbCrLf

    ''' <summary>
    ''' A random name under the temp path gives each call its own folder, so tests never share
    ''' files; folders are left behind.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function WriteIni(ByVal text As String) As String
        Dim iniPath As String = Path.Combine(NewFolder(), "test.ini")
        File.WriteAllText(iniPath, text)
        Return iniPath
    End Function

    <Fact>
    Public Sub OpenByPathLoadsSectionsKeysAndComments()
        Dim ini As New IniFile(WriteIni(Sample))
        Assert.Equal(2, ini.Sections.Count)
        Assert.Equal("1", ini.Config("Main", "a"))
        Assert.Equal("3", ini.Config("Other", "c"))
        Assert.Equal("'top" & vbCrLf, ini.Sections.First().Remark)

        ' This key sits before any header; after Save and a reload it is found under the empty
        ' section name, and the sections after it still load.
        Dim keyFirst As String = WriteIni("top=0" & vbCrLf & Sample)
        Dim early As New IniFile(keyFirst)
        early.Save()
        Assert.Equal("0", New IniFile(keyFirst).Config("", "top"))
        Assert.Equal("1", early.Config("Main", "a"))

        ' Opening a missing path yields no sections and creates nothing; the first assignment
        ' creates the file.
        Dim missing As String = Path.Combine(NewFolder(), "new.ini")
        Dim empty As New IniFile(missing)
        Assert.Empty(empty.Sections)
        Assert.False(File.Exists(missing))
        empty.Config("s", "k") = "v"
        Assert.True(File.Exists(missing))
    End Sub

    <Fact>
    Public Sub ReadIgnoresCaseAndGivesEmptyForMissing()
        Dim ini As New IniFile(WriteIni(Sample))
        ' Lookups ignore case in section and key, the default property reads like Config, and a
        ' missing section or key reads as an empty string.
        Assert.Equal("1", ini.Config("MAIN", "A"))
        Assert.Equal("3", ini("other", "C"))
        Assert.Equal("", ini.Config("Nowhere", "a"))
        Assert.Equal("", ini.Config("Main", "c"))
    End Sub

    <Fact>
    Public Sub WriteChangesAndAddsAndStoresAtOnce()
        Dim iniPath As String = WriteIni(Sample)
        Dim ini As New IniFile(iniPath)
        ini.Config("main", "A") = "2"
        ini.Config("New", "Key") = "v"

        Dim again As New IniFile(iniPath)
        Assert.Equal("2", again.Config("Main", "a"))
        Assert.Equal("v", again.Config("new", "key"))
        ' Names added by assignment are expected in upper case ("New" becomes "NEW"), while loaded
        ' names keep the file's casing.
        Dim added As IniFile.iniSection = again.Sections.Last()
        Assert.Equal("NEW", added.Name)
        Assert.Equal("KEY", added.Items.Values.Single().Name)
    End Sub

    <Fact>
    Public Sub SaveRewritesWhatWasLoaded()
        Dim iniPath As String = WriteIni(Sample)
        Dim ini As New IniFile(iniPath)
        ' Replacing the file behind the open object shows that Save writes the in-memory content
        ' instead of merging with the disk.
        File.WriteAllText(iniPath, "[Gone]" & vbCrLf & "x=1" & vbCrLf)
        ini.Save()

        Dim text As String = File.ReadAllText(iniPath)
        Assert.DoesNotContain("Gone", text)
        Assert.True(text.IndexOf("'about a") < text.IndexOf("a=1"))
        Dim again As New IniFile(iniPath)
        Assert.Equal(ini.Sections.Select(Function(s) s.ToString()), again.Sections.Select(Function(s) s.ToString()))
    End Sub

    <Fact>
    Public Sub ListsSectionsItemsAndText()
        Dim ini As New IniFile(WriteIni(Sample))
        Assert.Equal({"Main", "Other"}, ini.Sections.Select(Function(s) s.Name))
        Dim main As IniFile.iniSection = ini.Sections.First()
        Assert.Equal({"a", "b"}, main.Items.Values.Select(Function(i) i.Name))
        Assert.Equal("1", main.Items("A").Value)
        Assert.Equal("'about a" & vbCrLf, main.Items("A").Remark)
        Assert.Equal("", main.Items("B").Remark)
        Assert.Equal("[Other]" & vbCrLf & "c=3" & vbCrLf, ini.Sections.Last().ToString())
    End Sub

    <Fact>
    Public Sub KeyEndsAtFirstEqualsAndCommentsGoToTheNextEntry()
        ' The blank line between the two comments is dropped and both join the next key's remark;
        ' the value keeps everything after the first equals sign.
        Dim iniPath As String = WriteIni("[s]" & vbCrLf & "'one" & vbCrLf & vbCrLf & "'two" & vbCrLf & "k=a=b" & vbCrLf)
        Dim section As IniFile.iniSection = New IniFile(iniPath).Sections.Single()
        Dim item As IniFile.iniItem = section.Items.Values.Single()
        Assert.Equal("k", item.Name)
        Assert.Equal("a=b", item.Value)
        Assert.Equal("'one" & vbCrLf & "'two" & vbCrLf, item.Remark)
        Assert.Equal("", section.Remark)
    End Sub

    <Fact>
    Public Sub RepeatedSectionInAnyCaseThrows()
        ' Headers differing only in case count as a repeat.
        Dim iniPath As String = WriteIni("[Main]" & vbCrLf & "a=1" & vbCrLf & "[MAIN]" & vbCrLf & "b=2" & vbCrLf)
        Assert.Throws(Of ArgumentException)(Function() New IniFile(iniPath))
    End Sub

    ''' <summary>New IniFile() needs an executable of its own, so this runs the example from a temp folder.</summary>
    <Fact>
    Public Sub DefaultFileFollowsApplicationIni()
        Dim folder As String = NewFolder()
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory
        ' The executable and its library are copied so the default file is resolved beside this
        ' copy.
        For Each name As String In {"IniExample.exe", "BrimetoBELLENOTools.dll"}
            File.Copy(Path.Combine(built, name), Path.Combine(folder, name))
        Next
        Dim chosen As String = Path.Combine(folder, "chosen.ini")
        Dim own As String = Path.Combine(folder, "IniExample.ini")
        Dim appIni As String = Path.Combine(folder, "Application.ini")

        ' AppIni under CONFIG names the file the example opens, so the executable's own .ini must
        ' stay uncreated; an empty AppIni falls back to it.
        File.WriteAllText(appIni, "[CONFIG]" & vbCrLf & "AppIni=" & chosen & vbCrLf)
        RunExample(folder, "s k v")
        Assert.Equal("v", New IniFile(chosen).Config("s", "k"))
        Assert.False(File.Exists(own))

        File.WriteAllText(appIni, "[CONFIG]" & vbCrLf & "AppIni=" & vbCrLf)
        RunExample(folder, "s k w")
        Assert.Equal("w", New IniFile(own).Config("s", "k"))
    End Sub

    Private Shared Sub RunExample(ByVal folder As String, ByVal args As String)
        Dim exe As String = Path.Combine(folder, "IniExample.exe")
        Dim start As New Diagnostics.ProcessStartInfo(exe, args)
        ' On Unix the executable runs through mono, and MONO_IOMAP=all lets Mono ignore case in
        ' file paths.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            start = New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & args)
            start.EnvironmentVariables("MONO_IOMAP") = "all"
        End If
        ' Environment variables set on ProcessStartInfo only apply without shell execute.
        start.UseShellExecute = False
        Using run As Diagnostics.Process = Diagnostics.Process.Start(start)
            run.WaitForExit()
            Assert.Equal(0, run.ExitCode)
        End Using
    End Sub
End Class
