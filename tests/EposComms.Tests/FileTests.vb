Imports System.IO
Imports System.Windows.Forms

''' <summary>Files, program data, the POS upgrade and images between a client till and the master on loopback.</summary>
Public Class FileTests

    ''' <summary>Starts the master (till 1) in szApp and connects client till 2, whose app folder is szLocal.</summary>
    Private Function Connect(ByRef szApp As String, ByRef szLocal As String, ByRef objServer As cTCPServer2, Optional arrStatus As List(Of String) = Nothing) As cTCPClient2
        ' The client gets its own app folder, apart from the master's, so every transfer really
        ' crosses between two folders.
        szLocal = NewAppFolder()
        szApp = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        ' arrStatus, when given, collects the master's status messages. The images test waits on
        ' it.
        objServer = StartMaster(szApp, iPort, arrStatus)
        Dim objClient As New cTCPClient2(szLocal, Till(2))
        Assert.True(objClient.Connect("127.0.0.1", iPort))
        Return objClient
    End Function

    <Fact>
    Public Sub FilesAreSentListedFetchedAndDeleted()
        Dim szApp As String = Nothing, szLocal As String = Nothing, objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, szLocal, objServer)
        Try
            ' App folder paths end with a separator, so file names are joined by plain
            ' concatenation.
            File.WriteAllText(szLocal & "a.txt", "first")
            Dim objBar As New ProgressBar, objLabel As New Label
            ' The progress bar and label are filled in by the send. The asserts show they end at
            ' 100 and at "<name> Sent OK".
            Assert.True(objClient.SendFile(szLocal & "a.txt", objBar, objLabel, "Sub", False, Till(1)))
            Assert.Equal(100, objBar.Value)
            Assert.Equal("a.txt Sent OK", objLabel.Text)
            File.WriteAllText(szLocal & "a.txt", "second")
            ' The stream overload takes the file name from the FileStream. The asserts show that
            ' the send into "Sub" left its existing a.txt unchanged, while "New" received the new
            ' content.
            For Each szFolder As String In {"Sub", "New"}
                Using fs As FileStream = File.OpenRead(szLocal & "a.txt")
                    Assert.True(objClient.SendFile(fs, Nothing, szFolder, True))
                End Using
            Next
            Assert.Equal("first", File.ReadAllText(Path.Combine(szApp, "Sub", "a.txt")))
            Assert.Equal("second", File.ReadAllText(Path.Combine(szApp, "New", "a.txt")))
            ' ListFiles searches one folder of the master and returns bare file names.
            Assert.Equal(New Object() {"a.txt"}, objClient.ListFiles("Sub", "*.txt").ToArray())
            Assert.True(objClient.GetFile("a.txt", "New", szLocal & "b.txt"))
            Assert.Equal("second", File.ReadAllText(szLocal & "b.txt"))
            ' A second client that never connected cannot fetch, so GetFile returns False.
            Assert.False(New cTCPClient2(szLocal, Till(2)).GetFile("a.txt", "New", szLocal & "c.txt"))
            Assert.True(objClient.DeleteFile("a.txt", Nothing, "Sub"))
            Assert.False(File.Exists(Path.Combine(szApp, "Sub", "a.txt")))
        Finally
            objClient.Disconnect()
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub NamesThatLeaveTheAppFolderAreRefused()
        Dim szApp As String = Nothing, szLocal As String = Nothing, objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, szLocal, objServer)
        Try
            ' The client's own folder lies beside the master's.
            Dim szBeside As String = Path.Combine("..", Path.GetFileName(szLocal.TrimEnd(Path.DirectorySeparatorChar)))
            ' A new GUID name ensures that the existence checks below cannot find a file left
            ' behind by another run.
            Dim szName As String = Guid.NewGuid().ToString("N") & ".txt"
            File.WriteAllText(szLocal & szName, "x")
            ' The folder ".." is refused outright, and the master's parent folder gets no copy.
            Assert.False(objClient.SendFile(szLocal & szName, Nothing, Nothing, "..", False, Till(1)))
            Assert.False(File.Exists(Path.Combine(szApp, "..", szName)))
            Assert.False(objClient.GetFile(szName, szBeside, szLocal & "y.txt"))
            Assert.Equal("", objClient.GetProgram(1, Path.Combine(szBeside, szName), 5, szLocal & "y.txt"))
            Assert.Empty(objClient.ListFiles(szBeside, "*"))
            Assert.False(objClient.DeleteFile(szName, Nothing, szBeside))
            ' The client's file is still there, so the delete through the relative folder did not
            ' reach it.
            Assert.True(File.Exists(szLocal & szName))
        Finally
            objClient.Disconnect()
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub ProgramDataIsSentAndFetched()
        Dim szApp As String = Nothing, szLocal As String = Nothing, objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, szLocal, objServer)
        Try
            File.WriteAllText(szLocal & "PLU.DAT", "plu 1")
            Using fs As FileStream = File.OpenRead(szLocal & "PLU.DAT")
                ' Program data is written into the root of the master's app folder, under the
                ' stream's file name.
                Assert.True(objClient.SendProgram(fs, Nothing))
            End Using
            Assert.Equal("plu 1", File.ReadAllText(szApp & "PLU.DAT"))
            Assert.Equal(szLocal & "copy.dat", objClient.GetProgram(1, "PLU.DAT", 5, szLocal & "copy.dat"))
            Assert.Equal("plu 1", File.ReadAllText(szLocal & "copy.dat"))
        Finally
            objClient.Disconnect()
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub PosUpgradeMovesTheUpdaterIntoPlaceAndStartsIt()
        Dim szApp As String = Nothing, szLocal As String = Nothing, objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, szLocal, objServer)
        Try
            Dim szUpdate As String = Path.Combine(szApp, "ProgUpdateFiles", "PROGUPDATE.EXE")
            Directory.CreateDirectory(Path.GetDirectoryName(szUpdate))
            ' The updater is a shell script. The asserts show that the master runs it with its app
            ' folder as the working directory, since started.txt appears there.
            File.WriteAllText(szUpdate, "#!/bin/sh" & vbLf & "echo ran > started.txt" & vbLf)
            ' The script needs the execute bit before it can be started as a program.
            Process.Start("chmod", "+x " & szUpdate).WaitForExit()
            ' DoPosUpgrade moves the waiting updater from ProgUpdateFiles into the app root and
            ' then starts it.
            Assert.True(objClient.DoPosUpgrade())
            Assert.False(File.Exists(szUpdate))
            Assert.True(File.Exists(szApp & "PROGUPDATE.EXE"))
            ' The updater runs in its own process, so the test polls for its output for up to 5
            ' seconds.
            Assert.True(WaitFor(Function() File.Exists(szApp & "started.txt"), 5))
            ' Nothing new waits: the updater already in place runs again.
            File.Delete(szApp & "started.txt")
            ' With nothing waiting in ProgUpdateFiles, the upgrade still succeeds and starts the
            ' updater from the app root.
            Assert.True(objClient.DoPosUpgrade())
            Assert.True(WaitFor(Function() File.Exists(szApp & "started.txt"), 5))
        Finally
            objClient.Disconnect()
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub ImagesTemplatesAndThemesReachTheirFoldersMirrorBackAndNoticesGoOut()
        Dim szApp As String = Nothing, szLocal As String = Nothing, objServer As cTCPServer2 = Nothing
        Dim arrStatus As New List(Of String)
        Dim objClient As cTCPClient2 = Connect(szApp, szLocal, objServer, arrStatus)
        Dim objUDP As New cUDPServer(Nothing)
        Try
            ' The UDP listener lets the master's notices to the tills be delivered. The test waits
            ' for them at the end.
            Assert.True(objUDP.StartServer(szApp, 11000, cGlobal.gblThisEcr, False))
            ' The folder of each cImages.eImageType, by its value, the same on both tills.
            Dim arrFolders() As String = {"", "Images/Keyboard", "Images/PluNotes", "Images/TablePlan", "Images/ScreenSaver", "Images/RearDisplay", "Images/PrinterLogo", "Images/ReceiptImages", "Images/Kiosk", "Images/KioskScreenSaver", "BioTemplates"}
            For iType As Integer = 0 To 10
                ' Each type gets a file name whose content can be traced: for example, type 3
                ' writes "img 3" to Images/TablePlan/i3.png.
                Dim szName As String = If(iType = 0, "scrnsave.bmp", If(iType = 10, "t.xml", "i" & iType & ".png"))
                Directory.CreateDirectory(szLocal & arrFolders(iType))
                File.WriteAllText(Path.Combine(szLocal & arrFolders(iType), szName), "img " & iType)
                Assert.True(objClient.SendImages(CType(iType, cImages.eImageType), New Label, Till(1)))
                Assert.Equal("img " & iType, File.ReadAllText(Path.Combine(szApp & arrFolders(iType), szName)))
            Next
            File.WriteAllText(szLocal & "k.jpg", "k")
            Assert.True(objClient.SendSingleImage(cImages.eImageType.KeyboardImage, szLocal & "k.jpg"))
            Assert.True(objClient.SendImage(cImages.eImageType.Logo, szLocal & "k.jpg", Till(1)))
            Assert.True(File.Exists(szApp & "Images/PrinterLogo/k.jpg"))
            ' BioTemplates was created by the loop's last pass, which also left t.xml there. Both
            ' files go with the send below.
            File.WriteAllText(szLocal & "BioTemplates/u.bin", "bio")
            Assert.True(objClient.SendBiometricTemplates(Nothing, Till(1)))
            Assert.Equal("bio", File.ReadAllText(szApp & "BioTemplates/u.bin"))
            Assert.True(objClient.SendTheme(szLocal & "k.jpg", Till(1)))
            Assert.True(File.Exists(szApp & "Themes/k.jpg"))

            ' GetImages mirrors the master's folder: its files come, a local one it lacks goes.
            File.WriteAllText(szApp & "Images/Keyboard/m.png", "master")
            File.WriteAllText(szLocal & "Images/Keyboard/stale.png", "old")
            ' The test expects False here, yet the mirroring below still happens: master files
            ' arrive and a local file the master lacks is removed.
            Assert.False(objClient.GetImages(cImages.eImageType.KeyboardImage, Nothing, True))
            Assert.Equal("master", File.ReadAllText(szLocal & "Images/Keyboard/m.png"))
            Assert.True(File.Exists(szLocal & "Images/Keyboard/k.jpg"))
            Assert.False(File.Exists(szLocal & "Images/Keyboard/stale.png"))
            ' Only the master's folder is emptied. The client's copies are not checked.
            Assert.True(objClient.DeleteALLImages(cImages.eImageType.KeyboardImage))
            Assert.Empty(Directory.GetFiles(szApp & "Images/Keyboard"))

            ' The last file of a folder, which the master cannot write, is reported after others went.
            For Each szFolder As String In {"Images/Keyboard", "BioTemplates"}
                ' A directory is placed on the master where the last local file of the folder
                ' would be written, so that one write fails.
                Dim szLast As String = Path.Combine(szApp & szFolder, Path.GetFileName(Directory.GetFiles(szLocal & szFolder).Last()))
                File.Delete(szLast)
                Directory.CreateDirectory(szLast)
            Next
            Dim objLabel As New Label
            ' The failure is reported through the label text rather than by stopping the other
            ' sends.
            Assert.False(objClient.SendImages(cImages.eImageType.KeyboardImage, objLabel, Till(1)))
            Assert.StartsWith("Failed To Send ", objLabel.Text)
            Assert.False(objClient.SendBiometricTemplates(objLabel, Till(1)))
            Assert.StartsWith("Failed To Send ", objLabel.Text)

            ' The test starts waiting for the master's notices only after the client disconnects.
            objClient.Disconnect()
            ' Status messages come from the master's threads, so the list is read under the same
            ' lock it is filled under.
            Assert.True(WaitFor(Function()
                                    SyncLock arrStatus
                                        Return arrStatus.Contains("UDP READBIOTEMPLATES Message OK") AndAlso arrStatus.Contains("UDP READBACKGROUNDIMAGES Message OK")
                                    End SyncLock
                                End Function, 5))
        Finally
            objUDP.StopServer()
            objServer.StopServer(False)
        End Try
    End Sub

End Class
