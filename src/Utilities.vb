Imports System
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Imports System.IO.Stream
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Environment
Imports System.Diagnostics
Imports Microsoft.Win32


''' <summary>
''' Instance helpers. The only state they keep is the last validation problem stored by
''' ValidationCallBack.
''' </summary>
Public Class Utilities

    Private m_strModuleName As String = "Utilities"

    Public Const CUSTOMDEBUGAPPPATHNOTSPECIFIED As Short = 7
    Public Const PROCESS_QUERY_INFORMATION As Short = 1024

    Private Const ERROR_MORE_DATA As Short = 234
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const KEY_READ As Integer = &H20019
    Private Const REG_BINARY As Short = 3
    Private Const REG_DWORD As Short = 4
    Private Const REG_EXPAND_SZ As Short = 2
    Private Const REG_MULTI_SZ As Short = 7
    Private Const REG_SZ As Short = 1

    ''' <summary>
    ''' These are the ANSI "A" entry points, so strings are passed as ANSI.
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Byte, ByRef lpcbData As Integer) As Integer
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal dest As String, ByRef Source As Byte, ByVal numBytes As Integer)
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As Integer, ByRef Source As Byte, ByVal numBytes As Integer)
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' Drops the first three characters, the "C:\" of a drive path, so "C:\Tools\App" becomes
    ''' "Tools\App".
    ''' </summary>
    Public Function AppPath() As String

        AppPath = Right(My.Application.Info.DirectoryPath, Len(My.Application.Info.DirectoryPath) - 3)


    End Function

    ''' <summary>
    ''' Copies a file to a time-stamped backup name. An empty new path, or empty new parts, fall
    ''' back to the old ones. Returns False on any error without saying why.
    ''' </summary>
    Public Function BackupFile(strOldFullPath As String, ByRef strOldDrive As String, ByRef strOldPath As String, ByRef strOldFileName As String, strNewFullPath As String, ByRef strNewDrive As String, ByRef strNewPath As String, ByRef strNewFileName As String) As Boolean

        Try

            Dim strBackupSuffix As String
            Dim strFileExtension As String = ""
            Dim blnExist As Boolean

            ' The suffix is "_yyyy_mm_dd_h_mm_ss". The hour from TimeNowUnderscores is not padded.
            strBackupSuffix = "_" & DateNowUnderscores() & "_" & TimeNowUnderscores()

            If strOldFullPath = "" Then
                ' The parts are joined with no separator, so strOldPath must end in a backslash.
                strOldFullPath = strOldDrive + strOldPath + strOldFileName
                blnExist = File.Exists(strOldFullPath)
            Else

                blnExist = File.Exists(strOldFullPath)
            End If

            If strNewFullPath = "" Then

                ' The new parts are ByRef, so the defaults taken from the old parts are seen by
                ' the caller.
                If strNewDrive = "" Then
                    strNewDrive = strOldDrive
                End If
                If strNewPath = "" Then
                    strNewPath = strOldPath
                End If

                If strNewFileName = "" Then
                    strNewFileName = strOldFileName
                End If

                ' strFileExtension starts empty, so the name must end in a three-character
                ' extension: "report.xml" becomes "report" plus the suffix plus ".xml".
                strNewFullPath = strNewDrive & strNewPath & TruncateFileExtension(strNewFileName, strFileExtension) & strBackupSuffix & "." & strFileExtension
            Else
                strNewFullPath = TruncateFileExtension(strNewFullPath, strFileExtension) & strBackupSuffix & "." & strFileExtension
            End If

            ' File.Copy does not overwrite, so a second backup of the same name within one second
            ' fails and returns False.
            File.Copy(strOldFullPath, strNewFullPath)

            BackupFile = True

        Catch ex As System.Exception

            BackupFile = False
        End Try

    End Function


    ''' <summary>
    ''' Same as BackupFile, but also returns the backup path, ErrorStatus 0 or 99, and a message.
    ''' </summary>
    Public Function BackupFile2(strOldFullPath As String, ByRef strOldDrive As String, ByRef strOldPath As String, ByRef strOldFileName As String, strNewFullPath As String, ByRef strNewDrive As String, ByRef strNewPath As String, ByRef strNewFileName As String,
                                ByRef strReturnBackupPath As String, ByRef ErrorStatus As Short, ByRef ErrorMessage As String) As Boolean

        Try

            Dim strBackupSuffix As String = ""
            Dim strFileExtension As String = ""
            Dim blnExist As Boolean

            strBackupSuffix = "_" & DateNowUnderscores() & "_" & TimeNowUnderscores()

            If strOldFullPath = "" Then
                strOldFullPath = strOldDrive + strOldPath + strOldFileName
                blnExist = File.Exists(strOldFullPath)
            Else

                blnExist = File.Exists(strOldFullPath)
            End If

            If strNewFullPath = "" Then

                If strNewDrive = "" Then
                    strNewDrive = strOldDrive
                End If
                If strNewPath = "" Then
                    strNewPath = strOldPath
                End If

                If strNewFileName = "" Then
                    strNewFileName = strOldFileName
                End If

                strNewFullPath = strNewDrive & strNewPath & TruncateFileExtension(strNewFileName, strFileExtension) & strBackupSuffix & "." & strFileExtension
            Else
                strNewFullPath = TruncateFileExtension(strNewFullPath, strFileExtension) & strBackupSuffix & "." & strFileExtension
            End If

            File.Copy(strOldFullPath, strNewFullPath)

            strReturnBackupPath = strNewFullPath
            BackupFile2 = True
            ErrorStatus = 0
            ErrorMessage = ""

        Catch ex As System.Exception

            BackupFile2 = False
            ErrorStatus = 99
            ErrorMessage = "Could not backup file. " & System.Environment.NewLine & "Error Description: " & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Lowercases everything, then capitalizes the first character and each one after a space, "-",
    ''' "(", "." or "/": "NEW york-city" gives "New York-City". Apostrophes do not start a word.
    ''' </summary>
    Public Function CamelCase(ByVal str As String) As String

        '   Description:  Will return a CaMeLcAsEd string.
        Dim strTemp As String = ""
        Dim strChar As String
        Dim intCount As Integer
        Dim blnNextCharacterCaps As Boolean


        intCount = Len(str)


        str = LCase(str)

        For indx As Integer = 1 To intCount
            strChar = Mid(str, indx, 1)


            '         First character of a string should always be capitalized.
            If indx = 1 Then
                blnNextCharacterCaps = True
            End If

            If strChar = " " Or _
               strChar = "-" Or _
               strChar = "(" Or _
               strChar = "." Or _
               strChar = "/" Then
                blnNextCharacterCaps = True
            ElseIf blnNextCharacterCaps Then
                strChar = UCase(strChar)
                blnNextCharacterCaps = False
            End If


            strTemp = strTemp & strChar
        Next

        Return strTemp

    End Function

    ''' <summary>
    ''' Parses "M/D/Y H:M:S [AM|PM]". A missing date or time part fails an index and returns False.
    ''' A two-digit year gets "20" in front, hour 4 with PM becomes "16", 12 with PM stays "12" and
    ''' 12 with AM becomes "00". The suffix is year_month_day_hour_minute_second.
    ''' </summary>
    Public Function ConvertDateTime(ByRef strRawDateTime As String, ByRef strYear As String, ByRef strMonth As String, ByRef strDay As String, ByRef strHour As String, ByRef strMinute As String, ByRef strSecond As String, ByRef strFileNameSuffix As String) As Boolean

        Try

            Dim strParts() As String
            Dim strDate() As String
            Dim strTime() As String
            Dim intX As Integer
            Dim strRawDate As String = ""
            Dim strTimeOfDay As String = ""
            Dim strDayOrNight As String = ""

            ' Parts after the third are ignored. Without an AM or PM marker, the hour is used as
            ' given.
            strParts = strRawDateTime.Split(New [Char]() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)

            For intX = 0 To strParts.Length - 1

                Select Case intX

                    Case 0

                        strRawDate = strParts(0)

                    Case 1

                        strTimeOfDay = strParts(1)
                        strDayOrNight = "Military"

                    Case 2

                        strDayOrNight = strParts(2)

                End Select

            Next intX

            strDate = strRawDate.Split(New [Char]() {"/"c}, System.StringSplitOptions.RemoveEmptyEntries)
            strTime = strTimeOfDay.Split(New [Char]() {":"c}, System.StringSplitOptions.RemoveEmptyEntries)

            '         Use the built in function Pad0.
            strMonth = Pad0(strDate(0), 2)
            strDay = Pad0(strDate(1), 2)


            If Len(strDate(2)) = 2 Then
                strYear = "20" & strDate(2)
            Else
                strYear = strDate(2)
            End If

            If UCase(strDayOrNight) = "PM" Then
                strHour = Pad0(CShort(strTime(0)) Mod 12 + 12, 2)
            ElseIf UCase(strDayOrNight) = "AM" Then
                strHour = Pad0(CShort(strTime(0)) Mod 12, 2)
            Else
                strHour = Pad0(strTime(0), 2)

            End If

            strMinute = Pad0(strTime(1), 2)
            strSecond = Pad0(strTime(2), 2)

            strFileNameSuffix = strYear & "_" & strMonth & "_" & strDay & "_" & strHour & "_" & strMinute & "_" & strSecond

            ConvertDateTime = True

        Catch e As System.Exception

            ConvertDateTime = False

        End Try

    End Function

    ''' <summary>
    ''' Compares single characters, so a ParseCharacter longer than one character never matches and
    ''' the result is 0.
    ''' </summary>
    Public Function CountCharactersInString(ByRef ParseText As String, ByRef ParseCharacter As String) As Integer
        Dim intCtr As Integer
        Dim intNumOfCharacterFound As Integer


        intNumOfCharacterFound = 0
        For intCtr = 1 To Len(ParseText)
            If Mid(ParseText, intCtr, 1) = ParseCharacter Then
                intNumOfCharacterFound = intNumOfCharacterFound + 1
            End If
        Next

        CountCharactersInString = intNumOfCharacterFound

    End Function

    ''' <summary>
    ''' Creates each folder of Path in turn and skips the first segment, the drive: "C:\a\b" is
    ''' walked as "C:", "C:\a", "C:\a\b". Path is ByRef and gets a trailing backslash.
    ''' </summary>
    Public Function CreateDirectory2(ByRef Path As String) As Boolean
        Try

            Dim position As Short
            Dim substr As String
            Dim index As Integer
            Dim blnSuccess As Boolean = False

            If Not (Path.EndsWith("\")) Then
                Path = Path & "\"
            End If

            For index = 1 To CountCharactersInString(Path, "\")
                position = CShort(InStr(position + 1, Path, "\", CompareMethod.Binary))
                substr = Left(Path, position)
                substr = Left(substr, Len(substr) - 1)
                If index <> 1 Then
                    If Not Directory.Exists(substr) Then
                        Directory.CreateDirectory(substr)
                        blnSuccess = True
                        If Not Directory.Exists(substr) Then
                            CreateDirectory2 = False
                            Exit Function
                        End If
                    Else
                        blnSuccess = True
                    End If
                End If
            Next
            ' True only if at least one folder past the drive exists or was made, so "C:\" alone
            ' gives False.
            CreateDirectory2 = blnSuccess

        Catch e As System.Exception

            CreateDirectory2 = False

        End Try
    End Function

    ''' <summary>
    ''' Like CreateDirectory2, but also accepts a file path, whose file name TruncateFileName cuts
    ''' first. Success sets ErrorStatus to 0.
    ''' </summary>
    Public Function CreateDirectory3(strPath As String, ByRef ErrorStatus As Short, ByRef ErrorMessage As String) As Boolean
        Try

            Dim position As Integer
            Dim substr As String
            Dim index As Integer
            Dim blnSuccess As Boolean = False

            strPath = Replace(strPath, "/", "\")

            ' A last segment without a dot counts as a folder and is created too.
            strPath = TruncateFileName(strPath)

            For index = 1 To CountCharactersInString(strPath, "\")
                position = InStr(position + 1, strPath, "\", CompareMethod.Binary)
                substr = Left(strPath, position)
                substr = Left(substr, Len(substr) - 1)
                If index <> 1 Then
                    If Not Directory.Exists(substr) Then
                        Directory.CreateDirectory(substr)
                        blnSuccess = True
                        If Not Directory.Exists(substr) Then
                            CreateDirectory3 = False
                            Exit Function
                        End If
                    Else
                        blnSuccess = True
                    End If
                End If
            Next
            ErrorStatus = 0
            ErrorMessage = ""
            CreateDirectory3 = blnSuccess

        Catch e As System.Exception
            ErrorStatus = 99
            ErrorMessage = "Could not create directory for, " & strPath & ". " & e.Message
            CreateDirectory3 = False

        End Try
    End Function

    Public Function DateNow() As String
        '   Purpose: Returns the DateNow in the format, yyyy.mm.dd.

        Dim strTemp As String

        '   Create a string from the current date.
        strTemp = Now.Year & "." & Pad0(CStr(Now.Month), 2) & "." & Pad0(CStr(Now.Day), 2)

        '   Return the String.
        DateNow = strTemp

    End Function

    Enum EnumDelimiters
        Dash
        Dot
        Underscore
        Colon
    End Enum
    ''' <summary>
    ''' Dash gives "-", Underscore "_", Colon ":", and any other value the dot.
    ''' </summary>
    Public Function DateNow(Optional ByRef Delimiter As EnumDelimiters = EnumDelimiters.Dot) As String
        '   Purpose: Returns the DateNow in the format, yyyy.mm.dd.

        Dim strTemp As String
        Dim strDelimiter As String

        If Delimiter = EnumDelimiters.Dash Then
            strDelimiter = "-"
        ElseIf Delimiter = EnumDelimiters.Underscore Then
            strDelimiter = "_"
        ElseIf Delimiter = EnumDelimiters.Colon Then
            strDelimiter = ":"
        Else
            strDelimiter = "."
        End If


        '   Create a string from the current date.
        strTemp = Now.Year & strDelimiter & Pad0(CStr(Now.Month), 2) & strDelimiter & Pad0(CStr(Now.Day), 2)

        '   Return the String.
        Return strTemp

    End Function

    Public Function DateNowDashes() As String
        '   Purpose: Returns the DateNow in the format, yyyy-mm-dd.

        Dim strTemp As String

        '   Create a string from the current date.
        strTemp = Now.Year & "-" & Pad0(Now.Month, 2) & "-" & Pad0(Now.Day, 2)

        '   Return the String.
        DateNowDashes = strTemp

    End Function
    Public Function DateNowUnderscores() As String
        '   Purpose: Returns the DateNow in the format, yyyy_mm_dd.

        Dim strTemp As String

        '   Create a string from the current date.
        strTemp = Now.Year & "_" & Pad0(Now.Month, 2) & "_" & Pad0(Now.Day, 2)

        '   Return the String.
        DateNowUnderscores = strTemp

    End Function
    Public Function DayPad2() As String
        '   Purpose: Returns the current day padded to two digits.

        '   Return the Pad0 of the functions return value.
        DayPad2 = Pad0(CStr(Now.Day), 2)

    End Function

    Enum DebugApp
        Notepad
        InternetExplorer
        CustomDebugApp
        XMLSpy
    End Enum
    ''' <summary>
    ''' Saves the document as "&lt;assembly name&gt;.xml" in TMP, else TEMP, else the application
    ''' folder. It then waits until the chosen program exits.
    ''' </summary>
    Public Sub DebugMe(ByRef xmlDOM As XmlDocument, Optional ByVal DebugApp As DebugApp = Utilities.DebugApp.Notepad, Optional CustomDebugAppPath As String = "")

        Dim strPath As String

        '$ *=====================================================================
        '$ * BEGIN setting CustomDebugAppPath for each potential debug application
        '$ *=====================================================================
        Select Case DebugApp

            '$ Option A: CustomDebugAppPath property IS set by user.
            '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.CustomDebugApp

                If CustomDebugAppPath = "" Then
                    Throw New System.Exception("DebugAppPath property not set")
                End If

                '$ Option B: Default CustomDebugAppPath to InternetExplorer IF property
                '$           is NOT set by user.
                '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.InternetExplorer

                CustomDebugAppPath = GetApplicationPath("iexplore.exe", False, False, False, False, False)

                '$ Option C: Default CustomDebugAppPath to notepad IF property
                '$           is NOT set by user.
                '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.Notepad

                CustomDebugAppPath = "notepad.exe"

                '$ Option D: Default CustomDebugAppPath to XMLSpy IF property
                '$           is NOT set by user.
                '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.XMLSpy

                CustomDebugAppPath = GetApplicationPath("xmlspy.exe", False, False, False, False, False)

        End Select
        '$ *=====================================================================
        '$ * END setting CustomDebugAppPath for each potential debug application
        '$ *=====================================================================

        '$ Set path of temp file to be debugged here.
        strPath = Trim(System.Environment.GetEnvironmentVariable("TMP"))
        If strPath = "" Then
            strPath = Trim(System.Environment.GetEnvironmentVariable("TEMP"))
        End If
        If strPath = "" Then
            strPath = My.Application.Info.DirectoryPath
        End If

        '$ Set the full path of the temp xml file to be launched.
        strPath = strPath & "\" & My.Application.Info.AssemblyName & ".xml"

        '$ Save the current dom object passed to routine as temporary xml document.
        xmlDOM.Save(strPath)

        '$ Spawn Debug Application passing full path temp xml file as argument.
        Call ShellProcess(CustomDebugAppPath, strPath)

    End Sub
    ''' <summary>
    ''' Opens a document or a given file in a viewer and does not wait for it. With bIsPath, strPath
    ''' is used as given. Otherwise a copy is saved to the temp folder, unless bOpenCopy is False
    ''' and the document has a BaseURI.
    ''' </summary>
    Public Sub DebugMe(xmlDom As System.Xml.XmlDocument, Optional DebugApp As DebugApp = Utilities.DebugApp.Notepad, Optional CustomDebugAppPath As String = "", Optional bOpenCopy As Boolean = True, Optional strPath As String = "", Optional bIsPath As Boolean = False)

        '---------------------------------------------------------------------------------------
        ' Procedure : debugMe
        ' Purpose   :
        '             Opens a defined string in a notepad, xmlspy,. etc.
        ' Outputs   :
        '             Opens xmlDom.xml in a debugging program as defined in Debugging.
        '---------------------------------------------------------------------------------------
        '$ ------------------------------------------------------------------------------
        '$ Description:
        '$   <DebugMe> will save the contents of the current xONxmlDOM to a temp directory
        '$   (xONxmlDOM.xml) and shell out the user defined debugging application passing
        '$   the name of xONxmlDOM.xml to the application. It is meant to be called
        '$   during developoment mode.
        '$ ------------------------------------------------------------------------------

        '$ ------------------------------------------------------------------------------
        '$ VARIABLES:
        '$ ------------------------------------------------------------------------------

        Dim strTempPath As String
        '$ ------------------------------------------------------------------------------
        '$ LOGIC:
        '$ ------------------------------------------------------------------------------

        '$ *=====================================================================
        '$ * BEGIN setting CustomDebugAppPath for each potential debug application
        '$ *=====================================================================
        Select Case DebugApp

            '$ Option A: CustomDebugAppPath property IS set by user.
            '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.CustomDebugApp

                If CustomDebugAppPath = "" Then
                    Throw New System.Exception("DebugAppPath property not set")
                End If

                '$ Option B: Default CustomDebugAppPath to InternetExplorer IF property
                '$           is NOT set by user.
                '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.InternetExplorer

                CustomDebugAppPath = GetApplicationPath("iexplore.exe", False, False, False, False, False)

                '$ Option C: Default CustomDebugAppPath to notepad IF property
                '$           is NOT set by user.
                '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.Notepad

                CustomDebugAppPath = "notepad.exe"

                '$ Option D: Default CustomDebugAppPath to XMLSpy IF property
                '$           is NOT set by user.
                '$ ----------------------------------------------------------------------------

            Case Utilities.DebugApp.XMLSpy

                CustomDebugAppPath = GetApplicationPath("xmlspy.exe", False, False, False, False, False)
                If CustomDebugAppPath.Trim().Length = 0 Then
                End If

        End Select
        '$ *=====================================================================
        '$ * END setting CustomDebugAppPath for each potential debug application
        '$ *=====================================================================

        '$ Do we open a copy of the dom?
        If Not bIsPath Then
            If bOpenCopy = True Or xmlDom.BaseURI.Length = 0 Then

                '$ Set path of temp file to be debugged here.
                strTempPath = System.Environment.GetEnvironmentVariable("tmp")
                If strTempPath = "" Then
                    strTempPath = My.Computer.FileSystem.SpecialDirectories.Temp
                End If
                If strTempPath = "" Then
                    strTempPath = AppDomain.CurrentDomain.BaseDirectory
                End If

                '$ Set the full path of the temp xml file to be launched.
                strTempPath = strTempPath & "\" & My.Application.Info.AssemblyName & ".xml"

                '$ Save the current dom object passed to routine as temporary xml document.
                xmlDom.Save(strTempPath)

            Else
                strTempPath = xmlDom.BaseURI
                If strTempPath.Trim().Length > 0 Then
                    strTempPath = strTempPath.Substring(8)
                End If
            End If
        Else
            If strPath.Trim().Length = 0 Then
                ' With bIsPath set and a blank strPath, nothing is opened.
                Exit Sub
            Else
                strTempPath = strPath
            End If
        End If


        ' An empty application path opens the Windows "Open with" dialog for the file.
        If CustomDebugAppPath.Trim().Length = 0 Then

            '$ Let the user choose the application that opens the file.
            Process.Start(System.Environment.GetEnvironmentVariable("windir") & "\system32\rundll32.exe", "shell32.dll, OpenAs_RunDLL """ & strTempPath & """")

        Else

            '$ Spawn Debug Application passing full path temp xml file as argument.
            Process.Start(CustomDebugAppPath, strTempPath)

        End If

    End Sub

    ''' <summary>
    ''' Returns False with a message when the file is missing or cannot be deleted.
    ''' </summary>
    Public Function DeleteFile(ByRef strPath As String, ByRef ErrorMessage As String) As Boolean

        Try
            If File.Exists(strPath) Then
                File.Delete(strPath)
            Else
                ErrorMessage = "File not exist : " & strPath
                Return False
            End If

            Return True
        Catch ex As Exception
            ErrorMessage = "Could not delete file." & System.Environment.NewLine & "Error Description: " & ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' The parameters are untyped, so they bind late. False with status 0 means the user cancelled,
    ''' 1 means the file was missing, and 99 means an exception.
    ''' </summary>
    Public Function DeleteFile(ByRef strPath, ByRef blnShowWarning, ByRef ErrorStatus, ByRef ErrorMessage) As Boolean

        Try

            If File.Exists(strPath) Then

                If blnShowWarning Then
                    ' The private MsgBox returns the DialogResult, so OK compares as 1.
                    If CShort(MsgBox("You are about to delete the following file. Click OK to proceed or click Cancel to abort." & System.Environment.NewLine & strPath, MsgBoxStyles.Question, MessageBoxButtons.OKCancel)) = DialogResult.OK Then
                        File.Delete(strPath)
                    Else
                        DeleteFile = False
                        ErrorStatus = 0
                        ErrorMessage = ""
                        Exit Function
                    End If
                Else
                    File.Delete(strPath)
                End If
            Else

                ErrorStatus = 1
                ErrorMessage = "File does not exists.  The path and file provided is: " & System.Environment.NewLine & strPath
                DeleteFile = False
                Exit Function

            End If

            DeleteFile = True
            ErrorStatus = 0
            ErrorMessage = ""

        Catch ex As System.Exception

            DeleteFile = False
            ErrorStatus = 99
            ErrorMessage = "Could not delete file. Error Description: " & ex.ToString()

        End Try

    End Function

    ''' <summary>
    ''' Cuts from the last dot, even one inside a folder name: "C:\a.b\file" becomes "C:\a". With no
    ''' dot, Mid throws on length -1 and the name stays unchanged.
    ''' </summary>
    Public Sub DeleteFileExtension(ByRef strFileName As String)
        '   Purpose: Deletes a file extension.

        Dim intExtensionLeft As Integer

        Try
            '   Get the file extensions left position relative to the first character
            '   of the string.
            intExtensionLeft = InStrRev(strFileName, ".")

            '   The file extension will be the right, substring. The left substring
            '   includes the period, ".", which should also be truncated.
            strFileName = Mid(strFileName, 1, intExtensionLeft - 1)

            '   Catch block used
        Catch e As System.Exception

            Dim strDummy As String

            '   Handle: "Input string is too short."
            strDummy = "<99> Err. Desc.:<" & e.Message & ">" & NewLine & _
                   "File name:" & strFileName & NewLine

        End Try

    End Sub
    ''' <summary>
    ''' Subtracts two "hh:mm:ss:mmm" times, borrowing field by field: "01:59:58:900" to
    ''' "02:00:01:100" gives "00:00:02:200". No day is borrowed, so an end earlier than the begin
    ''' gives a negative hour.
    ''' </summary>
    Public Function Duration(ByVal strBegin As String, ByVal strEnd As String) As String
        '   Input format is:  hh:mm:ss:mmm.

        Dim strTemp As String
        Dim intTemp As Integer
        Dim strHours As String
        Dim intHours As Integer
        Dim strHoursBeginARY() As String
        Dim strHoursEndARY() As String
        Dim strMinutes As String
        Dim intMinutes As Integer
        Dim strMinutesBeginARY() As String
        Dim strMinutesEndARY() As String
        Dim strSeconds As String
        Dim intSeconds As Integer
        Dim strSecondsBeginARY() As String
        Dim strSecondsEndARY() As String
        Dim strMilliseconds As String
        Dim intMilliseconds As Integer
        Dim strMilliSecondsBeginARY() As String
        Dim strMillisecondsEndARY() As String

        '   Get the raw Hours digits strings of the Begin and the End.
        '   Input format is:  hh:mm:ss:mmm.
        strHoursBeginARY = strBegin.Split(":")
        strHoursEndARY = strEnd.Split(":")
        ' These conversions only make a non-numeric field throw early; the values are read again
        ' below. Fewer than four fields gives an index error.
        intTemp = CInt(strHoursBeginARY(0))
        intTemp = CInt(strHoursEndARY(0))

        '   Get the raw Minute digits strings of the Begin and the End.
        '   Input format is:  hh:mm:ss:mmm.
        strMinutesBeginARY = strBegin.Split(":")
        strMinutesEndARY = strEnd.Split(":")
        intTemp = CInt(strMinutesBeginARY(1))
        intTemp = CInt(strMinutesEndARY(1))

        '   Get the raw Seconds digits strings of the Begin and the End.
        '   Input format is:  hh:mm:ss:mmm.
        strSecondsBeginARY = strBegin.Split(":")
        strSecondsEndARY = strEnd.Split(":")
        intTemp = CInt(strSecondsBeginARY(2))
        intTemp = CInt(strSecondsEndARY(2))

        '   Get the raw Milliseconds digits strings of the Begin and the End.
        '   Input format is:  hh:mm:ss:mmm.
        strMilliSecondsBeginARY = strBegin.Split(":")
        strMillisecondsEndARY = strEnd.Split(":")
        intTemp = CInt(strMilliSecondsBeginARY(3))
        intTemp = CInt(strMillisecondsEndARY(3))

        '   Get the difference in the hours.
        intHours = CInt(strHoursEndARY(0)) - CInt(strHoursBeginARY(0))

        '   Get the difference in the minutes.
        intMinutes = CInt(strMinutesEndARY(1)) - CInt(strMinutesBeginARY(1))

        '   Get the difference in the seconds.
        intSeconds = CInt(strSecondsEndARY(2)) - CInt(strSecondsBeginARY(2))

        '   Get the difference in the milliseconds.
        intMilliseconds = CInt(strMillisecondsEndARY(3)) - CInt(strMilliSecondsBeginARY(3))

        '   Borrow a second if the milliseconds are negative.
        If intMilliseconds < 0 Then
            intSeconds = intSeconds - 1
            intMilliseconds = 1000 + intMilliseconds
        End If

        '   Borrow a minute if the seconds are negative.
        If intSeconds < 0 Then
            intMinutes = intMinutes - 1
            intSeconds = 60 + intSeconds
        End If

        '   Borrow an hour if the minutes are negative.
        If intMinutes < 0 Then
            intHours = intHours - 1
            intMinutes = 60 + intMinutes
        End If

        '   Set the Hours digits string.
        strHours = CStr(intHours)

        '   Set the Minutes digits string.
        strMinutes = CStr(intMinutes)

        '   Set the Seconds digits string.
        strSeconds = CStr(intSeconds)

        '   Set the Milliseconds digits string.
        strMilliseconds = CStr(intMilliseconds)

        '   Get strTemp.
        strTemp = strHours.PadLeft(2, "0") & ":" & strMinutes.PadLeft(2, "0") & ":" & strSeconds.PadLeft(2, "0") & ":" & strMilliseconds.PadLeft(3, "0")

        '   Return the string in hh:mm:ss:mmm format.
        Duration = strTemp

    End Function

    ''' <summary>
    ''' True when the last occurrence of lookFor starts where a suffix would: "abc.xml" and ".xml"
    ''' give 7 - 4 + 1 = 4, which is also what InStrRev returns.
    ''' </summary>
    Public Function EndsWith(ByRef lookIn As String, ByRef lookFor As String) As Boolean

        If Len(lookFor) <= Len(lookIn) And InStrRev(lookIn, lookFor) = Len(lookIn) - Len(lookFor) + 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the command path from the Visual Studio "Open" verb under HKEY_CLASSES_ROOT. The
    ''' flags pick the key, and a later flag wins over an earlier one. With no flag, it returns the
    ''' path that Windows registers for ExeName under App Paths, or "" where none is registered.
    ''' </summary>
    Public Function GetApplicationPath(ByVal ExeName As String, Optional ByRef NetVersion2003 As Boolean = False, Optional ByRef NetVersion2005 As Boolean = False, Optional ByRef NetVersion2008 As Boolean = False, Optional ByRef NetVersion2010 As Boolean = False, Optional ByRef CSharpNet As Boolean = False) As String

        Dim strMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Try
            Dim strPath As String = ""
            Dim regkey As RegistryKey = Nothing

            GetApplicationPath = ""

            If NetVersion2003 = False Then

                If CSharpNet Then
                    regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.cs.8.0\shell\Open\Command", False)        'For 2005
                    If regkey Is Nothing Then
                        regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.cs.14.0\shell\Open\Command", False)       'For 2015
                    End If

                Else
                    If NetVersion2005 Then
                        regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.vb.8.0\shell\Open\Command", False)        'For 2005
                    End If
                    If NetVersion2008 Then
                        regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.vb.9.0\shell\Open\Command", False)        'For 2008
                    End If
                    If NetVersion2010 Then
                        regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.vb.10.0\shell\Open\Command", False)       'For 2010
                        If regkey Is Nothing Then
                            regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.vb.14.0\shell\Open\Command", False)      'For 2015
                        End If
                    End If
                    If Not (NetVersion2005 Or NetVersion2008 Or NetVersion2010) Then
                        regkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & ExeName, False)
                        If regkey Is Nothing Then Return ""
                        strPath = Replace(regkey.GetValue("", ""), """", "")
                        regkey.Close()
                        If InStr(1, strPath, "/") > 0 Then strPath = Left(strPath, InStr(1, strPath, "/") - 1)
                        Return strPath
                    End If
                End If

                ' A flag whose key is missing throws.
                If regkey Is Nothing Then
                    Throw New System.Exception("XCG: Cannot find registry value for Visual Studio.")
                End If

                strPath = regkey.GetValue("")
                regkey.Close()

                If strPath <> "" Then
                    ' Keeps the text before the first "/" and strips the quotes. A quoted path
                    ' followed by " /dde" keeps the path and the space before the slash. A value
                    ' without "/" throws.
                    strPath = Left(strPath, InStr(1, strPath, "/") - 1)
                    strPath = Replace(strPath, """", "")
                End If
            Else
                If CSharpNet Then
                    regkey = Registry.ClassesRoot.OpenSubKey("VisualStudio.cs.8.0\shell\Open\Command", False)        'For 2005
                Else
                    regkey = Registry.ClassesRoot.OpenSubKey("Microsoft.vb.7.1\shell\Open\command\", False)            'For 2003
                End If

                strPath = regkey.GetValue("")
                regkey.Close()

                If strPath <> "" Then
                    strPath = Left(strPath, InStr(1, strPath, "/") - 1)
                    strPath = Replace(strPath, """", "")
                End If
            End If
            GetApplicationPath = strPath

        Catch e As System.Exception
            ' The new exception carries the caught message and the caught exception's
            ' InnerException, not the caught exception itself.
            Throw New System.Exception("Method: " & strMethodName & " :: Error: " & e.Message, e.InnerException)
        End Try

    End Function

    ''' <summary>
    ''' With no dot, InStrRev gives 0 and the whole name is returned. "a.tar.gz" gives "gz".
    ''' </summary>
    Public Sub GetFileExtension(ByRef strFileName As String, ByRef strFileExtension As String)
        '   Purpose: Gets the file extension.

        Dim intExtensionLeft As Integer

        Try
            '   Get the file extensions left position relative to the first character
            '   of the string.
            intExtensionLeft = InStrRev(strFileName, ".")

            '   The file extension will be the right, substring. The left substring
            '   includes the period, ".", which should also be truncated.
            strFileExtension = Mid(strFileName, intExtensionLeft + 1)

            '   Catch block used
        Catch e As System.Exception

            Dim strDummy As String

            '   Handle: "Input string is too short."
            strDummy = "<99> Err. Desc.:<" & e.Message & ">" & NewLine & _
                   "File name:" & strFileName & NewLine

        End Try

    End Sub
    ''' <summary>
    ''' Follows the same rules as the Sub overload and returns "" only on an exception.
    ''' </summary>
    Public Function GetFileExtension(ByRef strFileName As String) As String
        '   Purpose: Gets the file extension.

        Dim intExtensionLeft As Integer
        Dim strFileExtension As String

        strFileExtension = ""

        Try
            '   Get the file extensions left position relative to the first character
            '   of the string.
            intExtensionLeft = InStrRev(strFileName, ".")

            '   The file extension will be the right, substring. The left substring
            '   includes the period, ".", which should also be truncated.
            strFileExtension = Mid(strFileName, intExtensionLeft + 1)

            '   Catch block used
        Catch e As System.Exception

            Dim strDummy As String

            '   Handle: "Input string is too short."
            strDummy = "<99> Err. Desc.:<" & e.Message & ">" & NewLine & _
                   "File name:" & strFileName & NewLine

        End Try

        Return strFileExtension

    End Function
    ''' <summary>
    ''' Returns the text after the last backslash. No backslash gives the whole string, and a
    ''' trailing backslash gives "". Forward slashes are not split.
    ''' </summary>
    Public Function GetFileName(ByVal strPath As String) As String
        Dim strTemp As String

        strTemp = Left$(strPath, InStrRev(strPath, "\"))
        GetFileName = Right$(strPath, Len(strPath) - Len(strTemp))

    End Function
    ''' <summary>
    ''' Trailing backslashes are trimmed first, so "C:\a\b\" gives "b".
    ''' </summary>
    Public Function GetLastFolderNameFromFullPath(ByVal sDir As String) As String
        Dim nPos As Long, nNextPos As Long

        'Strip off any trailing backslash
        If sDir.EndsWith("\") Then
            sDir = sDir.TrimEnd(New Char() {"\"})
        End If

        'Convert any double backslashes to single backslashes
        sDir = sDir.Replace("\\", "\")

        'Get the position following the last backslash
        nPos = InStrRev(sDir, "\")

        'Get the next-to-last backslash position
        nNextPos = InStrRev(sDir, "\", nPos)

        'Extract the string after the last backslash
        GetLastFolderNameFromFullPath = Mid$(sDir, nPos + 1)

    End Function

    ''' <summary>
    ''' Reads a value through the Win32 ANSI registry API. hKey is a root or open key handle.
    ''' DefaultValue is returned when the key cannot be opened or the value cannot be read.
    ''' </summary>
    Public Function GetRegistryValue(ByVal hKey As Integer, ByVal KeyName As String, ByVal ValueName As String, Optional ByRef DefaultValue As Object = Nothing)
        '   Outputs   : Returns the value of a registry value under the given key.
        Dim lphKey As Integer, lpType As Integer, DataItm As Integer, lResult As Integer
        Dim bDataBuffer() As Byte, lDataBufferSize As Integer
        Dim sDataItm As String
        GetRegistryValue = DefaultValue
        If RegOpenKeyEx(hKey, KeyName, 0, KEY_READ, lphKey) = 0 Then
            ' 1024 bytes covers most values. A larger value returns ERROR_MORE_DATA with
            ' lDataBufferSize set to the size needed, and is then read a second time.
            lDataBufferSize = 1024
            ReDim bDataBuffer(lDataBufferSize - 1)
            lResult = RegQueryValueEx(lphKey, ValueName, 0, lpType, bDataBuffer(0), lDataBufferSize)
            If lResult = ERROR_MORE_DATA Then
                ReDim bDataBuffer(lDataBufferSize - 1)
                lResult = RegQueryValueEx(lphKey, ValueName, 0, lpType, bDataBuffer(0), lDataBufferSize)
            End If
            If lResult <> 0 Then
                RegCloseKey(lphKey)
                Return GetRegistryValue
            End If
            Select Case lpType
                Case REG_EXPAND_SZ, REG_SZ
                    ' String data counts its terminating null, so one byte is dropped.
                    sDataItm = New String(Chr(0), lDataBufferSize - 1)
                    CopyMemory(sDataItm, bDataBuffer(0), lDataBufferSize - 1)
                    GetRegistryValue = sDataItm
                Case REG_BINARY
                    If Not lDataBufferSize = bDataBuffer.Length + 1 Then
                        ReDim Preserve bDataBuffer(lDataBufferSize - 1)
                    End If
                    GetRegistryValue = bDataBuffer
                Case REG_DWORD
                    ' A DWORD is the first four bytes of the buffer.
                    CopyMemory(DataItm, bDataBuffer(0), 4)
                    GetRegistryValue = DataItm
                Case REG_MULTI_SZ
                    ' A multi-string ends in two nulls, so two bytes are dropped. The nulls
                    ' between the strings stay in the result.
                    sDataItm = New String(Chr(0), lDataBufferSize - 2)
                    CopyMemory(sDataItm, bDataBuffer(0), lDataBufferSize - 2)
                    GetRegistryValue = sDataItm
                ' The key is closed before the throw because the RegCloseKey after End Select is
                ' not reached from here.
                Case Else
                    ' no way to know what to send back to user!
                    RegCloseKey(lphKey)
                    Throw New Exception("Unsupported value type")
            End Select
            RegCloseKey(lphKey)
        End If

    End Function
    ''' <summary>
    ''' Only the number of backslashes matters: one "../" for each one beyond two. "C:\a\b\s.xsd"
    ''' gives "../", and fewer than three backslashes give "".
    ''' </summary>
    Public Function GetRelativePath(ByRef schemaFilePath As String) As String
        Dim substr As String
        Dim index As Integer
        Dim numCharsToMove As Integer

        numCharsToMove = CountCharactersInString(schemaFilePath, "\") - 2
        substr = ""
        For index = 1 To numCharsToMove
            substr = substr & "../"
        Next

        GetRelativePath = substr

    End Function
    Public Function GetSystemDrive() As String
        Dim strTemp As String

        ' The first three characters of the system folder, such as "C:\".
        strTemp = Mid$(Environment.SystemDirectory, 1, 3)
        GetSystemDrive = strTemp

    End Function
    ''' <summary>
    ''' Tries three HKEY_LOCAL_MACHINE keys in order. Returns "" when none exists or the value is
    ''' blank.
    ''' </summary>
    Public Function GetVB6Path() As String
        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim StringBuff As String
        Dim parsePosition As Short

        RegKey = Registry.LocalMachine.OpenSubKey("Software\Classes\Applications\vb6.exe\Shell\Make\Command", False)
        If RegKey Is Nothing Then
            RegKey = Registry.LocalMachine.OpenSubKey("Software\Classes\VisualBasic.ClassModule\Shell\open\Command", False)
        End If
        If RegKey Is Nothing Then
            RegKey = Registry.LocalMachine.OpenSubKey("Software\Classes\VisualBasic.Project\Shell\open\Command", False)
        End If

        If Not RegKey Is Nothing Then
            StringBuff = RegKey.GetValue("")
            RegKey.Close()

            If Trim(StringBuff) <> "" Then
                ' Cuts two characters before the first "%", which drops the space and quote in
                ' front of "%1". A value without "%" throws.
                parsePosition = InStr(1, StringBuff, "%") - 2
                GetVB6Path = Trim(Mid$(StringBuff, 1, parsePosition))
            Else
                GetVB6Path = ""
            End If
        Else
            GetVB6Path = ""
        End If

    End Function
    ''' <summary>
    ''' A single wrap keeps the result in 0..23 only for adjustments from -24 to 24. No day carries.
    ''' </summary>
    Public Function HourPad2(ByRef intAdjustment As Short) As String
        '   Purpose: Returns the adjusted current hour padded to two digits.

        Dim intTemp As Integer
        Dim strTemp As String

        intTemp = System.DateTime.Now.Hour + intAdjustment
        If intTemp < 0 Then
            intTemp += 24
        ElseIf intTemp >= 24 Then
            intTemp -= 24
        End If

        strTemp = Pad0(CStr(intTemp), 2)

        '   Return the strTemp.
        HourPad2 = strTemp

    End Function
    ''' <summary>
    ''' Only a single ASCII letter returns True. Accented letters and longer strings give False.
    ''' </summary>
    Public Function IsCharacter(ByRef strCharacter As String) As Boolean
        '   Purpose: Returns True if the strCharacter is an alphabet letter, else False.

        If strCharacter = "a" Or _
           strCharacter = "A" Or _
           strCharacter = "b" Or _
           strCharacter = "B" Or _
           strCharacter = "c" Or _
           strCharacter = "C" Or _
           strCharacter = "d" Or _
           strCharacter = "D" Or _
           strCharacter = "e" Or _
           strCharacter = "E" Or _
           strCharacter = "f" Or _
           strCharacter = "F" Or _
           strCharacter = "g" Or _
           strCharacter = "G" Or _
           strCharacter = "h" Or _
           strCharacter = "H" Or _
           strCharacter = "i" Or _
           strCharacter = "I" Or _
           strCharacter = "j" Or _
           strCharacter = "J" Or _
           strCharacter = "k" Or _
           strCharacter = "K" Or _
           strCharacter = "l" Or _
           strCharacter = "L" Or _
           strCharacter = "m" Or _
           strCharacter = "M" Or _
           strCharacter = "n" Or _
           strCharacter = "N" Or _
           strCharacter = "o" Or _
           strCharacter = "O" Or _
           strCharacter = "p" Or _
           strCharacter = "P" Or _
           strCharacter = "q" Or _
           strCharacter = "Q" Or _
           strCharacter = "r" Or _
           strCharacter = "R" Or _
           strCharacter = "s" Or _
           strCharacter = "S" Or _
           strCharacter = "t" Or _
           strCharacter = "T" Or _
           strCharacter = "u" Or _
           strCharacter = "U" Or _
           strCharacter = "v" Or _
           strCharacter = "V" Or _
           strCharacter = "w" Or _
           strCharacter = "W" Or _
           strCharacter = "x" Or _
           strCharacter = "X" Or _
           strCharacter = "y" Or _
           strCharacter = "Y" Or _
           strCharacter = "z" Or _
           strCharacter = "Z" Then
            IsCharacter = True
        Else
            IsCharacter = False
        End If

    End Function
    Public Function IsInteger(ByRef strCharacter As String) As Boolean
        '   Purpose: Returns True if the strCharacter is a digit, else False.

        If strCharacter = "0" Or _
           strCharacter = "1" Or _
           strCharacter = "2" Or _
           strCharacter = "3" Or _
           strCharacter = "4" Or _
           strCharacter = "5" Or _
           strCharacter = "6" Or _
           strCharacter = "7" Or _
           strCharacter = "8" Or _
           strCharacter = "9" Then
            IsInteger = True
        Else
            IsInteger = False
        End If

    End Function
    ''' <summary>
    ''' Accepts exactly three characters, a letter, a colon and a backslash, such as "d:\". Only
    ''' ASCII letters are accepted.
    ''' </summary>
    Public Function IsValidDrive(ByRef strDrive As String) As Boolean
        '   Purpose: Returns True if the strDrive is a drive of the form LETTER:\, else False.

        Dim blnDriveLen As Boolean
        Dim blnDriveLetter As Boolean
        Dim blnColon As Boolean
        Dim blnSlash As Boolean

        '   Drive length.
        blnDriveLen = Len(strDrive) = 3

        '   Drive letter.
        blnDriveLetter = IsCharacter(Left(strDrive, 1))

        '   Colon.
        blnColon = Left(Right(strDrive, 2), 1) = ":"

        '   Backslash.
        blnSlash = Right(strDrive, 1) = "\"

        '   Test True of: String length exactly 3 characters and must be only of the
        '                 syntax:  LETTER:\
        '                 Upper and Lower case are accepted.
        If blnDriveLen And blnDriveLetter And blnColon And blnSlash Then
            IsValidDrive = True
        Else
            IsValidDrive = False
        End If

    End Function
    ''' <summary>
    ''' True only when the first match covers the whole string. Pattern "a|ab" on "ab" first matches
    ''' "a" and gives False. An invalid pattern also gives False.
    ''' </summary>
    Public Function IsValidString(ByVal Contents As String, ByVal RegularExpression As String, Optional ByVal RegxOption As RegexOptions = Nothing) As Boolean

        Try

            Dim rx As New Regex(RegularExpression, RegxOption)
            Dim mx As Match = rx.Match(Contents)

            If mx.Success AndAlso mx.Index = 0 AndAlso mx.Length = Contents.Length Then
                Return True
            Else
                Return False
            End If

        Catch ex As System.Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' TmpXml is replaced by a new document before loading, so after a failure it is no longer the
    ''' document passed in. strErr is set only on failure.
    ''' </summary>
    Public Function IsxmlDocumentLoadedSuccessfully(ByRef TmpXml As System.Xml.XmlDocument, ByVal str As String, ByVal blnPath As Boolean, ByRef strErr As String) As Boolean

        Try
            TmpXml = New XmlDocument
            If blnPath Then
                TmpXml.Load(str)
            Else
                TmpXml.LoadXml(str)
            End If
            Return True

        Catch e As System.Exception
            strErr = e.Message
            Return False
        End Try

    End Function
    Public Sub LaunchWindowsExplorer(ByVal strPath As String)
        '   Purpose: Opens the output file in Windows Explorer

        Dim ProcessID As Integer

        ' strPath is added to the command line unquoted, so a path with spaces must arrive already
        ' quoted.
        ProcessID = Shell("explorer.exe " & strPath, AppWinStyle.NormalFocus)

    End Sub
    ''' <summary>
    ''' No carry reaches the hour: minute 59 with +2 gives "01".
    ''' </summary>
    Public Function MinutesPad2(ByRef intAdjustment As Short) As String
        '   Purpose: Returns the adjusted current minute padded to two digits.

        Dim intTemp As Integer
        Dim strTemp As String

        intTemp = System.DateTime.Now.Minute + intAdjustment
        If intTemp < 0 Then
            intTemp += 60
        ElseIf intTemp >= 60 Then
            intTemp -= 60
        End If

        '   Pad the Minutes with zeros if necessary.  And, get the return string from
        '           the Pad0 function.
        strTemp = Pad0(CStr(intTemp), 2)

        '   Set the return value.
        MinutesPad2 = strTemp

    End Function
    Public Function MonthPad2() As String
        '   Purpose: Returns the current month padded to two digits.

        '   Return the Pad0.
        MonthPad2 = Pad0(System.DateTime.Now.Month, 2)

    End Function
    Public Sub OpenFileInExplorer(ByRef strFullPath As String)
        ShellProcess("C:\Program Files\Internet Explorer\IEXPLORE.exe", strFullPath)
    End Sub
    ''' <summary>
    ''' The two parts are joined directly, so Path must end in a backslash.
    ''' </summary>
    Public Sub OpenFileInNotepad(ByRef Path As String, ByRef FileName As String)

        Dim strTempOutPath As String

        strTempOutPath = Path & FileName

        ShellProcess("notepad.exe ", strTempOutPath)

    End Sub
    Public Sub OpenHTMLInExplorer(ByRef Text As String)
        Dim strFilePath As String
        Dim strFileName As String
        Dim strFilePathSpec As String

        strFilePath = My.Application.Info.DirectoryPath & "\Temp\"
        strFileName = "OpenHTMLInExplorer.htm"

        strFilePathSpec = strFilePath & "\" & strFileName

        SaveTextFile(strFilePath, strFileName, Text)

        ShellProcess("C:\Program Files\Internet Explorer\IEXPLORE.exe", strFilePathSpec)

    End Sub
    Public Sub OpenTextFileAsString(ByRef Path As String, ByRef Text As String)

        Text = File.ReadAllText(Path)


    End Sub
    Public Sub OpenTextFileAsTextStream(ByRef Path As String, ByRef TextStream As System.IO.Stream)

        TextStream = File.OpenRead(Path)

    End Sub
    ''' <summary>
    ''' Each of these viewers writes a fixed file name under the application's Temp folder,
    ''' overwriting the previous file, and waits through ShellProcess until the viewer exits.
    ''' </summary>
    Public Sub OpenTextInNotepad(ByRef Text As String)
        Dim strFilePath As String
        Dim strFileName As String
        Dim strFilePathSpec As String

        strFilePath = My.Application.Info.DirectoryPath & "\Temp"
        strFileName = "OpenTextInNotePad.txt"

        strFilePathSpec = strFilePath & "\" & strFileName

        SaveTextFile(strFilePath, strFileName, Text)

        ShellProcess("notepad.exe ", strFilePathSpec)

    End Sub
    Public Sub OpenTextInNotepadPlusPlus(ByRef Text As String)
        Dim strFilePath As String
        Dim strFileName As String
        Dim strFilePathSpec As String

        strFilePath = My.Application.Info.DirectoryPath & "\Temp"
        strFileName = "OpenTextInNotePadPlusPlus.txt"

        strFilePathSpec = strFilePath & "\" & strFileName

        SaveTextFile(strFilePath, strFileName, Text)

        ShellProcess("notepad++.exe ", strFilePathSpec)

    End Sub
    Public Sub OpenXMLInExplorer(ByRef Text As String)

        Dim strFilePath As String
        Dim strFileName As String
        Dim strFilePathSpec As String

        strFilePath = My.Application.Info.DirectoryPath & "\Temp"
        strFileName = "OpenXMLInExplorer.xml"

        strFilePathSpec = strFilePath & "\" & strFileName

        SaveTextFile(strFilePath, strFileName, Text)

        ShellProcess("C:\Program Files\Internet Explorer\IEXPLORE.exe ", strFilePathSpec)

    End Sub
    ''' <summary>
    ''' Uses the same file name as OpenXMLInExplorer, so the two write the same file.
    ''' </summary>
    Public Sub OpenXMLInNetscape(ByRef Text As String)

        Dim strFilePath As String
        Dim strFileName As String
        Dim strFilePathSpec As String

        strFilePath = My.Application.Info.DirectoryPath & "\Temp"
        strFileName = "OpenXMLInExplorer.xml"

        strFilePathSpec = strFilePath & "\" & strFileName

        SaveTextFile(strFilePath, strFileName, Text)

        ShellProcess("C:\Program Files\Netscape\Netscape Browser\netscape.exe ", strFilePathSpec)

    End Sub
    Public Sub OpenXMLInSpy(ByRef Text As String)
        Dim strFilePath As String
        Dim strFileName As String
        Dim strFilePathSpec As String

        strFilePath = My.Application.Info.DirectoryPath & "\Temp"
        strFileName = "OpenXMLInSpy.xml"

        strFilePathSpec = strFilePath & "\" & strFileName

        SaveTextFile(strFilePath, strFileName, Text)

        ShellProcess("XMLSpy.exe ", strFilePathSpec)

    End Sub
    ''' <summary>
    ''' Pads on the left up to length. Longer input is returned unchanged: "7" gives "07", and "123"
    ''' stays "123".
    ''' </summary>
    Public Function Pad0(ByRef inputStr As String, ByRef length As Short) As String

        Dim strTemp As String

        strTemp = inputStr
        Do Until length <= Len(strTemp)
            strTemp = "0" & strTemp
        Loop
        Pad0 = strTemp

    End Function
    ''' <summary>
    ''' The value repeats within one second. The parts are not padded, so as text hour 9 sorts after
    ''' hour 10.
    ''' </summary>
    Public Function RandomFile() As String
        '         Description: creates a substring composed of the current System date
        '         and time information for inclusion in a file name.

        Dim strFilePre As String

        strFilePre = Now.Year & "_" & Now.Month & "_" & Now.Day & "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second


        '   Return the strTemp.
        RandomFile = strFilePre

    End Function
    ''' <summary>
    ''' Drops every space, not only repeated ones: "a  b c" gives "abc". Tabs and other whitespace
    ''' stay.
    ''' </summary>
    Public Function RemoveExtraSpaces(ByVal str As String) As String
        '   Outputs: String without spaces.

        Try


            Dim intLen As Integer
            Dim indx As Integer
            Dim chr As Char
            Dim strTemp As String

            str = Trim(str)
            strTemp = ""
            intLen = Len(str)


            For indx = 1 To intLen
                chr = Mid(str, indx, 1)

                strTemp = strTemp & chr

                If chr = " " Then
                    strTemp = strTemp.Remove(strTemp.Length - 1, 1) ' Remove where to remove and how many characters
                End If

            Next

            str = strTemp
            RemoveExtraSpaces = strTemp

        Catch ex As System.Exception

            RemoveExtraSpaces = str

        End Try

    End Function
    ''' <summary>
    ''' Only the listed characters are removed. Underscore, colon, backslash, asterisk and any
    ''' others stay.
    ''' </summary>
    Public Function RemoveSpecialCharacters(ByVal strValue As String) As String
        strValue = strValue.Replace("?", "")
        strValue = strValue.Replace(";", "")
        strValue = strValue.Replace(".", "")
        strValue = strValue.Replace(Chr(34), "")
        strValue = strValue.Replace("-", "")
        strValue = strValue.Replace("'", "")
        strValue = strValue.Replace("(", "")
        strValue = strValue.Replace(")", "")
        strValue = strValue.Replace("[", "")
        strValue = strValue.Replace("]", "")
        strValue = strValue.Replace("!", "")
        strValue = strValue.Replace("/", "")
        strValue = strValue.Replace("~", "")
        strValue = strValue.Replace("`", "")
        strValue = strValue.Replace("&", "")
        strValue = strValue.Replace("%", "")
        strValue = strValue.Replace("$", "")
        strValue = strValue.Replace(Chr(35), "")
        strValue = strValue.Replace("+", "")
        strValue = strValue.Replace("=", "")
        strValue = strValue.Replace(",", "")
        strValue = strValue.Replace("<", "")
        strValue = strValue.Replace(">", "")

        Return strValue

    End Function

    ''' <summary>
    ''' Creates the folder and its parents if needed, then overwrites the file as UTF-8 without a
    ''' byte order mark. A backslash is added between the parts, so strDirectory should not end in
    ''' one.
    ''' </summary>
    Public Sub SaveTextFile(ByRef strDirectory As String, ByRef strFileName As String, ByRef strText As String)
        Dim blnExists As Boolean
        '   Purpose: Saves a text file.

        blnExists = System.IO.Directory.Exists(strDirectory)

        '   If the directory does not exist, then create it.
        If Not System.IO.Directory.Exists(strDirectory) Then

            '   Create the directory.
            System.IO.Directory.CreateDirectory(strDirectory)

        End If

        '   Write to file.
        File.WriteAllText(strDirectory & "\" & strFileName, strText)

    End Sub
    ''' <summary>
    ''' No carry reaches the minute: second 59 with +2 gives "01".
    ''' </summary>
    Public Function SecondsPad2(ByRef intAdjustment As Short) As String
        '   Purpose: Returns the adjusted current second padded to two digits.

        Dim intTemp As Integer
        Dim strTemp As String

        intTemp = System.DateTime.Now.Second + intAdjustment
        If intTemp < 0 Then
            intTemp += 60
        ElseIf intTemp >= 60 Then
            intTemp -= 60
        End If

        '   Pad the Seconds with zeros if necessary. And, get the return string from
        '           the Pad0 function.
        strTemp = Pad0(CStr(intTemp), 2)

        '   Set the return value.
        SecondsPad2 = strTemp

    End Function
    ''' <summary>
    ''' Blank input gives "00:00:00:000", the input format of Duration.
    ''' </summary>
    Public Function SetZeroTimeIfBlank(ByVal strInput As Object) As String

        Dim strZero As String
        Dim strTime As String

        strZero = "00:00:00:000"

        strTime = ""

        If strInput = "" Then
            strTime = strZero
        Else
            strTime = CStr(strInput)
        End If

        '   Return the time value.
        SetZeroTimeIfBlank = strTime

    End Function
    ''' <summary>
    ''' Starts the program and blocks the calling thread until it exits, with no timeout. Every
    ''' viewer opened through this method holds up the caller until it is closed.
    ''' </summary>
    Public Function ShellProcess(ByVal strFilePath As String, ByVal arguments As String) As Integer
        '---------------------------------------------------------------------------------------
        '         Procedure : ShellProcess
        '         Purpose   : Shells a process to the system and waits for its completion before continuing
        '         Inputs    :
        '               strFilePath : Typically a command such as Explorer.exe
        '               arguments : The arguments passed to the command.
        '         Outputs   : Returns the exit code of the process.
        '---------------------------------------------------------------------------------------

        Dim intReturnCode As Integer

        intReturnCode = 0

        Try

            Dim info As ProcessStartInfo = New ProcessStartInfo(strFilePath)
            info.WindowStyle = ProcessWindowStyle.Hidden
            info.CreateNoWindow = True
            ' With UseShellExecute False, strFilePath must name an executable, not a document to
            ' be opened by association.
            info.UseShellExecute = False

            If arguments.Length > 0 Then
                info.Arguments = arguments
            End If

            Dim bWait As Boolean = True
            'Start and get a reference to the shelled process
            Dim p As Process = Process.Start(info)

            If bWait Then
                'This will wait forever for completion to return or we'll stall the
                '     application
                p.WaitForExit()
                intReturnCode = p.ExitCode
            End If
            p.Dispose()


        Catch ex As Exception
            intReturnCode = 1
            ' The rethrown exception carries only the message of the caught one.
            Throw New System.Exception(ex.Message)
        End Try

        Return intReturnCode

    End Function

    ''' <summary>
    ''' An empty keyword counts as found, because InStr returns 1 for it.
    ''' </summary>
    Public Function TextContainsKeyWord(ByRef strSearchString As String, ByRef strKeyWord As String) As Boolean

        '         Input: SearchString
        '                KeyWord

        '         Output: Boolean condition. If the function returns true: TextContainsKeyWord.
        '                                    If the function returns false: TextDoesNotContainKeyWord.

        If InStr(1, strSearchString, strKeyWord) <> 0 Then
            TextContainsKeyWord = True
        Else
            TextContainsKeyWord = False
        End If

    End Function
    Public Function TextContainsKeyWords(ByRef strSearchString As String, ByRef KeyWords() As String) As Boolean

        '         Input: SearchString
        '                KeyWords     - Array of keywords.

        '         Output: Boolean condition. If the function returns true: TextContainsKeyWords.
        '                                    If the function returns false: TextDoesNotContainKeyWords.

        Dim intIndex As Integer

        For intIndex = 0 To KeyWords.Length - 1

            If TextContainsKeyWord(strSearchString, KeyWords(intIndex)) Then

                TextContainsKeyWords = True
                Exit Function

            Else

                TextContainsKeyWords = False

            End If

        Next

    End Function
    ''' <summary>
    ''' The hour is not padded: "9:05:07".
    ''' </summary>
    Public Function TimeNow() As String
        '         Purpose: Returns the TimeNow in the format, hh:mm:ss.

        Dim strTemp As String

        '         Create a string from the current hour.
        strTemp = Now.Hour & ":" & Pad0(CStr(Now.Minute), 2) & ":" & Pad0(CStr(Now.Second), 2)

        '         Return the String.
        TimeNow = strTemp

    End Function
    ''' <summary>
    ''' Each field wraps on its own with no carry, so 10:59 with one extra minute gives "10:00".
    ''' </summary>
    Public Function TimeNowAdjusted(ByVal intHours As Short, ByVal intMinutes As Short, ByVal intSeconds As Short) As String
        '         Purpose: Returns the TimeNow in the format, hh:mm:ss.

        Dim intTemp As Integer
        Dim strHour As String
        Dim strMinute As String
        Dim strSecond As String
        Dim strTimeNow As String

        '   Hours.
        intTemp = System.DateTime.Now.Hour + intHours
        If intTemp < 0 Then
            intTemp += 24
        ElseIf intTemp >= 24 Then
            intTemp -= 24
        End If

        '   Pad the Hours with zeros if necessary.  And, get the return string from
        '           the Pad0 function.
        strHour = Pad0(CStr(intTemp), 2)

        '   Minutes.
        intTemp = System.DateTime.Now.Minute + intMinutes
        If intTemp < 0 Then
            intTemp += 60
        ElseIf intTemp >= 60 Then
            intTemp -= 60
        End If

        '   Pad the Minutes with zeros if necessary.  And, get the return string from
        '           the Pad0 function.
        strMinute = Pad0(CStr(intTemp), 2)

        '   Seconds.
        intTemp = System.DateTime.Now.Second + intSeconds
        If intTemp < 0 Then
            intTemp += 60
        ElseIf intTemp >= 60 Then
            intTemp -= 60
        End If

        '   Pad the Seconds with zeros if necessary.  And, get the return string from
        '           the Pad0 function.
        strSecond = Pad0(CStr(intTemp), 2)

        '   Create a string from the current hour, minute and second.
        strTimeNow = strHour & ":" & strMinute & ":" & strSecond

        '   Return the String.
        TimeNowAdjusted = strTimeNow

    End Function
    ''' <summary>
    ''' A DateTime in year 1, such as the default Nothing, means the current time is used. The hour
    ''' is not padded.
    ''' </summary>
    Public Function TimeNowUnderscores(Optional oDateTime As DateTime = Nothing) As String
        '   Purpose: Returns the TimeNow in the format, hh_mm_ss.

        Dim strTemp As String

        '   Create a string from the current hour.
        If oDateTime.Year = 1 Then
            strTemp = Now.Hour & "_" & Pad0(CStr(Now.Minute), 2) & "_" & Pad0(CStr(Now.Second), 2)
        Else
            strTemp = oDateTime.Hour & "_" & Pad0(CStr(oDateTime.Minute), 2) & "_" & Pad0(CStr(oDateTime.Second), 2)
        End If

        '   Return the String.
        TimeNowUnderscores = strTemp

    End Function
    ''' <summary>
    ''' Neither the hour nor the milliseconds are padded, so 5 ms shows as ":5".
    ''' </summary>
    Public Function TimeNowMilliseconds() As String
        '         Purpose: Returns the TimeNow in the format, hh:mm:ss:mil.

        Dim strTemp As String

        '         Create a string from the current hour.
        strTemp = Now.Hour & ":" & Pad0(CStr(Now.Minute), 2) & ":" & Pad0(CStr(Now.Second), 2) & ":" & Now.Millisecond

        '         Return the String.
        TimeNowMilliseconds = strTemp

    End Function
    Public Function TimeNowUnderscoresMiliseconds(Optional oDateTime As DateTime = Nothing) As String
        '   Purpose: Returns the TimeNow in the format, hh_mm_ss_mil.

        Dim strTemp As String

        '   Create a string from the current hour.
        If oDateTime.Year = 1 Then
            strTemp = Now.Hour & "_" & Pad0(CStr(Now.Minute), 2) & "_" & Pad0(CStr(Now.Second), 2) & "_" & Pad0(CStr(Now.Millisecond), 3)
        Else
            strTemp = oDateTime.Hour & "_" & Pad0(CStr(oDateTime.Minute), 2) & "_" & Pad0(CStr(oDateTime.Second), 2) & "_" & Pad0(CStr(oDateTime.Millisecond), 3)
        End If
        '   Return the String.
        TimeNowUnderscoresMiliseconds = strTemp

    End Function
    ''' <summary>
    ''' The last part is a number from 0 to 49 from Rnd, padded to two digits.
    ''' </summary>
    Public Function TimeNowUnderscoresMilisecondsRandom(Optional oDateTime As DateTime = Nothing) As String
        '   Purpose: Returns the TimeNow in the format, hh_mm_ss_mil_rr.

        Dim strTemp As String

        '   Create a string from the current hour.
        If oDateTime.Year = 1 Then
            strTemp = Now.Hour & "_" & Pad0(CStr(Now.Minute), 2) & "_" & Pad0(CStr(Now.Second), 2) & "_" & Pad0(CStr(Now.Millisecond), 3) & "_" & Pad0(CStr(Int(Rnd() * 50)), 2)
        Else
            strTemp = oDateTime.Hour & "_" & Pad0(CStr(oDateTime.Minute), 2) & "_" & Pad0(CStr(oDateTime.Second), 2) & "_" & Pad0(CStr(oDateTime.Millisecond), 3) & "_" & Pad0(CStr(Int(Rnd() * 50)), 2)
        End If
        '   Return the String.
        TimeNowUnderscoresMilisecondsRandom = strTemp

    End Function

    ''' <summary>
    ''' Assumes a three-character extension. The last four characters are always cut, and
    ''' strFileExtension is filled from the last three only when it is not already three long:
    ''' "notes.xml" gives "notes" and "xml".
    ''' </summary>
    Public Function TruncateFileExtension(ByVal strFileName As String, ByRef strFileExtension As String) As String
        '         Purpose: Truncates form file name in form of "xxxx.xxx".

        Dim intFileNameLen As Integer
        Dim strTemp As String

        Try

            strTemp = strFileName
            intFileNameLen = Len(strTemp)

            '         If the function passes in '' then the function will pass the
            '         extension out.
            If Len(strFileExtension) <> 3 Then strFileExtension = Right(strTemp, 3)

            ' Names of four characters or fewer throw. Any failure in this method ends in the same
            ' message.
            If intFileNameLen > 4 Then
                strTemp = Left(strTemp, intFileNameLen - 4)
            Else

                '         Handle: "Input string is too short."
                Throw New System.Exception("Could not truncate filename : " & strFileName)

            End If

            '         Set the return value.
            TruncateFileExtension = strTemp

        Catch ex As System.Exception

            Throw New System.Exception("Could not truncate filename : " & strFileName)
        End Try

    End Function
    ''' <summary>
    ''' "C:\a\b.txt" gives "C:\a\". A path already ending in a backslash is returned as is. A last
    ''' segment without a dot counts as a folder, so "C:\a\b" gives "C:\a\b\". An empty string gives
    ''' "\".
    ''' </summary>
    Public Function TruncateFileName(ByVal strPath As String) As String
        '   Desc: Returns the directory part of a path.

        ' /path/to/filename
        Dim str1 As String

        ' /path/to/
        Dim str2 As String

        strPath = Replace(strPath, "/", "\", 1, -1, CompareMethod.Binary)

        '    Return the entire string if passed only a path.
        If Right$(strPath, 1) = "\" Then
            TruncateFileName = strPath
            Exit Function
        End If


        'Get the filename.
        str1 = Right$(strPath, Len(strPath) - InStrRev(strPath, "\"))

        'Get the path.
        str2 = Left$(strPath, InStrRev(strPath, "\"))

        If InStr(1, str1, ".", CompareMethod.Binary) = 0 Then

            str2 = strPath & "\"

        End If

        'Return the path.
        TruncateFileName = str2

    End Function

    ''' <summary>
    ''' Adds the schema to xmlDOM.Schemas and validates the whole document. Problems go to
    ''' ValidationCallBack instead of being thrown by Validate.
    ''' </summary>
    Public Function ValidateAgainstSchema(ByRef xmlDOM As XmlDocument, strSchemaLocation As String, strNamespace As String, ByRef errSrc As String, Optional ByRef RaiseError As Boolean = Nothing) As XmlException

        mvarValidateException = Nothing
        xmlDOM.Schemas.Add(strNamespace, strSchemaLocation)
        xmlDOM.Validate(AddressOf Me.ValidationCallBack)

        ' Any error recorded by ValidationCallBack makes this branch report failure.
        If Not mvarValidateException Is Nothing Then
            errSrc = "Faild"
            ' RaiseError defaults to Nothing, which is False, so errors are returned rather than
            ' thrown unless the caller asks.
            If RaiseError Then
                Throw mvarValidateException
            Else
                Return mvarValidateException
            End If
        Else
            errSrc = "Success"
            ' Success comes back as an XmlException with the message "Success", never as Nothing,
            ' so callers must test errSrc or the message.
            Return New XmlException("Success")
        End If
    End Function
    Private Sub ValidationCallBack(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ' Each call overwrites the field, so when several problems are reported only the last one
        ' is kept. Warnings are stored the same way as errors.
        mvarValidateException = New System.Xml.XmlException(args.Exception.Message, args.Exception.GetBaseException, args.Exception.LineNumber, args.Exception.LinePosition)
    End Sub
    Private mvarValidateException As XmlException

    ''' <summary>
    ''' Decodes a base64 string whose bytes are a raw deflate stream with 3 filler bytes after every
    ''' 10 data bytes, inflates it and loads the text as XML.
    ''' </summary>
    Public Function LoadBase64xONDocument(DocumentContent As String) As System.Xml.XmlDocument

        '$ ======================================================================================================
        '$ Description:  LoadBase64xONDocument will return an xml document that has been encoded
        '$               for use in a file share, on a web farm, etc.  A base64xON document is 
        '$               document that is stored as a compressed stream of data.
        '$ ======================================================================================================

        Dim ReadBuffer As Byte(), ByteCount As Integer, dReadBuffer As Byte(), i As Integer, j As Integer

        Dim xDoc As New System.Xml.XmlDocument

        Try

            ReadBuffer = System.Convert.FromBase64String(DocumentContent)
            ByteCount = ReadBuffer.Length

            ' The output is never longer than the input, so ByteCount + 1 bytes is enough room.
            ReDim dReadBuffer(ByteCount)

            While i < ByteCount
                ' After every 10 bytes kept, 3 input bytes are skipped: input 0-9 are kept, 10-12
                ' dropped, 13-22 kept, 23-25 dropped, and so on.
                If j > 0 And j Mod 10 = 0 Then i += 3
                If i < ByteCount Then dReadBuffer(j) = ReadBuffer(i)
                i += 1
                j += 1
            End While

            Dim ms As New IO.MemoryStream()

            ' Only the first j bytes are written to the stream; the rest of the buffer is ignored.
            ms.Write(dReadBuffer, 0, j)
            ms.Position = 0

            Dim s As String = ""

            ' DeflateStream expects raw deflate data with no zlib or gzip header. leaveOpen is
            ' True, so ms stays open after the reader and is closed below.
            Using zips As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Decompress, True)
                ' StreamReader decodes as UTF-8 unless the data starts with a byte order mark.
                Dim sr As New IO.StreamReader(zips)
                s = sr.ReadToEnd
                sr.Close()
            End Using

            ms.Close()
            ms = Nothing

            xDoc.LoadXml(s)


        Catch ex As System.Exception
            ' Every failure, from bad base64 to bad XML, comes out as one plain Exception whose
            ' text carries the module name, the method name and the caught message.
            Throw New System.Exception(m_strModuleName & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)

        End Try

        Return xDoc

    End Function

    ''' <summary>
    ''' Stands in for the Visual Basic MsgBox within this class. It returns the DialogResult boxed
    ''' and titles the box with the product name in angle brackets.
    ''' </summary>
    Private Function MsgBox(ByVal Message As String, Optional ByVal Style As MsgBoxStyles = MsgBoxStyles.Information, Optional ByVal Buttons As MessageBoxButtons = MessageBoxButtons.OKCancel) As Object

        Dim icon As MessageBoxIcon = MessageBoxIcon.Asterisk

        Select Case Style
            Case MsgBoxStyles.Critical
                icon = MessageBoxIcon.Hand
            Case MsgBoxStyles.Question
                icon = MessageBoxIcon.Question
            Case MsgBoxStyles.Exclamation
                icon = MessageBoxIcon.Exclamation
            Case MsgBoxStyles.Information
        End Select

        Return MessageBox.Show(Message, "<" & System.Windows.Forms.Application.ProductName & ">", Buttons, icon)

    End Function

    Enum EnumOpenMode
        File
        Text
    End Enum

    Enum MsgBoxStyles
        Information
        Critical
        Exclamation
        Question
    End Enum

End Class
