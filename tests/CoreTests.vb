<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CoreTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own Utilities object and
    ''' its own random temporary folder.
    ''' </summary>
    Private ReadOnly u As New Utilities()
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the folder together with everything a test wrote into it,
        ' including backups and subfolders.
        Directory.Delete(dir, True)
    End Sub

    ' Checks a clock-dependent result against the clock read just before and just after it.
    Private Shared Sub AssertClock(expected As Func(Of DateTime, String), actual As Func(Of String))
        ' Results carry whole seconds and must match the stamp of t0 or of t1. Past the half
        ' second the helper sleeps to just after the next second boundary. For example, at .700 it
        ' sleeps 301 ms, which leaves the action almost a full second before the seconds digit
        ' could change twice.
        If Now.Millisecond > 500 Then Threading.Thread.Sleep(1001 - Now.Millisecond)
        ' The clock is read just before and just after the action. The second the code under test
        ' saw is therefore t0's or t1's, as long as the action takes under a second.
        Dim t0 = Now, result = actual(), t1 = Now
        Assert.Contains(result, {expected(t0), expected(t1)})
    End Sub

    Private Shared Function Stamp(format As String) As Func(Of DateTime, String)
        ' The invariant culture keeps the expected text independent of machine settings. Quoted
        ' parts are copied literally, and H gives an unpadded hour, as the backup names use.
        Return Function(t) t.ToString(format, CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub BackupFileCopiesToATimeStampedName()
        Dim source = Path.Combine(dir, "report.xml")
        File.WriteAllText(source, "<r/>")
        ' The copy is expected next to the source, named report_ plus year, month, day, hour,
        ' minute and second joined by underscores; at 9:07:03 the name ends in _9_07_03.xml.
        AssertClock(Stamp("'report'_yyyy_MM_dd_H_mm_ss'.xml'"),
            Function()
                Assert.True(u.BackupFile(source, "", "", "", source, "", "", ""))
                ' The report_* pattern excludes the source itself, and Single fails unless exactly
                ' one backup was made.
                Return Path.GetFileName(Directory.GetFiles(dir, "report_*").Single())
            End Function)
    End Sub

    <Fact>
    Public Sub BackupFile2BuildsTheNameFromPartsAndReportsAMissingFile()
        File.WriteAllText(Path.Combine(dir, "report.xml"), "<r/>")
        ' The out arguments start at non-default values, so the asserts prove that the method
        ' overwrites each of them.
        Dim newDrive = "", newPath = "", newName = "", backup = "", status As Short = -1, message = "x"
        AssertClock(Function(t) dir & "\" & Stamp("'report'_yyyy_MM_dd_H_mm_ss'.xml'")(t),
            Function()
                ' The source is given as separate folder and name arguments while the full-path
                ' argument is empty. The test expects the parts echoed into newPath and newName,
                ' and the backup built as folder plus stamped name.
                Assert.True(u.BackupFile2("", "", dir & "\", "report.xml", "", newDrive, newPath, newName, backup, status, message))
                Return backup
            End Function)
        Assert.Equal(dir & "\", newPath)
        Assert.Equal("report.xml", newName)
        Assert.Equal(0, status)
        Assert.Equal("", message)
        Assert.Equal("<r/>", File.ReadAllText(backup))

        ' A missing source gives False, status 99 and a message beginning with "Could not backup
        ' file.".
        Assert.False(u.BackupFile2(Path.Combine(dir, "missing.xml"), "", "", "", "", "", "", "", backup, status, message))
        Assert.Equal(99, status)
        Assert.StartsWith("Could not backup file.", message)
    End Sub

    <Fact>
    Public Sub CreateDirectoryMakesEachFolderOfABackslashPath()
        Dim folder = dir & "\a\b"
        ' CreateDirectory2 takes the path ByRef and leaves it with a trailing backslash. A bare
        ' drive root returns False.
        Assert.True(u.CreateDirectory2(folder))
        Assert.Equal(dir & "\a\b\", folder)
        Assert.True(Directory.Exists(Path.Combine(dir, "a", "b")))
        Assert.False(u.CreateDirectory2("C:\"))

        Dim status As Short = -1, message = "x"
        ' CreateDirectory3 accepts forward slashes and treats the last segment as a file name, so
        ' only c and d become folders.
        Assert.True(u.CreateDirectory3(dir & "/c/d/file.txt", status, message))
        Assert.Equal(0, status)
        Assert.True(Directory.Exists(Path.Combine(dir, "c", "d")))
        Assert.False(Directory.Exists(Path.Combine(dir, "c", "d", "file.txt")))
    End Sub

    <Fact>
    Public Sub DeleteFileDeletesAndReportsAMissingFile()
        Dim target = Path.Combine(dir, "a.txt"), message = ""
        File.WriteAllText(target, "a")
        Assert.True(u.DeleteFile(target, message))
        Assert.False(File.Exists(target))
        ' A second delete of the same path returns False, with "File not exist : " followed by the
        ' path.
        Assert.False(u.DeleteFile(target, message))
        Assert.Equal("File not exist : " & target, message)

        ' The four-argument overload takes status ByRef As Object. With the warning flag False it
        ' asks nothing, sets 0 after deleting and sets 1 when the file is missing.
        Dim status As Object = -1
        File.WriteAllText(target, "a")
        Assert.True(u.DeleteFile(target, False, status, message))
        Assert.Equal(0, status)
        Assert.False(File.Exists(target))
        Assert.False(u.DeleteFile(target, False, status, message))
        Assert.Equal(1, status)
    End Sub

    <Fact>
    Public Sub TextFilesAreSavedAndOpened()
        ' The folder is given without a trailing separator and does not exist yet; SaveTextFile
        ' creates it.
        u.SaveTextFile(dir & "\sub", "t.txt", "héllo")
        Dim text = "", stream As Stream = Nothing
        u.OpenTextFileAsString(dir & "/sub/t.txt", text)
        Assert.Equal("héllo", text)
        ' The stream is read raw, so this pins the exact bytes on disk rather than the decoded
        ' text.
        u.OpenTextFileAsTextStream(dir & "/sub/t.txt", stream)
        Using reader As New BinaryReader(stream)
            Assert.Equal(New Byte() {&H68, &HC3, &HA9}, reader.ReadBytes(3))
        End Using
    End Sub

    <Fact>
    Public Sub PathPartsFollowBackslashes()
        ' AppPath is expected to be the assembly folder minus its first three characters.
        ' GetSystemDrive is expected to be the first three characters of the system directory.
        Assert.Equal(Path.GetDirectoryName(GetType(Utilities).Assembly.Location).Substring(3), u.AppPath())
        Assert.Equal(Left(Environment.SystemDirectory, 3), u.GetSystemDrive())
        Assert.Equal("b.txt", u.GetFileName("C:\a\b.txt"))
        Assert.Equal("", u.GetFileName("C:\a\"))
        Assert.Equal("b", u.GetLastFolderNameFromFullPath("C:\a\b\"))
        ' Forward slashes become backslashes, and a last segment with a dot is dropped. A last
        ' segment without a dot is kept as a folder and given a trailing backslash.
        Assert.Equal("C:\a\", u.TruncateFileName("C:/a/b.txt"))
        Assert.Equal("C:\a\b\", u.TruncateFileName("C:\a\b"))
        ' A file two folders deep gives one "../", and a file at the root gives none.
        Assert.Equal("../", u.GetRelativePath("C:\a\b\s.xsd"))
        Assert.Equal("", u.GetRelativePath("C:\s.xsd"))
        ' A valid drive is a single letter before the colon; a digit or two letters are refused.
        Assert.True(u.IsValidDrive("d:\"))
        Assert.False(u.IsValidDrive("1:\"))
        Assert.False(u.IsValidDrive("dd:\"))
    End Sub

    <Fact>
    Public Sub FileExtensionsAreCutAtTheLastDot()
        Dim extension = ""
        Assert.Equal("notes", u.TruncateFileExtension("notes.xml", extension))
        Assert.Equal("xml", extension)
        ' The test expects this call to throw, with the input name in the message.
        Assert.Equal("Could not truncate filename : x.y", Assert.ThrowsAny(Of Exception)(Function() u.TruncateFileExtension("x.y", "")).Message)
        Dim name = "C:\a.b\file"
        ' DeleteFileExtension cuts at the last dot anywhere in the path, even inside a folder
        ' name, so "C:\a.b\file" becomes "C:\a". A name with no dot is left unchanged.
        u.DeleteFileExtension(name)
        Assert.Equal("C:\a", name)
        name = "noext"
        u.DeleteFileExtension(name)
        Assert.Equal("noext", name)
        ' Only the text after the last dot counts, so "a.tar.gz" yields "gz". The function form
        ' returns the input when there is no dot.
        u.GetFileExtension("a.tar.gz", extension)
        Assert.Equal("gz", extension)
        Assert.Equal("noext", u.GetFileExtension("noext"))
    End Sub

    <Fact>
    Public Sub DateAndTimeStampsFollowTheClock()
        ' All sixteen results are joined with | and checked under one clock bracket. Each offset
        ' is applied to the whole time before one field is read: at 9:58:59, HourPad2(2) gives
        ' "11", MinutesPad2(2) gives "00" and SecondsPad2(-2) gives "57". RandomFile pads no
        ' field.
        AssertClock(Function(t) String.Join("|", Stamp("yyyy.MM.dd|yyyy-MM-dd|yyyy_MM_dd|yyyy:MM:dd|yyyy-MM-dd|yyyy_MM_dd|dd|MM|H:mm:ss|H_mm_ss|yyyy_M_d_H_m_s|H:mm:ss")(t),
                                             t.AddHours(2).ToString("HH"), t.AddMinutes(2).ToString("mm"), t.AddSeconds(-2).ToString("ss"),
                                             t.AddHours(1).ToString("HH") & t.AddMinutes(-2).ToString(":mm") & t.AddSeconds(3).ToString(":ss")),
                    Function() String.Join("|", u.DateNow(), u.DateNow(Utilities.EnumDelimiters.Dash), u.DateNow(Utilities.EnumDelimiters.Underscore),
                                           u.DateNow(Utilities.EnumDelimiters.Colon), u.DateNowDashes(), u.DateNowUnderscores(), u.DayPad2(), u.MonthPad2(),
                                           u.TimeNow(), u.TimeNowUnderscores(), u.RandomFile(), u.TimeNowMilliseconds().Remove(u.TimeNowMilliseconds().LastIndexOf(":")),
                                           u.HourPad2(2), u.MinutesPad2(2), u.SecondsPad2(-2), u.TimeNowAdjusted(1, -2, 3)))
        ' The millisecond field is not padded and may have one to three digits.
        Assert.Matches("^\d+:\d\d:\d\d:\d{1,3}$", u.TimeNowMilliseconds())
        Dim given As New DateTime(2020, 1, 2, 9, 5, 7, 5)
        ' With a given time the hour stays unpadded while minutes, seconds and milliseconds are
        ' padded, so 9:05:07.005 gives 9_05_07_005.
        Assert.Equal("9_05_07", u.TimeNowUnderscores(given))
        Assert.Equal("9_05_07_005", u.TimeNowUnderscoresMiliseconds(given))
        ' The random form adds an underscore and two digits from 00 to 49.
        Assert.Matches("^9_05_07_005_[0-4]\d$", u.TimeNowUnderscoresMilisecondsRandom(given))
    End Sub

    <Fact>
    Public Sub ConvertDateTimeSplitsTheStampAndAddsTwelveForPM()
        Dim year = "", month = "", day = "", hour = "", minute = "", second = "", suffix = ""
        ' A two-digit year becomes 20xx and PM adds twelve, so 4:07:09 PM gives hour 16 and the
        ' suffix 2021_04_05_16_07_09, with each field padded to two digits.
        Assert.True(u.ConvertDateTime("4/5/21 4:07:09 PM", year, month, day, hour, minute, second, suffix))
        Assert.Equal("2021_04_05_16_07_09", suffix)
        Assert.Equal({"2021", "04", "05", "16", "07", "09"}, {year, month, day, hour, minute, second})
        Assert.True(u.ConvertDateTime("12/31/2020 23:59:01", year, month, day, hour, minute, second, suffix))
        Assert.Equal("2020_12_31_23_59_01", suffix)
        ' Twelve PM stays 12 and twelve AM becomes 00, so noon is never pushed to 24.
        Assert.True(u.ConvertDateTime("1/2/2021 12:30:15 PM", year, month, day, hour, minute, second, suffix))
        Assert.Equal("12", hour)
        Assert.True(u.ConvertDateTime("1/2/2021 12:30:15 AM", year, month, day, hour, minute, second, suffix))
        Assert.Equal("2021_01_02_00_30_15", suffix)
        ' A stamp with no time part returns False.
        Assert.False(u.ConvertDateTime("12/31/2020", year, month, day, hour, minute, second, suffix))
    End Sub

    <Fact>
    Public Sub DurationBorrowsFieldByField()
        ' Each field borrows from the one above. 100 - 900 ms borrows a second and gives 200. 01 -
        ' 1 - 58 s borrows a minute and gives 2. 00 - 1 - 59 min borrows an hour and gives 0. 2 -
        ' 1 - 1 h gives 0.
        Assert.Equal("00:00:02:200", u.Duration("01:59:58:900", "02:00:01:100"))
        Assert.Equal("00:00:00:000", u.SetZeroTimeIfBlank(""))
        Assert.Equal("01:00:00:000", u.SetZeroTimeIfBlank("01:00:00:000"))
        ' Both times need all four fields; a three-field time throws.
        Assert.ThrowsAny(Of Exception)(Function() u.Duration("01:00:00", "02:00:00:000"))
    End Sub

    <Fact>
    Public Sub StringHelpers()
        ' Words start after spaces, hyphens, parentheses, dots and slashes; each word's first
        ' letter is raised and the rest lowered.
        Assert.Equal("New York-City (Old) A.B/C", u.CamelCase("NEW york-city (old) a.b/c"))
        Assert.Equal(2, u.CountCharactersInString("a\b\c", "\"))
        ' Only single characters are counted, so a two-character search text yields 0.
        Assert.Equal(0, u.CountCharactersInString("abab", "ab"))
        Assert.Equal("07", u.Pad0("7", 2))
        ' Pad0 adds leading zeros up to the width and never shortens longer input.
        Assert.Equal("123", u.Pad0("123", 2))
        ' Every space is removed, not only repeated ones.
        Assert.Equal("abc", u.RemoveExtraSpaces(" a  b c "))
        ' The listed punctuation and the double quote are removed; letters, underscore and colon
        ' stay.
        Assert.Equal("ab_c:", u.RemoveSpecialCharacters("a?b;.-'()[]!/~`&%$#+=,<>_c:" & Chr(34)))
        Assert.True(u.EndsWith("abc.xml", ".xml"))
        Assert.False(u.EndsWith("a.xml.bak", ".xml"))
        Assert.False(u.EndsWith("xml", ".xml"))
        Assert.True(u.TextContainsKeyWord("abc", "bc"))
        Assert.False(u.TextContainsKeyWord("abc", "x"))
        Assert.True(u.TextContainsKeyWords("abc", {"x", "b"}))
        Assert.False(u.TextContainsKeyWords("abc", {"x", "y"}))
        Assert.True(u.IsCharacter("Q"))
        ' Only plain ASCII letters count, and only a single digit counts as an integer.
        Assert.False(u.IsCharacter("é"))
        Assert.True(u.IsInteger("7"))
        Assert.False(u.IsInteger("12"))
        Assert.True(u.IsValidString("ab12", "[a-z]+\d+"))
        ' The first match must span the whole input, so "a|ab" fails on "ab" because "a" is found
        ' first. An invalid pattern gives False instead of throwing.
        Assert.False(u.IsValidString("ab", "a|ab"))
        Assert.False(u.IsValidString("ab", "("))
    End Sub

    ''' <summary>
    ''' The root r is in urn:t with one xs:int child n. Qualified element form puts n in the
    ''' namespace too, so the test documents declare urn:t as their default.
    ''' </summary>
    Private Const Schema = "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='urn:t' elementFormDefault='qualified'>" &
        "<xs:element name='r'><xs:complexType><xs:sequence><xs:element name='n' type='xs:int'/></xs:sequence></xs:complexType></xs:element></xs:schema>"

    ''' <summary>
    ''' False as the third argument makes the second argument XML text rather than a path. errSrc
    ''' receives the outcome word, and the returned exception carries the details, with "Success" as
    ''' its message when the document is valid.
    ''' </summary>
    Private Function Validate(xml As String, ByRef errSrc As String) As XmlException
        Dim doc As XmlDocument = Nothing, err = ""
        Assert.True(u.IsxmlDocumentLoadedSuccessfully(doc, xml, False, err))
        Return u.ValidateAgainstSchema(doc, Path.Combine(dir, "t.xsd"), "urn:t", errSrc)
    End Function

    <Fact>
    Public Sub XmlIsLoadedAndEachDocumentValidatedOnItsOwn()
        File.WriteAllText(Path.Combine(dir, "t.xsd"), Schema)
        Dim doc As XmlDocument = Nothing, err = "", errSrc = ""
        ' True loads the schema file from its path as an ordinary document; malformed text below
        ' returns False with a message.
        Assert.True(u.IsxmlDocumentLoadedSuccessfully(doc, Path.Combine(dir, "t.xsd"), True, err))
        Assert.Equal("xs:schema", doc.DocumentElement.Name)
        Assert.False(u.IsxmlDocumentLoadedSuccessfully(doc, "<r>", False, err))
        Assert.NotEmpty(err)

        ' A non-integer n fails validation without throwing, and the returned message quotes the
        ' offending value.
        Dim problem = Validate("<r xmlns='urn:t'><n>x</n></r>", errSrc)
        Assert.Equal("Faild", errSrc)
        Assert.Contains("'x'", problem.Message)
        Assert.Equal("Success", Validate("<r xmlns='urn:t'><n>5</n></r>", errSrc).Message)
        Assert.Equal("Success", errSrc)
        u.IsxmlDocumentLoadedSuccessfully(doc, "<r xmlns='urn:t'><m/></r>", False, err)
        ' With True as the fifth argument, an element the schema lacks makes the method throw the
        ' XmlException instead of returning it.
        Assert.Throws(Of XmlException)(Function() u.ValidateAgainstSchema(doc, Path.Combine(dir, "t.xsd"), "urn:t", errSrc, True))
    End Sub

    <Fact>
    Public Sub Base64xONDocumentIsUnpackedAndBadInputRefused()
        ' Forty items make the deflate output longer than thirty bytes, so at least three filler
        ' groups get inserted.
        Dim xml = "<doc>" & String.Concat(Enumerable.Range(1, 40).Select(Function(i) "<item>" & i & "</item>")) & "</doc>"
        Dim packed As New MemoryStream()
        Using deflate As New DeflateStream(packed, CompressionMode.Compress, True)
            Dim bytes = Text.Encoding.UTF8.GetBytes(xml)
            deflate.Write(bytes, 0, bytes.Length)
        End Using
        ' Three filler bytes follow every ten bytes of the deflate stream.
        Dim data = packed.ToArray(), stored As New List(Of Byte)
        For i = 0 To data.Length - 1
            ' Filler goes before bytes 10, 20, 30 and so on, never before the first byte. For
            ' example, 35 deflate bytes become 35 + 3 × 3 = 44 stored bytes.
            If i > 0 AndAlso i Mod 10 = 0 Then stored.AddRange({&HFF, 0, &H55})
            stored.Add(data(i))
        Next
        Assert.True(data.Length > 30)
        Assert.Equal(xml, u.LoadBase64xONDocument(Convert.ToBase64String(stored.ToArray())).OuterXml)
        ' Input that is not Base64 throws, with the method name as the message prefix.
        Assert.StartsWith("Utilities: LoadBase64xONDocument:", Assert.ThrowsAny(Of Exception)(Function() u.LoadBase64xONDocument("not base64!")).Message)
        ' The same deflate bytes without filler are rejected, so the loader depends on the filler
        ' layout.
        Assert.ThrowsAny(Of Exception)(Function() u.LoadBase64xONDocument(Convert.ToBase64String(data)))
    End Sub
End Class
