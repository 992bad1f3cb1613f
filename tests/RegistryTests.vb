''' <summary>
''' Writes values through Microsoft.Win32.Registry as an installer would, then reads them back
''' through Utilities. The tests pin how each value type is returned, what a missing key or value
''' gives, and which key the application path lookups pick. Dispose deletes the LocalMachine
''' Software tree and the VisualStudio.vb.9.0 class key after every test. Each test therefore starts
''' without them, which is why GetVB6Path first finds nothing.
''' </summary>
Public Class RegistryTests
    Implements IDisposable

    ''' <summary>
    ''' This value is passed as the root of every GetRegistryValue call here.
    ''' </summary>
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private ReadOnly u As New Utilities()

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("Software", False)
        Registry.ClassesRoot.DeleteSubKeyTree("VisualStudio.vb.9.0", False)
    End Sub

    ' Writes a value as an installer would, through Microsoft.Win32.Registry.
    Private Shared Sub Write(root As RegistryKey, key As String, name As String, value As Object, Optional kind As RegistryValueKind = RegistryValueKind.String)
        Using opened = root.CreateSubKey(key)
            opened.SetValue(name, value, kind)
        End Using
    End Sub

    <Fact>
    Public Sub GetRegistryValueReadsEachType()
        Write(Registry.LocalMachine, "Software\Test", "Name", "a<b & ""c""")
        Write(Registry.LocalMachine, "Software\Test", "Count", 42, RegistryValueKind.DWord)
        Write(Registry.LocalMachine, "Software\Test", "Data", New Byte() {1, 2, 3}, RegistryValueKind.Binary)
        Write(Registry.LocalMachine, "Software\Test", "List", {"a", "b"}, RegistryValueKind.MultiString)
        Write(Registry.LocalMachine, "Software\Test", "Long", New String("x"c, 2000))
        ' Value names match regardless of case, and the string comes back with its markup
        ' characters untouched.
        Assert.Equal("a<b & ""c""", u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "name"))
        Assert.Equal(42, u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "Count"))
        Assert.Equal(New Byte() {1, 2, 3}, u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "Data"))
        ' A multi-string value comes back as one string joined with a null character.
        Assert.Equal("a" & vbNullChar & "b", u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "List"))
        Assert.Equal(New String("x"c, 2000), u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "Long"))
    End Sub

    <Fact>
    Public Sub GetRegistryValueGivesTheDefaultForAMissingKeyOrValueAndRefusesOtherTypes()
        ' A missing key and a missing value both give the supplied default, while a QWORD value
        ' throws.
        Assert.Equal("none", u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Missing", "Name", "none"))
        Write(Registry.LocalMachine, "Software\Test", "Big", 5L, RegistryValueKind.QWord)
        Assert.Equal("none", u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "Name", "none"))
        Assert.Equal("Unsupported value type", Assert.ThrowsAny(Of Exception)(Function() u.GetRegistryValue(HKEY_LOCAL_MACHINE, "Software\Test", "Big")).Message)
    End Sub

    <Fact>
    Public Sub GetApplicationPathReadsTheVisualStudioKeyOfItsFlag()
        Write(Registry.ClassesRoot, "VisualStudio.vb.9.0\shell\Open\Command", "", """C:\VS9\devenv.exe"" /dde")
        ' With the fourth flag, the executable is taken from the open command with quotes and
        ' arguments removed, leaving a trailing space. With the third flag, the call throws when
        ' the value is absent.
        Assert.Equal("C:\VS9\devenv.exe ", u.GetApplicationPath("devenv.exe", False, False, True))
        Dim e = Assert.ThrowsAny(Of Exception)(Function() u.GetApplicationPath("devenv.exe", False, True))
        Assert.Equal("Method: GetApplicationPath :: Error: XCG: Cannot find registry value for Visual Studio.", e.Message)
    End Sub

    <Fact>
    Public Sub GetVB6PathTriesEachKeyInTurn()
        Assert.Equal("", u.GetVB6Path())
        Write(Registry.LocalMachine, "Software\Classes\VisualBasic.Project\Shell\open\Command", "", """C:\VB98\VB6.EXE"" ""%1""")
        ' The quoted executable is kept and only %1 is dropped. Once the Applications key exists,
        ' it wins over the Project key.
        Assert.Equal("""C:\VB98\VB6.EXE""", u.GetVB6Path())
        Write(Registry.LocalMachine, "Software\Classes\Applications\vb6.exe\Shell\Make\Command", "", "C:\VB6\VB6.EXE /make %1")
        Assert.Equal("C:\VB6\VB6.EXE /make", u.GetVB6Path())
    End Sub

    <Fact>
    Public Sub GetExitCodeProcessSeesARunningProcess()
        Using running = Process.Start("sleep", "10")
            Dim code As Integer
            Assert.NotEqual(0, Utilities.GetExitCodeProcess(running.Id, code))
            ' 259 is the code expected while the started process still runs; Kill ends it so it
            ' does not outlive the test.
            Assert.Equal(259, code)
            Assert.NotEqual(0, Utilities.CloseHandle(running.Id))
            running.Kill()
        End Using
    End Sub
End Class
