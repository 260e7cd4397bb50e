' Downloads and applies application updates described by XML release lists. SubGetNewUpdate
' downloads the remote update list and compares its version with the running one. If the user
' agrees, Downloadfiles reads the first Release entry and Downloadwithprogress fetches its files
' one at a time into the update folder; each completion callback starts the next file. When the
' list is done, it launches a separate updater executable and ends processes by name. SubRunUpdate
' is the applying side: it reads update\Update.xml, backs up and replaces the listed files under
' the application folder, then restarts the application.
Option Explicit On
Imports System.Net
Imports System.IO


Public Class UpdateMe

    ''' <summary>
    ''' nCount carries a loose progress marker (integers from 0 to 100, converted to text) and
    ''' nTitle the status or error text; these events are the only way status and errors leave the
    ''' class.
    ''' </summary>
    Public Event onStartUpdate(ByRef nCount As String, nTitle As String)
    ''' <summary>
    ''' Raised on each progress tick with the current file's truncated percentage and a text of its
    ''' name, formatted total size and the list's upper bound.
    ''' </summary>
    Public Event onDownloadFile(nprog As Integer, nfile As String)
    ''' <summary>
    ''' Raised only by SubRunUpdate and only with True, after the file loop and the restart attempt.
    ''' </summary>
    Public Event onCompleteUpdate(onok As Boolean)
    Public Sub SubRunUpdate(ByVal AppLoca As String, ByVal AppName As String, ByVal AppExeName As String)
        Me.XLocalLocation = AppLoca & "\update\Update.xml"
        Dim xfileMain As Boolean = File.Exists(XLocalLocation)
        Dim AppNewLoc As String = AppLoca & "\" & AppExeName & ".exe"
        If xfileMain Then
            RaiseEvent onStartUpdate(0, "Start Update")
            ' Running copies of the application are ended first, because open executables would
            ' make the delete and copy below fail.
            For Each n As Process In System.Diagnostics.Process.GetProcessesByName(AppExeName)
                RaiseEvent onStartUpdate(2, "Terminate " & n.ProcessName)
                n.Kill()
            Next


            Dim nfsUpdate As FileStream = Nothing
            nfsUpdate = New FileStream(XLocalLocation, IO.FileMode.Open, IO.FileAccess.Read)
            Dim nxmlUpdate As New Xml.XmlDataDocument
            Dim nxmlnodes As Xml.XmlNodeList = Nothing
            Dim i As Integer
            Dim nAllCount As Integer
            nxmlUpdate.Load(nfsUpdate)
            nxmlnodes = nxmlUpdate.GetElementsByTagName("Release")
            RaiseEvent onStartUpdate(5, "Found New " & nxmlnodes.Count & " updates")
            ' nAllCount is the last index, so a list with no Release elements gives -1 and the
            ' loop body never runs.
            nAllCount = nxmlnodes.Count - 1
            i = 0

            Dim XFolder As String = ""
            Dim XFileVersion As String = ""
            Dim XFilesName As String = ""
            Dim XFilesLocation As String = ""
            For i = 0 To nAllCount
                ' Children are read by position: 0 folder, 1 version, 2 source names, 3
                ' destination paths, so element order in the XML matters.
                XFolder = nxmlnodes(i).ChildNodes.Item(0).InnerText.Trim()
                XFileVersion = nxmlnodes(i).ChildNodes.Item(1).InnerText.Trim()
                XFilesName = nxmlnodes(i).ChildNodes.Item(2).InnerText.Trim()
                XFilesLocation = nxmlnodes(i).ChildNodes.Item(3).InnerText.Trim()


                ' One backup folder per hour, named Day_Month_Year_Hour without zero padding, so
                ' repeated runs in the same hour overwrite earlier backups.
                Dim nBackupDir As Object = AppLoca & "\Backup\" & Now.Day & "_" & Now.Month & "_" & Now.Year & "_" & Now.Hour
                ' Both lists split on " | " and are paired by position, e.g. "a.dll | lib\b.dll"
                ' with "a.dll | plugins\b.dll"; the destination list needs at least as many
                ' entries as the source list.
                Dim arrLoc As String() = Split(XFilesName, " | ", -1, CompareMethod.Text)
                Dim arrAction As String() = Split(XFilesLocation, " | ", -1, CompareMethod.Text)

                For nIndex As Int16 = 0 To UBound(arrLoc)
                    RaiseEvent onStartUpdate(50, "\" & arrAction(nIndex))

                    Try
                        If Not IsInsideFolder(AppLoca, arrAction(nIndex)) OrElse Not IsInsideFolder(AppLoca & "\update", arrLoc(nIndex)) Then
                            Throw New IOException("Invalid file path: " & arrAction(nIndex))
                        End If
                        Dim nNewDir As String = " "
                        ' Creates any missing destination subfolder so the copy below can land in
                        ' a folder the release adds.
                        nNewDir = System.IO.Directory.GetParent(AppLoca & "\" & arrAction(nIndex)).ToString
                        If Not System.IO.Directory.Exists(nNewDir) Then
                            System.IO.Directory.CreateDirectory(nNewDir)
                        End If

                        
                        ' A backup is taken only when both the new file and the old one exist;
                        ' brand-new destinations are copied without a backup.
                        If IO.File.Exists(AppLoca & "\update\" & arrLoc(nIndex)) AndAlso IO.File.Exists(AppLoca & "\" & arrAction(nIndex)) Then
                            Dim nBackupParent As String = System.IO.Directory.GetParent(nBackupDir & "\" & arrAction(nIndex)).ToString
                            If Not System.IO.Directory.Exists(nBackupParent) Then
                                System.IO.Directory.CreateDirectory(nBackupParent)
                            End If
                            System.IO.File.Copy(AppLoca & "\" & arrAction(nIndex), nBackupDir & "\" & arrAction(nIndex), True)
                            System.IO.File.Delete(AppLoca & "\" & arrAction(nIndex))
                        End If

                        ' Runs even when no backup was taken, so a missing source file raises here
                        ' and is reported through the catch below.
                        System.IO.File.Copy(AppLoca & "\update\" & arrLoc(nIndex), AppLoca & "\" & arrAction(nIndex), True)
                        System.Threading.Thread.Sleep(200)

                    Catch ex As Exception
                        ' Errors are reported per pair and the loop continues, so one bad entry
                        ' does not stop the rest of the release.
                        RaiseEvent onStartUpdate(25, "Error : " & ex.Message)
                    End Try
                Next

            Next

            nfsUpdate.Close()
            RaiseEvent onStartUpdate(100, " Update Complete")
            System.Threading.Thread.Sleep(200)


            ' Restarts the updated application from AppLoca\AppExeName.exe; a failure to start is
            ' only reported.
            If IO.File.Exists(AppNewLoc) Then
                Try
                    Process.Start(AppNewLoc)
                Catch ex As Exception
                    RaiseEvent onStartUpdate(25, "Error : " & ex.Message)
                End Try
            End If

            RaiseEvent onCompleteUpdate(True)

            ' Processes with this fixed name are ended last, after onCompleteUpdate handlers have
            ' run.
            For Each n As Process In System.Diagnostics.Process.GetProcessesByName("UpDatePro")
                RaiseEvent onStartUpdate(2, "Terminate " & n.ProcessName)
                n.Kill()
            Next

        Else

            ' No local update list: the user is asked, and on OK the remote list is saved to
            ' AppLoca\Update.xml. That is not the update\Update.xml path this method applies from,
            ' and nothing further is applied here.
            Dim DialogResult As Microsoft.VisualBasic.MsgBoxResult = Nothing
            DialogResult = MsgBox("ALVODOR Dictionary Some component missing, Download now?", MsgBoxStyle.OkCancel, "Update Pro")
            If (DialogResult = MsgBoxResult.Ok) Then
          
                RaiseEvent onStartUpdate(8, "Main component find")
                Me.XLocalLocation = AppLoca & "\Update.xml"
                varFileExist = False
                Dim downloadURL = New Uri(OnloneXMLFile)
                Dim webRq As WebRequest = WebRequest.Create(downloadURL)
                Dim webresp As WebResponse = Nothing
                Try
                    webresp = webRq.GetResponse()
                    webresp.Close()
                    webRq = Nothing
                    My.Computer.Network.DownloadFile(Me.OnloneXMLFile, Me.XLocalLocation)
                    varFileExist = True
                    RaiseEvent onStartUpdate(8, "Connected To Update Server")
                Catch ex As Exception
                    webRq = Nothing
                    varFileExist = False
                    RaiseEvent onStartUpdate(8, "Could Not Connect To Update Server")
                End Try
            Else
                Exit Sub
            End If
        End If
    End Sub
    Public XLocalLocation As String = ""
    Public xmlsettingslocation As String = ""
    ''' <summary>
    ''' Returns False only when a newer version was found, the user accepted, and Downloadfiles was
    ''' started. Every other outcome, including errors and declines, returns True. AppName is only
    ''' passed through.
    ''' </summary>
    Function SubGetNewUpdate(ByVal UpdXmlURL As String, ByVal AppLoca As String, ByVal AppName As String, ByVal AppVer As String) As Boolean

        RaiseEvent onStartUpdate(0, "Connect To Update Server")
        ' Any previous copy is removed so the existence check after DownloadUpdateXML reflects
        ' only this download.
        varFileExist = IO.File.Exists(UpdXmlURL)
        If varFileExist Then
            Kill(UpdXmlURL)
     
        End If
        DownloadUpdateXML(UpdXmlURL)

        varFileExist = IO.File.Exists(UpdXmlURL)

        If varFileExist Then
            RaiseEvent onStartUpdate(0, "Recive Update...")
            Dim nfsUpdate As FileStream = Nothing
            nfsUpdate = New FileStream(UpdXmlURL, IO.FileMode.Open, IO.FileAccess.Read)
            Dim nxmlUpdate As New Xml.XmlDataDocument
            Dim nxmlnodes As Xml.XmlNodeList = Nothing
            nxmlUpdate.Load(nfsUpdate)
            nxmlnodes = nxmlUpdate.GetElementsByTagName("Update")

            Dim nNewestVersion As String = Nothing
            ' Only the first Update element is used; child 1 is the version, and the date and note
            ' children are read but not used.
            nNewestVersion = nxmlnodes(0).ChildNodes.Item(1).InnerText.Trim()

            Dim nNewestVersionDate As String = Nothing
            nNewestVersionDate = nxmlnodes(0).ChildNodes.Item(2).InnerText.Trim()

            Dim nNewestVersionNote As String = Nothing
            nNewestVersionNote = nxmlnodes(0).ChildNodes.Item(3).InnerText.Trim()

            nfsUpdate.Close()

            Try
                RaiseEvent onStartUpdate(15, "Searching For Updates")
                Select Case New Version(nNewestVersion)
                    Case New Version(AppVer)
                        RaiseEvent onStartUpdate(25, "Server Version Is Equal Newer Local Version.")
                        Return True
                    Case Is < New Version(AppVer)
                        RaiseEvent onStartUpdate(25, "Server Version Is Not Newer Local Version.")
                        Return True
                    Case Is > New Version(AppVer)
                        Dim DialogResult As Microsoft.VisualBasic.MsgBoxResult = Nothing
                        DialogResult = MsgBox("ALVODOR Dictionary " & nNewestVersion & " New Version Available Update now?", MsgBoxStyle.OkCancel, "Update Pro")
                        If DialogResult = MsgBoxResult.Ok Then

                            Downloadfiles(UpdXmlURL)
                   
                            ' The downloads continue asynchronously after this return.
                            Return False
                        Else
                            Return True
                        End If
                End Select
            Catch ex As Exception
                RaiseEvent onStartUpdate(25, "Could Not Complete Updates, Error : " & ex.Message)
                Return True
            End Try
        Else
            Try
                RaiseEvent onStartUpdate(25, "try Find main update file...")
                Dim newAppLoca As String = " "
                ' When the download fails, the same check is retried with the parent folder, one
                ' level up on each attempt. At a drive root GetParent returns Nothing, ToString
                ' throws, and the catch ends the recursion with True.
                newAppLoca = System.IO.Directory.GetParent(AppLoca).ToString
                Return SubGetNewUpdate(newAppLoca & "\Update.xml", newAppLoca, AppName, AppVer)

            Catch ex As Exception
                RaiseEvent onStartUpdate(25, "Main update file Server Error!")
                Return True
            End Try

        End If


    End Function

    ''' <summary>
    ''' Reads the first Release element of the saved list, stores its fields for the download chain
    ''' and fills fileArr with the file names before starting it.
    ''' </summary>
    Public Sub Downloadfiles(ByVal xmlUpdateFile As String)
        RaiseEvent onStartUpdate(25, "Downloading Newer Version.")
        Dim nfsUpdate As FileStream = Nothing
        nfsUpdate = New FileStream(xmlUpdateFile, IO.FileMode.Open, IO.FileAccess.Read)
        Dim nxmlUpdate As New Xml.XmlDataDocument
        Dim nxmlnodes As Xml.XmlNodeList = Nothing
        nxmlUpdate.Load(nfsUpdate)
        nxmlnodes = nxmlUpdate.GetElementsByTagName("Release")
        RaiseEvent onStartUpdate(25, nxmlnodes.Count & " total file updating...")
        RaiseEvent onStartUpdate(25, "step 2.0")

        XFolder = nxmlnodes(0).ChildNodes.Item(0).InnerText.Trim()
        XFileVersion = nxmlnodes(0).ChildNodes.Item(1).InnerText.Trim()
        XFilesName = nxmlnodes(0).ChildNodes.Item(2).InnerText.Trim()
        XFilesLocation = nxmlnodes(0).ChildNodes.Item(3).InnerText.Trim()

        Dim arrLoc As String() = Split(XFilesName, " | ", -1, CompareMethod.Text)
        ' fileArr gets one slot per name; an empty name list still yields one empty entry, which
        ' IsInsideFolder later rejects.
        ReDim fileArr(UBound(arrLoc))
        For nIndex As Int16 = 0 To UBound(arrLoc)
            fileArr(nIndex) = arrLoc(nIndex)
        Next

        nfsUpdate.Close()
        Downloadwithprogress()
        RaiseEvent onStartUpdate(25, "System: Download Complete.")
    End Sub
    Public OnloneXMLFile As String = "http://update.example/update/1.0.6.0/Update.xml"
    Public varFileExist As Boolean = False
    ''' <summary>
    ''' Probes the server with a request first and saves the list only if that succeeds;
    ''' varFileExist records the outcome for callers.
    ''' </summary>
    Public Sub DownloadUpdateXML(ByVal downloadloc As String)
        Me.XLocalLocation = downloadloc
        varFileExist = False
        Dim downloadURL = New Uri(Me.OnloneXMLFile)
        Dim webRq As WebRequest = WebRequest.Create(downloadURL)

        Dim webresp As WebResponse = Nothing
        Try
            webresp = webRq.GetResponse()
            webresp.Close()
            webRq = Nothing
            My.Computer.Network.DownloadFile(Me.OnloneXMLFile, Me.XLocalLocation)
            varFileExist = True
            RaiseEvent onStartUpdate(8, "Connected To Update Server")
        Catch ex As Exception
            webRq = Nothing
            varFileExist = False
            RaiseEvent onStartUpdate(8, "Could Not Connect To Update Server")
        End Try

    End Sub


    Private ndownload As String = ""

    ''' <summary>
    ''' fileArr holds the relative file names for the current download chain; fileIndex points at
    ''' the next one to fetch.
    ''' </summary>
    Private fileArr As String()
    Private XFolder As String = ""
    Private XFileVersion As String = ""
    Private XFilesName As String = ""
    Private XFilesLocation As String = ""

    ''' <summary>
    ''' Starts at 0. It is raised by one after each successful download, and client_DownloadStop
    ''' pushes it past the end of the list.
    ''' </summary>
    Private fileIndex As Integer = 0
    ''' <summary>
    ''' Acts as a small state machine driven by fileIndex. With 3 files (upper bound 2), indices 0
    ''' to 2 download in turn, 3 means complete, and 4 or more means stopped.
    ''' </summary>
    Public Sub Downloadwithprogress()
        RaiseEvent onStartUpdate(25, "System: Download progress start " & UBound(fileArr) & " files")
        Dim UBfile As Integer = UBound(fileArr)
        If UBfile + 1 < fileIndex Then
            RaiseEvent onStartUpdate(25, "System: Download stop by user")
        ElseIf UBfile + 1 = fileIndex Then
            ' complete
            RaiseEvent onStartUpdate(25, "System: Download Complete")
            Try

                ' After the last file, a separate updater executable is started from the
                ' application folder, and processes of the fixed name are ended.
                Process.Start(My.Application.Info.DirectoryPath & "\UpDatePro.exe")

                For Each n As Process In System.Diagnostics.Process.GetProcessesByName("Wdic")
                    RaiseEvent onStartUpdate(2, "Terminate " & n.ProcessName)
                    n.Kill()
                Next
            Catch ex As Exception
                RaiseEvent onStartUpdate(25, "Error : " & ex.Message)
            End Try

        Else

            ndownload = fileArr(fileIndex)
            ' then try to download it
            Dim client As New WebClient()
            AddHandler client.DownloadProgressChanged, AddressOf client_ProgressChanged
            AddHandler client.DownloadFileCompleted, AddressOf client_DownloadCompleted
            RaiseEvent onStartUpdate(25, "System: now downloading " & ndownload & " in " & UBfile & " on " & fileIndex)
            Try
                If Not IsInsideFolder(My.Application.Info.DirectoryPath & "\update", fileArr(fileIndex)) Then
                    Throw New IOException("Invalid file path: " & fileArr(fileIndex))
                End If
                Dim nNewDir As String = " "
                nNewDir = System.IO.Directory.GetParent(My.Application.Info.DirectoryPath & "\update\" & fileArr(fileIndex)).ToString
                If Not System.IO.Directory.Exists(nNewDir) Then
                    System.IO.Directory.CreateDirectory(nNewDir)
                End If
                ' The URL is XFolder concatenated directly with the file name, so XFolder must
                ' carry its own trailing separator. Each file is saved under the application's
                ' update folder.
                client.DownloadFileAsync(New Uri(XFolder & fileArr(fileIndex)), My.Application.Info.DirectoryPath & "\update\" & fileArr(fileIndex))
            Catch ex As Exception
                RaiseEvent onStartUpdate(25, "System: now downloading error " & ndownload & " in " & UBfile & " on " & fileIndex)
            End Try


        End If
    End Sub

    ''' <summary>
    ''' On error or cancellation the chain stops without advancing. Otherwise it advances and calls
    ''' Downloadwithprogress, which fetches the next file or finishes.
    ''' </summary>
    Public Sub client_DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            RaiseEvent onStartUpdate(25, "System: now downloading error " & ndownload & " in " & UBound(fileArr) & " on " & fileIndex)
            Exit Sub
        End If
        fileIndex += 1
        ' download completed successfully, start downloading the next file in the array
        Downloadwithprogress()


    End Sub
    ''' <summary>
    ''' Takes effect only when the current download completes: the completion handler then finds
    ''' fileIndex beyond the end and reports a stop.
    ''' </summary>
    Public Sub client_DownloadStop()

        Try

            fileIndex = UBound(fileArr) + 2
        Catch ex As Exception
        End Try

    End Sub

    Private Sub client_ProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        Dim totalBytes As Double = e.BytesReceived
        Dim ftotBytes As String = ""
        Dim totalBytesToReceive As Double = e.TotalBytesToReceive
        ' E.g. 512000 of 1024000 bytes gives 50, truncated before it is raised.
        Dim percentage As Double = totalBytes / totalBytesToReceive * 100
        ftotBytes = GetFormatedSize(New Decimal(totalBytesToReceive), 3)
        RaiseEvent onDownloadFile(CInt(Math.Truncate(percentage)), "File : " & ndownload & ", Size : " & ftotBytes & " - " & UBound(fileArr))
    End Sub


    ''' <summary>
    ''' Resolves both paths with GetFullPath, which collapses "..". The base is given a trailing
    ''' separator, so "C:\App" does not match "C:\AppOther\x".
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseDir As String, ByVal relPath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(baseDir & "\")
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= Path.DirectorySeparatorChar
        End If
        Dim target As String = Path.GetFullPath(baseDir & "\" & relPath)
        ' The length test rejects a relPath that resolves to the base folder itself, such as an
        ' empty name.
        Return target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) AndAlso target.Length > baseFull.Length
    End Function

    Private sizeUnits As String() = New String() {"Bytes", "KB", "MB", "GB", "TB", "PB", "EB"}
    ''' <summary>
    ''' Divides by 1024 until the value is below 1024, then rounds. E.g. 1536000 gives 1500 KB, then
    ''' 1.46484375 MB, shown as "1.465 MB".
    ''' </summary>
    Public Function GetFormatedSize(ByVal size As Decimal, Optional ByVal digits As Integer = 3) As String
        Dim unit As Integer = 0
        While size >= 1024
            size /= 1024
            unit += 1
        End While

        Return Math.Round(size, digits) & " " & sizeUnits(unit)
    End Function

End Class
