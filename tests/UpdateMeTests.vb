''' <summary>
''' Tests the updater against throwaway temporary folders. Each test writes an XML update list and
''' the files it names, then runs one updater entry point. It then checks the status titles raised
''' and the files left on disk. Every updater from NewUpdater appends each onStartUpdate title to
''' Messages, so checks on Messages.Last() depend on the order in which titles are raised. Download
''' tests point the list's folder at a file URI so files are fetched from disk, wait for a final
''' title, then kill leftover UpDatePro.exe processes.
''' </summary>
Public Class UpdateMeTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so this list starts empty every time.
    ''' </summary>
    Private Messages As New List(Of String)

    Private Function NewUpdater() As UpdateMe
        Dim Updater As New UpdateMe
        AddHandler Updater.onStartUpdate, Sub(ByRef nCount As String, nTitle As String) Messages.Add(nTitle)
        Return Updater
    End Function

    Private Function NewFolder() As String
        ' A random name keeps tests apart, and the update subfolder is where SubRunUpdate finds
        ' Update.xml and the new file contents.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder & "\update")
        Return Folder
    End Function

    Private Function UpdateList(ByVal ServerVersion As String, ByVal Files As String, ByVal Targets As String) As String
        Return "<Root><Update><name>Wdic</name><version>" & ServerVersion & "</version><date>2026-12-23</date><note>note</note></Update>" &
            "<Release><folder>file:///none/</folder><version>" & ServerVersion & "</version><files>" & Files & "</files><targets>" & Targets & "</targets></Release></Root>"
    End Function

    <Theory>
    <InlineData("1.0.6.0", "1.0.6.0", "Server Version Is Equal Newer Local Version.")>
    <InlineData("1.0.5.0", "1.0.6.0", "Server Version Is Not Newer Local Version.")>
    <InlineData("1.0.9.0", "1.0.10.0", "Server Version Is Not Newer Local Version.")>
    Public Sub SubGetNewUpdateReportsNoNewerVersion(ByVal ServerVersion As String, ByVal LocalVersion As String, ByVal Expected As String)
        Dim Folder As String = NewFolder()
        IO.File.WriteAllText(Folder & "\server.xml", UpdateList(ServerVersion, "a.txt", "a.txt"))
        Dim Updater As UpdateMe = NewUpdater()
        Updater.OnloneXMLFile = New Uri(Folder & "/server.xml").AbsoluteUri

        ' SubGetNewUpdate returns True here even though nothing newer is found, and also when the
        ' list cannot be read.
        Assert.True(Updater.SubGetNewUpdate(Folder & "\Update.xml", Folder, "Wdic", LocalVersion))
        Assert.Contains("Connected To Update Server", Messages)
        Assert.Equal(Expected, Messages.Last())
    End Sub

    <Fact>
    Public Sub SubGetNewUpdateReportsUnreadableList()
        Dim Folder As String = NewFolder()
        Dim Updater As UpdateMe = NewUpdater()
        ' missing.xml is never written, so reading the list fails.
        Updater.OnloneXMLFile = New Uri(Folder & "/missing.xml").AbsoluteUri

        Assert.True(Updater.SubGetNewUpdate(Folder & "\Update.xml", Folder, "Wdic", "1.0.6.0"))
        Assert.Contains("Could Not Connect To Update Server", Messages)
        Assert.Equal("Main update file Server Error!", Messages.Last())
    End Sub

    <Fact>
    Public Sub SubRunUpdateInstallsFilesWithBackup()
        Dim Folder As String = NewFolder()
        IO.File.WriteAllText(Folder & "\update\Update.xml", UpdateList("1.0.7.0", "a.txt | b.txt", "a.txt | b.txt"))
        For Each Name As String In {"a.txt", "b.txt"}
            IO.File.WriteAllText(Folder & "\" & Name, "old " & Name)
            IO.File.WriteAllText(Folder & "\update\" & Name, "new " & Name)
        Next
        Dim Updater As UpdateMe = NewUpdater()
        Dim Completed As Boolean = False
        ' Completed stays False if the event never fires, so the assertion checks both that it
        ' fired and that it reported success.
        AddHandler Updater.onCompleteUpdate, Sub(onok As Boolean) Completed = onok

        Updater.SubRunUpdate(Folder, "Wdic", "Wdic")
        Assert.True(Completed)
        ' Single() requires exactly one backup subfolder, whose name is taken from the listing
        ' rather than predicted.
        Dim Backup As String = IO.Directory.GetDirectories(Folder & "\Backup").Single()
        For Each Name As String In {"a.txt", "b.txt"}
            Assert.Equal("new " & Name, IO.File.ReadAllText(Folder & "\" & Name))
            Assert.Equal("old " & Name, IO.File.ReadAllText(Backup & "\" & Name))
        Next
    End Sub

    <Fact>
    Public Sub SubRunUpdateInstallsNewFileAndFileInSubfolder()
        Dim Folder As String = NewFolder()
        ' new.txt has no existing target, so the missing added folder must be created, while
        ' sub\b.txt replaces a file and is backed up under the same relative path.
        IO.File.WriteAllText(Folder & "\update\Update.xml", UpdateList("1.0.7.0", "new.txt | b.txt", "added\new.txt | sub\b.txt"))
        IO.Directory.CreateDirectory(Folder & "\sub")
        IO.File.WriteAllText(Folder & "\sub\b.txt", "old b.txt")
        IO.File.WriteAllText(Folder & "\update\b.txt", "new b.txt")
        IO.File.WriteAllText(Folder & "\update\new.txt", "new new.txt")

        NewUpdater().SubRunUpdate(Folder, "Wdic", "Wdic")
        Assert.Equal("new new.txt", IO.File.ReadAllText(Folder & "\added\new.txt"))
        Assert.Equal("new b.txt", IO.File.ReadAllText(Folder & "\sub\b.txt"))
        Dim Backup As String = IO.Directory.GetDirectories(Folder & "\Backup").Single()
        Assert.Equal("old b.txt", IO.File.ReadAllText(Backup & "\sub\b.txt"))
    End Sub

    <Fact>
    Public Sub SubRunUpdateRefusesTargetOutsideFolder()
        Dim Folder As String = NewFolder()
        ' The target resolves to the parent of Folder, and the test expects an error title with
        ' nothing written there.
        IO.File.WriteAllText(Folder & "\update\Update.xml", UpdateList("1.0.7.0", "a.txt", "..\outside.txt"))
        IO.File.WriteAllText(Folder & "\update\a.txt", "new a.txt")

        NewUpdater().SubRunUpdate(Folder, "Wdic", "Wdic")
        Assert.Contains("Error : Invalid file path: ..\outside.txt", Messages)
        Assert.False(IO.File.Exists(IO.Path.GetDirectoryName(Folder) & "\outside.txt"))
    End Sub

    ''' <summary>
    ''' Missing names a listed file that is deliberately not written, to make its download fail.
    ''' Files serves as both the file list and the target list.
    ''' </summary>
    Private Sub Download(ByVal Updater As UpdateMe, ByVal Files As String, ByVal StopAtOnce As Boolean, Optional ByVal Missing As String = "")
        Dim Server As String = NewFolder() & "\update"
        For Each Name As String In Split(Files, " | ")
            If Name <> Missing Then IO.File.WriteAllText(Server & "\" & Name, "content of " & Name)
        Next
        IO.File.WriteAllText(Server & "\Update.xml", UpdateList("1.0.7.0", Files, Files).Replace("file:///none/", New Uri(Server & "/").AbsoluteUri))
        ' The helper waits for a final title instead of assuming downloads have ended when
        ' Downloadfiles returns.
        Dim Ended As New Threading.ManualResetEvent(False)
        AddHandler Updater.onStartUpdate, Sub(ByRef nCount As String, nTitle As String)
                                              ' A download ends with complete, stopped, or an
                                              ' error title carrying this prefix.
                                              If {"System: Download Complete", "System: Download stop by user"}.Contains(nTitle) OrElse nTitle.StartsWith("System: now downloading error") Then Ended.Set()
                                          End Sub
        Updater.Downloadfiles(Server & "\Update.xml")
        If StopAtOnce Then Updater.client_DownloadStop()
        ' The test fails if no final title arrives within 20 seconds.
        Assert.True(Ended.WaitOne(20000))
        Threading.Thread.Sleep(1000)
        For Each Started As Process In Process.GetProcesses()
            ' The command line is read from /proc, which exists only on Linux. Elsewhere
            ' File.Exists is false and nothing is killed.
            Dim CommandLine As String = "/proc/" & Started.Id & "/cmdline"
            If IO.File.Exists(CommandLine) AndAlso IO.File.ReadAllText(CommandLine).Contains("UpDatePro.exe") Then Started.Kill()
        Next
    End Sub

    <Fact>
    Public Sub DownloadfilesFetchesEveryFile()
        ' Downloads land in the update folder beside the assembly holding UpdateMe, not in the
        ' temporary folder.
        Dim Home As String = IO.Path.GetDirectoryName(GetType(UpdateMe).Assembly.Location)
        Dim Updater As UpdateMe = NewUpdater()
        Dim Progress As New List(Of String)
        AddHandler Updater.onDownloadFile, Sub(nprog As Integer, nfile As String) Progress.Add(nfile)

        Download(Updater, "d1.txt | d2.txt", False)
        Assert.Contains("System: Download Complete", Messages)
        For Each Name As String In {"d1.txt", "d2.txt"}
            Assert.Equal("content of " & Name, IO.File.ReadAllText(Home & "\update\" & Name))
            ' For d1.txt the content "content of d1.txt" is 17 characters, written as 17 bytes of
            ' UTF-8, so the expected size text is GetFormatedSize(17).
            Assert.Contains("File : " & Name & ", Size : " & Updater.GetFormatedSize(("content of " & Name).Length), Progress.Last(Function(Line) Line.Contains(Name)))
        Next
    End Sub

    <Fact>
    Public Sub DownloadfilesRefusesFileOutsideUpdateFolder()
        Download(NewUpdater(), "..\outside.txt", False)
        ' A single refused file gives an error title ending "in 0 on 0".
        Assert.Contains("System: now downloading error ..\outside.txt in 0 on 0", Messages)
        Assert.False(IO.File.Exists(IO.Path.GetDirectoryName(GetType(UpdateMe).Assembly.Location) & "\outside.txt"))
    End Sub

    <Fact>
    Public Sub DownloadfilesStopsAtFailedFile()
        Download(NewUpdater(), "m1.txt | m2.txt", False, "m1.txt")
        Assert.Contains("System: now downloading error m1.txt in 1 on 0", Messages)
        ' The failure on m1.txt must end the run before m2.txt starts.
        Assert.DoesNotContain("System: now downloading m2.txt in 1 on 1", Messages)
    End Sub

    <Fact>
    Public Sub DownloadStopEndsWithoutHandOver()
        Download(NewUpdater(), "s1.txt | s2.txt", True)
        ' Stopping must make the stop title the final one, with no completion title at any point.
        Assert.Equal("System: Download stop by user", Messages.Last())
        Assert.DoesNotContain("System: Download Complete", Messages)
    End Sub

End Class
