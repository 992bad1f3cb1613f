''' <summary>
''' Checks how Utilities writes a file and hands it to an outside program: notepad.exe,
''' IEXPLORE.exe, explorer.exe or rundll32.exe. Each started program is expected to log one line
''' naming itself and its argument to the file named by VIEWER_LOG. The constructor deletes that log
''' so Opened reads only the current launch, and Opened deletes it again after reading. Dispose
''' restores TMP and TEMP, which the DebugMe tests change, and removes the registry tree and the
''' temporary folder. Confirmation dialogs are answered by a timer on the test thread.
''' </summary>
Public Class ViewerTests
    Implements IDisposable

    Private ReadOnly u As New Utilities()
    Private ReadOnly doc As New XmlDocument() With {.InnerXml = "<d/>"}
    Private ReadOnly log As String = Environment.GetEnvironmentVariable("VIEWER_LOG")
    Private ReadOnly appFolder As String = Path.GetDirectoryName(GetType(Utilities).Assembly.Location)
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' These are saved on construction so Dispose can put back the values the DebugMe tests
    ''' overwrite.
    ''' </summary>
    Private ReadOnly tmp As String = Environment.GetEnvironmentVariable("TMP"), temp As String = Environment.GetEnvironmentVariable("TEMP")

    Public Sub New()
        File.Delete(log)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("TMP", tmp)
        Environment.SetEnvironmentVariable("TEMP", temp)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE", False)
        Directory.Delete(dir, True)
    End Sub

    ' The line that the viewer logged, waited for where the job does not wait for the viewer.
    Private Function Opened() As String
        ' Polls up to 100 times at 100 ms, about ten seconds; if the log never appears,
        ' ReadAllText fails the test.
        For i = 1 To 100
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim line = File.ReadAllText(log).TrimEnd()
        File.Delete(log)
        Return line
    End Function

    <Fact>
    Public Sub OpenTextInNotepadWritesTheTextAndWaitsForNotepad()
        u.OpenTextInNotepad("hello")
        ' The log already exists right after the call, so this launch waits for the viewer to
        ' finish.
        Assert.True(File.Exists(log))
        ' The text goes to a fixed name under the application's Temp folder, so each call
        ' overwrites the last.
        Assert.Equal("hello", File.ReadAllText(Path.Combine(appFolder, "Temp", "OpenTextInNotePad.txt")))
        ' Mono drops the unquoted backslashes of the argument.
        Assert.Equal("notepad.exe : " & appFolder & "TempOpenTextInNotePad.txt", Opened())
    End Sub

    <Fact>
    Public Sub OpenXMLInExplorerWritesTheDocumentForInternetExplorer()
        u.OpenXMLInExplorer("<x/>")
        Assert.Equal("<x/>", File.ReadAllText(Path.Combine(appFolder, "Temp", "OpenXMLInExplorer.xml")))
        Assert.Equal("IEXPLORE.exe : " & appFolder & "TempOpenXMLInExplorer.xml", Opened())
    End Sub

    <Fact>
    Public Sub ExplorerOpensAFileOrAFolder()
        u.OpenFileInExplorer(dir & "/page.htm")
        ' The path is passed unchanged. These launches log ": " where the notepad launch above
        ' logs " : ".
        Assert.Equal("IEXPLORE.exe: " & dir & "/page.htm", Opened())
        u.LaunchWindowsExplorer(dir)
        Assert.Equal("explorer.exe: " & dir, Opened())
    End Sub

    <Fact>
    Public Sub ShellProcessReturnsTheExitCodeAndThrowsForAMissingProgram()
        ' The process exit code is returned, and a missing program throws with the system message.
        Assert.Equal(3, u.ShellProcess("sh", "-c ""exit 3"""))
        Assert.Contains("Cannot find the specified file", Assert.ThrowsAny(Of Exception)(Function() u.ShellProcess("no-such-program.exe", "")).Message)
    End Sub

    <Fact>
    Public Sub DebugMeSavesTheDocumentInTmpElseTempAndOpensIt()
        ' With TMP unset, DebugMe falls back to TEMP. The log shows folder and name joined without
        ' a separator.
        Environment.SetEnvironmentVariable("TMP", Nothing)
        Environment.SetEnvironmentVariable("TEMP", dir)
        u.DebugMe(doc, Utilities.DebugApp.Notepad, "")
        ' The document is saved in its serialized form, so "<d/>" is written as "<d />".
        Assert.Equal("<d />", File.ReadAllText(Path.Combine(dir, "solraTraUtilitiesCore.xml")))
        Assert.Equal("notepad.exe: " & dir & "solraTraUtilitiesCore.xml", Opened())

        ' The key is registered before the InternetExplorer choice is used. GetApplicationPath
        ' still returns empty for an unregistered program name.
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\iexplore.exe")
            key.SetValue("", """C:\Program Files\Internet Explorer\IEXPLORE.exe""")
        End Using
        ' Once TMP is set, it wins over TEMP.
        Environment.SetEnvironmentVariable("TMP", Directory.CreateDirectory(Path.Combine(dir, "tmp")).FullName)
        u.DebugMe(doc, Utilities.DebugApp.InternetExplorer, "")
        Assert.True(File.Exists(Path.Combine(dir, "tmp", "solraTraUtilitiesCore.xml")))
        Assert.Equal("IEXPLORE.exe: " & dir & "/tmpsolraTraUtilitiesCore.xml", Opened())
        Assert.Equal("", u.GetApplicationPath("xmlspy.exe"))
    End Sub

    <Fact>
    Public Sub DebugMeWithMoreArgumentsOpensTheGivenOrLoadedFileOrTheOpenWithDialog()
        ' With a given path and the last flag True, that file is opened instead of a saved copy.
        u.DebugMe(doc, Utilities.DebugApp.Notepad, "", True, dir & "/given.xml", True)
        Assert.Equal("notepad.exe: " & dir & "/given.xml", Opened())
        Dim tempFolder = My.Computer.FileSystem.SpecialDirectories.Temp
        ' With only the fourth flag True, the copy goes to the Temp special folder.
        u.DebugMe(doc, Utilities.DebugApp.Notepad, "", True)
        Assert.Equal("<d />", File.ReadAllText(Path.Combine(tempFolder, "solraTraUtilitiesCore.xml")))
        Assert.Equal("notepad.exe: " & tempFolder & "solraTraUtilitiesCore.xml", Opened())

        File.WriteAllText(Path.Combine(dir, "loaded.xml"), "<d/>")
        Dim loaded As New XmlDocument()
        loaded.Load(Path.Combine(dir, "loaded.xml"))
        ' False with a document loaded from disk opens that document's own file; the logged path
        ' lacks the first character of dir.
        u.DebugMe(loaded, Utilities.DebugApp.Notepad, "", False)
        Assert.Equal("notepad.exe: " & dir.Substring(1) & "/loaded.xml", Opened())

        ' CustomDebugApp needs a non-empty DebugAppPath. A single space passes that check, and the
        ' file is then opened through rundll32 OpenAs_RunDLL.
        Assert.Equal("DebugAppPath property not set", Assert.ThrowsAny(Of Exception)(Sub() u.DebugMe(doc, Utilities.DebugApp.CustomDebugApp, "", True)).Message)
        u.DebugMe(doc, Utilities.DebugApp.CustomDebugApp, " ", True, dir & "/given.xml", True)
        Assert.Equal("rundll32.exe: shell32.dll, OpenAs_RunDLL " & dir & "/given.xml", Opened())
    End Sub

    ' Answers the MessageBox that the next call shows, from a timer on this thread.
    Private Shared Function Answer(result As DialogResult) As Timer
        Dim timer As New Timer() With {.Interval = 100}
        ' Setting DialogResult on the first open form closes a modal dialog with that answer. The
        ' caller's Using disposes the timer afterwards.
        AddHandler timer.Tick, Sub() If Application.OpenForms.Count > 0 Then Application.OpenForms(0).DialogResult = result
        timer.Start()
        Return timer
    End Function

    <Fact>
    Public Sub DeleteFileWithTheWarningDeletesOnlyWhenConfirmed()
        Dim target = Path.Combine(dir, "a.txt"), status As Object = -1, message As Object = "x"
        File.WriteAllText(target, "a")
        Using Answer(DialogResult.Cancel)
            ' Cancel keeps the file and returns False with status 0, while OK deletes it.
            Assert.False(u.DeleteFile(target, True, status, message))
        End Using
        Assert.True(File.Exists(target))
        Assert.Equal(0, status)
        Using Answer(DialogResult.OK)
            Assert.True(u.DeleteFile(target, True, status, message))
        End Using
        Assert.False(File.Exists(target))
    End Sub
End Class
