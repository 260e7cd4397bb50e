' Stand-in for the host application Wdic, which loads the updater; it is not that program.
' Wdic.exe <update list address> <own version> [stop]: checks for an update and downloads it.
' Wdic.exe with no arguments, as UpDatePro starts it again: only says that it started.
Module Wdic

    Sub Main(ByVal Args As String())
        Console.WriteLine("Wdic started")
        If Args.Length >= 2 Then CheckForUpdate(Args)
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub CheckForUpdate(ByVal Args As String())
        Dim Updater As New updater.UpdateMe With {.OnloneXMLFile = Args(0)}
        Dim StopAtOnce As Boolean = Args.Length > 2 AndAlso Args(2) = "stop"
        AddHandler Updater.onDownloadFile, Sub(nprog As Integer, nfile As String)
                                               Console.WriteLine(nprog & "% " & nfile)
                                               If StopAtOnce Then Updater.client_DownloadStop()
                                           End Sub
        AddHandler Updater.onStartUpdate, Sub(ByRef nCount As String, nTitle As String)
                                              Console.WriteLine(nCount & " " & nTitle)
                                              If nTitle = "System: Download stop by user" OrElse nTitle.StartsWith("System: now downloading error") Then Application.Exit()
                                          End Sub
        Dim Folder As String = My.Application.Info.DirectoryPath
        Dim Result As Boolean = Updater.SubGetNewUpdate(Folder & "\Update.xml", Folder, "Wdic", Args(1))
        Console.WriteLine("SubGetNewUpdate returned " & Result)
        If Not Result Then Application.Run()
    End Sub

End Module
