''' <summary>
''' Shared helpers the rest of the program calls for text parsing, file handling, folder paths,
''' settings, job files, dates and IDs. Settings and job headers use a flat text format of unquoted
''' names and double-quoted values, such as Name:"x",User:"y". mkJSONpair and mkExtendedJobHeader
''' write it; ExtractJSONfield, RemoveJSONfield and UpdateJSONField read and edit it by plain string
''' search; SetSetting and GetSetting store it one pair per line. Most path helpers build on
''' GetMyDaldarixFolder, and K-Config.txt in that folder holds the settings other helpers read, so
''' each config read resolves the base folder again and rereads the file. isPC switches folders, the
''' power-status DLL, font size and config backup between desktop Windows and Windows CE, and the
''' only shared state is a Random guarded by a lock.
''' </summary>
Public Class pelritoUtils
    ''' <summary>
    ''' Mirrors the native power-status record that GetSystemPowerStatus fills by position, so field
    ''' order and sizes must stay exactly as declared.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
    End Structure

    ''' <summary>
    ''' The first six fields repeat SYSTEM_POWER_STATUS so they sit at the same offsets; the
    ''' backup-battery fields follow, for the CE call to fill.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS_EX
        'SYSTEM_POWER_STATUS
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer

        'SYSTEM_POWER_STATUS_EX
        Public Reserved2 As Byte
        Public BatteryBackupFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Integer
        Public BackupBatteryFullLifeTime As Integer
    End Structure

    ''' <summary>
    ''' kernel32 exists only on desktop Windows and coredll only on Windows CE, so
    ''' GetBatteryStrength uses isPC to pick which one to call.
    ''' </summary>
    Private Declare Function GetSystemPowerStatus Lib "kernel32.dll" (ByRef pStatus As SYSTEM_POWER_STATUS) As Boolean
    Private Declare Function GetSystemPowerStatusEx Lib "coredll.dll" (ByRef pStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As Boolean

    ''' <summary>
    ''' Random is not thread-safe, so RandCharacter takes a lock on this instance before each Next.
    ''' </summary>
    Private Shared ReadOnly rand As New Random

    ''' <summary>
    ''' Splits one delimited line into fields, keeping delimiters that sit inside double quotes,
    ''' e.g. a,"b,c",d gives a | b,c | d with the quotes removed. An empty line gives one empty
    ''' field.
    ''' </summary>
    Public Shared Function SafeCSVSplit(sLine As String, Optional sDelim As String = ",") As List(Of String)
        Dim lCSVLine As New List(Of String)
        ' Lines with no quote take the plain split below; only quoted lines pay for the
        ' character-by-character rebuild.
        If sLine.Contains(Chr(34)) Then
            Dim sNew As String = ""
            Dim bInQuotes As Boolean = False
            Dim sThisChar As String
            For iChar As Integer = 0 To sLine.Length - 1
                sThisChar = sLine.Substring(iChar, 1)
                If sThisChar = Chr(34) Then
                    ' Each quote flips the in-quotes state and is itself dropped, so a doubled
                    ' quote "" flips twice and leaves nothing behind.
                    bInQuotes = Not bInQuotes
                Else
                    ' Delimiters outside quotes become tabs, and the split below is on tab, so a
                    ' tab already present in the line also starts a new field.
                    If sThisChar = sDelim And Not bInQuotes Then
                        sNew = sNew & vbTab
                    Else
                        sNew = sNew & sThisChar
                    End If
                End If
            Next
            lCSVLine = sNew.Split(vbTab).ToList
        Else
            lCSVLine = sLine.Split(sDelim).ToList
        End If

        Return lCSVLine

    End Function

    ''' <summary>
    ''' Parses with the current culture's date rules and returns the fixed fallback date when
    ''' parsing throws, so an unparsable input and that actual date look the same to the caller.
    ''' </summary>
    Public Shared Function ToDate(sVal As String) As Date
        Dim output As Date = DateSerial(2014, 1, 1)
        Try
            output = Convert.ToDateTime(sVal)
        Catch ex As Exception

        End Try
        Return output
    End Function
    ''' <summary>
    ''' Reads the file line by line until ReadLine returns Nothing, keeping no lines.
    ''' </summary>
    Private Sub FileReadEg(sFile As String)

        Dim strLine As String
        Dim streamReader As New IO.StreamReader(sFile)
        Do
            strLine = streamReader.ReadLine
            If strLine Is Nothing Then Exit Do
        Loop

        streamReader.Close()

    End Sub
    ''' <summary>
    ''' Creates or truncates the file and writes the whole string. Any exception is caught and
    ''' nothing is returned, so callers cannot learn whether the write happened.
    ''' </summary>
    Public Shared Sub WriteCompleteFile(sFile As String, sContents As String)
        Try
            Dim streamWriter As New IO.StreamWriter(sFile)
            streamWriter.Write(sContents)
            streamWriter.Close()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" both for a missing file and for any read exception, so an empty result does not
    ''' show which case occurred.
    ''' </summary>
    Public Shared Function ReadCompleteFile(sFile As String) As String
        Dim sContents As String = ""

        Try

            If Not IO.File.Exists(sFile) Then Return sContents
            Dim sr As New IO.StreamReader(sFile)
            sContents = sr.ReadToEnd
            sr.Close()

        Catch

        End Try
        Return sContents

    End Function

    ''' <summary>
    ''' Opens in append mode, which creates the file when absent, and adds a line ending after the
    ''' text. It returns False on any exception, such as a missing folder.
    ''' </summary>
    Public Shared Function AppendToFile(sFile As String, sLine As String) As Boolean
        Try
            Dim sw As New IO.StreamWriter(sFile, True)
            sw.WriteLine(sLine)
            sw.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A missing file gives an empty list, but unlike ReadCompleteFile, exceptions while opening or
    ''' reading reach the caller.
    ''' </summary>
    Public Shared Function ReadAllLines(sFile As String) As List(Of String)
        Dim lInput As New List(Of String)
        If Not IO.File.Exists(sFile) Then Return lInput
        Dim sr As New IO.StreamReader(sFile)
        Dim strLine As String
        Do
            strLine = sr.ReadLine
            If strLine Is Nothing Then Exit Do
            lInput.Add(strLine)
        Loop
        sr.Close()
        Return lInput

    End Function


    ''' <summary>
    ''' Anything other than Windows CE, including non-Windows platforms, counts as a PC here.
    ''' </summary>
    Public Shared Function isPC() As Boolean
        Dim os As System.OperatingSystem = System.Environment.OSVersion
        If (os.Platform = PlatformID.WinCE) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Folder of the first module of the running assembly; GetDirectoryName gives no trailing
    ''' backslash except at a drive root, so callers append "\name".
    ''' </summary>
    Public Shared Function getAppPath() As String
        Dim path As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName)
        path.Trim("\")
        Return path

    End Function

    ''' <summary>
    ''' Counts matches, restarting one character after each hit, so overlapping matches count: "aa"
    ''' occurs twice in "aaa".
    ''' </summary>
    Public Shared Function getCharCount(sStr As String, sChar As String) As Integer
        Dim iCount As Integer = 0
        Dim iLoc As Integer = sStr.IndexOf(sChar, 0)
        Do While iLoc > -1
            iCount += 1
            iLoc = sStr.IndexOf(sChar, iLoc + 1)
        Loop
        Return iCount
    End Function

    ''' <summary>
    ''' Returns the zero-based field iField, found by skipping iField delimiters; field 0 starts at
    ''' index 0 because iStart begins at -1. For a,bb,c with field 1, iStart is 1, nextcomma is 4,
    ''' and the result is bb. Asking past the last field returns "". Quotes are not honoured here.
    ''' </summary>
    Public Shared Function getCSVField(iField As Integer, strline As String, Optional delim As String = ",") As String
        Dim i As Integer
        getCSVField = ""

        Dim iStart As Integer = -1

        For i = 1 To iField
            iStart = strline.IndexOf(delim, iStart + 1)
            If iStart = -1 Then Exit Function
        Next

        Dim nextcomma As Long

        nextcomma = strline.IndexOf(delim, iStart + 1)
        ' The last field has no delimiter after it, so it runs to the end of the line.
        If nextcomma = -1 Then
            nextcomma = strline.Length
        End If

        Dim strField As String
        strField = strline.Substring(iStart + 1, nextcomma - iStart - 1)
        getCSVField = strField
    End Function

    ''' <summary>
    ''' Returns everything after the iField-th delimiter, e.g. field 1 of a,bb,c gives bb,c, and
    ''' field 0 gives the whole line. iField is a String that VB converts to a number for the loop
    ''' bound, and the result is typed Object because no return type is declared.
    ''' </summary>
    Public Shared Function getCSVRemainingFields(iField As String, strLine As String, Optional delim As String = ",")
        Dim i As Integer
        getCSVRemainingFields = ""

        Dim iStart As Integer = -1

        For i = 1 To iField
            iStart = strLine.IndexOf(delim, iStart + 1)
            If iStart = -1 Then Return ""
        Next

        Return strLine.Substring(iStart + 1)

    End Function


    ''' <summary>
    ''' An empty, missing or unparsable field gives 0.0, the same as a real zero. Parsing follows
    ''' the current culture's decimal separator.
    ''' </summary>
    Public Shared Function getCSVFieldN(iField As Integer, strline As String, Optional delim As String = ",") As Double

        Try
            Dim sVal = getCSVField(iField, strline, delim)
            If sVal = "" Then Return 0.0
            getCSVFieldN = Convert.ToDouble(sVal)
        Catch
            Return 0.0
        End Try

    End Function

    ''' <summary>
    ''' ToInt already maps bad text to 0, so a field such as 1.5 or an overflowing number yields 0,
    ''' the same as an empty or missing field.
    ''' </summary>
    Public Shared Function getCSVFieldI(iField As Integer, strline As String, Optional delim As String = ",") As Integer

        Try
            Dim sVal = getCSVField(iField, strline, delim)
            If sVal = "" Then Return 0
            getCSVFieldI = ToInt(sVal)
        Catch
            Return 0
        End Try

    End Function


    ''' <summary>
    ''' Returns False when the file check fails or Process.Start throws; with bWait it blocks until
    ''' the child exits. Passing bCheckexists False lets a bare name such as notepad be resolved by
    ''' the system, as ShowError does.
    ''' </summary>
    Public Shared Function StartNewApp(strEXE As String, strArg As String, Optional bCheckexists As Boolean = True, Optional bWait As Boolean = False, Optional bMinimized As Boolean = False) As Boolean

        If bCheckexists AndAlso Not IO.File.Exists(strEXE) Then Return False

        Dim startinfo As New Diagnostics.ProcessStartInfo
        startinfo.FileName = strEXE
        startinfo.Arguments = strArg
        If bMinimized Then
            startinfo.WindowStyle = ProcessWindowStyle.Minimized
        End If
        ' For a bare name with no folder, GetDirectoryName gives an empty working directory, which
        ' leaves the default in place.
        startinfo.WorkingDirectory = IO.Path.GetDirectoryName(strEXE)

        Try
            Dim process1 As Process = Process.Start(startinfo)
            If bWait Then
                process1.WaitForExit()
            End If

        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' In VB, Nothing compares equal to "", so null input also returns 0. Examples: "12" gives 12,
    ''' while "12.7" and "3000000000" throw inside and return 0.
    ''' </summary>
    Public Shared Function ToInt(sVal As String) As Integer
        Dim j As Integer = 0
        Try
            If sVal = "" Then Return 0
            j = Convert.ToInt32(sVal)
        Catch ex As Exception

        End Try
        Return j

    End Function

    ''' <summary>
    ''' Same rules as ToInt over the Int64 range: empty, Nothing, non-integer or overflowing text
    ''' all give 0.
    ''' </summary>
    Public Shared Function ToLong(sVal As String) As Long
        Dim j As Long = 0
        Try
            If sVal = "" Then Return 0
            j = Convert.ToInt64(sVal)
        Catch ex As Exception

        End Try
        Return j

    End Function

    ''' <summary>
    ''' Same fallback to 0.0 as ToInt; the current culture's decimal separator decides whether text
    ''' like 1.5 parses.
    ''' </summary>
    Public Shared Function ToDouble(sVal As String) As Double
        Dim d As Double = 0.0
        Try
            If sVal = "" Then Return 0.0
            d = Convert.ToDouble(sVal)
        Catch ex As Exception

        End Try
        Return d

    End Function

    ''' <summary>
    ''' Replaces or adds one field and always moves it to the end. Traced: {A:"1",B:"2"}, with A set
    ''' to 9 loses "}," and "{", becomes ,A:"1",B:"2", the ,A:"1" span is removed, the new pair is
    ''' appended, and the braces are restored to give {B:"2",A:"9"},. An empty field name returns ""
    ''' rather than the input.
    ''' </summary>
    Public Shared Function UpdateJSONField(sFieldName As String, sNewValue As String, sJSON As String) As String
        Dim sOut As String = sJSON
        If sFieldName = "" Then Return ""

        Dim bFinishWith_brace As Boolean = False
        Dim bStartWith_brace As Boolean = False
        ' The brace handling expects the "}," ending that mkExtendedJobHeader writes; only that
        ' exact ending is removed here and restored at the end.
        If sOut.EndsWith("},") Then
            sOut = sOut.Substring(0, sOut.Length - 2)
            bFinishWith_brace = True
        End If
        If sOut.StartsWith("{") Then
            sOut = sOut.Substring(1)
            bStartWith_brace = True
        End If

        Dim sNewName As String = "," & sFieldName & ":"

        ' With a leading comma, every field, the first included, starts with ",Name:", and a name
        ' cannot match the tail of a longer one such as FirstName.
        sOut = "," & sOut

        Dim iNameLoc As Integer = sOut.IndexOf(sNewName)
        If iNameLoc = -1 Then
            ' Exact case is tried first; a case-insensitive match is the fallback, with the index
            ' taken from the lower-cased copy.
            iNameLoc = sOut.ToLower.IndexOf(sNewName.ToLower)
        End If


        If iNameLoc > -1 Then
            Dim iValStart, iValEnd As Integer

            ' The value is taken to run between the first two double quotes after the name, so
            ' values must not contain a double quote; SetConfigSettingSafe encodes them for this
            ' reason.
            iValStart = sOut.IndexOf("""", iNameLoc + 1)
            iValEnd = sOut.IndexOf("""", iValStart + 1)

            ' When no closing quote is found, the old text stays and the new pair is still
            ' appended, so the name can then appear twice.
            If iValEnd > 0 Then
                Dim sAfter As String = ""
                If iValEnd < sOut.Length - 1 Then
                    sAfter = sOut.Substring(iValEnd + 1)
                End If
                sOut = sOut.Substring(0, iNameLoc) & sAfter

            End If

        End If
        ' Trim removes the leading comma added above and any stray trailing commas before the new
        ' pair is joined on.
        sOut = sOut.Trim(",") & "," & mkJSONpair(sFieldName, sNewValue)

        If bFinishWith_brace Then
            sOut = sOut & "},"
        End If
        If bStartWith_brace Then
            sOut = "{" & sOut
        End If

        Return sOut

    End Function

    ''' <summary>
    ''' Returns the quoted value of a field, or "" when the field or its closing quote is missing.
    ''' Newlines are removed so multi-line settings files work, and a leading comma is added so the
    ''' first field matches too. For {Name:"Job1",User:"bob"}, ",User:" is found at 12, moving past
    ''' it lands on the opening quote at 18, the closing quote is at 22, and Substring(19, 3) gives
    ''' bob.
    ''' </summary>
    Public Shared Function ExtractJSONfield(sField As String, sJSON As String) As String
        If sField = "" Then Return ""
        sField = "," & sField & ":"
        Dim sStartJson As String = ","
        sJSON = sStartJson & sJSON.Replace(Environment.NewLine, "").Trim("{")

        Dim iStart As Integer = sJSON.IndexOf(sField)
        If iStart = -1 Then
            iStart = sJSON.ToLower.IndexOf(sField.ToLower)
        End If
        If iStart = -1 Then Return ""

        ' After this step iStart points at the opening quote, so the value starts one character
        ' later.
        iStart += sField.Length

        Dim iEnd = sJSON.IndexOf("""", iStart + 1)
        If iEnd = -1 Then Return ""

        Dim sVal = sJSON.Substring(iStart + 1, iEnd - iStart - 1)

        Return sVal

    End Function

    ''' <summary>
    ''' Collects names by taking text up to each colon and then jumping past the next quote-comma
    ''' pair, e.g. {A:"1",B:"2"} gives A and B. It stops at the first point where no further colon
    ''' or quote-comma pair is found.
    ''' </summary>
    Public Shared Function ExtractJSONFieldNames(sJSON As String) As List(Of String)
        'assumes entire line is json...
        Dim lOutput As New List(Of String)
        Dim iStart As Integer
        iStart = 0
        If sJSON.StartsWith("{") Then iStart = 1
        Do While True
            Dim iNext As Integer = sJSON.IndexOf(":", iStart)
            If iNext = -1 Then Exit Do
            Dim sName As String = sJSON.Substring(iStart, iNext - iStart)
            lOutput.Add(sName)
            iStart = sJSON.IndexOf(Chr(34) & ",", iNext)
            If iStart = -1 Then Exit Do
            iStart = iStart + 2
        Loop

        Return lOutput

    End Function

    ''' <summary>
    ''' Returns the text after the named field and its trailing comma: for A:"1",B:"2" and field A,
    ''' the closing quote is at 4 and Substring(6) gives B:"2". The name is matched without a
    ''' leading comma, so it can also match the end of a longer name.
    ''' </summary>
    Public Shared Function ExtractJSONRemainingfields(sField As String, sJSON As String) As String
        Dim iStart As Integer = sJSON.IndexOf(sField & ":")
        If iStart = -1 Then
            iStart = sJSON.ToLower.IndexOf(sField.ToLower & ":")
        End If
        If iStart = -1 Then Return ""

        iStart += sField.Length + 1

        Dim iEnd = sJSON.IndexOf("""", iStart + 1)
        If iEnd = -1 Then Return ""

        Dim sOut As String = sJSON.Substring(iEnd + 2)
        Return sOut


    End Function

    ''' <summary>
    ''' Finds each ".JPG" (case-sensitive, so .jpg is missed) and keeps the text between the last
    ''' double quote before it and the end of the extension. For P:"a.JPG",Q:"b.JPG" this gives
    ''' a.JPG then b.JPG. The segment always starts at index 0, which works because only the last
    ''' quote inside it matters.
    ''' </summary>
    Public Shared Function ExtractJSONListOfPhotos(sJSON As String) As List(Of String)
        Dim lPhotos As New List(Of String)
        Dim i As Integer
        Dim iStart As Integer = 0
        Dim iNext As Integer = 0
        Do While True
            iNext = sJSON.IndexOf(".JPG", iNext)
            If iNext = -1 Then Return lPhotos
            iNext = iNext + 4
            Dim sSegment As String = sJSON.Substring(iStart, iNext - iStart)
            i = sSegment.LastIndexOf("""")
            If i = -1 Then Return lPhotos
            sSegment = sSegment.Substring(i + 1)
            lPhotos.Add(sSegment)
        Loop


    End Function


    ''' <summary>
    ''' Removes one field through its closing quote and then trims leading commas. For {A:"1",B:"2"}
    ''' removing B, ",B:" is found at 7, the closing quote at 12, and the result is {A:"1"}. A field
    ''' directly after "{" is found by the third, brace-prefixed search. When a match has no closing
    ''' quote the result is "", and SetSetting would then write out only the new pair.
    ''' </summary>
    Public Shared Function RemoveJSONfield(sField As String, sJSON As String) As String
        sJSON = "," & sJSON

        Dim sNewName As String = "," & sField & ":"
        Dim iStartLoc As Integer = sJSON.IndexOf(sNewName)
        If iStartLoc = -1 Then
            iStartLoc = sJSON.ToLower.IndexOf(sNewName.ToLower)
        End If
        If iStartLoc = -1 Then
            sNewName = "{" & sField & ":"
            iStartLoc = sJSON.ToLower.IndexOf(sNewName.ToLower)
        End If
        If iStartLoc = -1 Then Return sJSON

        Dim iStart As Integer
        iStart = iStartLoc + sNewName.Length
        Dim iEnd As Integer
        iEnd = sJSON.IndexOf("""", iStart + 1)
        If iEnd = -1 Then
            Return ""
        End If

        Dim sOut As String = sJSON.Substring(0, iStartLoc) & sJSON.Substring(iEnd + 1)

        Return sOut.TrimStart(",")

    End Function

    ''' <summary>
    ''' Same as UpdateJSONField, so the replaced field also moves to the end.
    ''' </summary>
    Public Shared Function ReplaceJSONfield(sField As String, sNewVal As String, sJSON As String) As String

        Return UpdateJSONField(sField, sNewVal, sJSON)

    End Function

    ''' <summary>
    ''' Job files keep their header on the first line; a missing file gives "" and an empty file
    ''' gives Nothing from ReadLine.
    ''' </summary>
    Public Shared Function GetJobHeaderLine(sJFL As String) As String
        If Not IO.File.Exists(sJFL) Then Return ""

        Dim header As String
        Dim sr As New IO.StreamReader(sJFL)
        header = sr.ReadLine
        sr.Close()

        Return header

    End Function

    ''' <summary>
    ''' Reads K-Config.txt for the CURRENTJOB path and then that job file's first line on every
    ''' call; nothing is cached.
    ''' </summary>
    Public Shared Function GetCurrentJobHeaderEntry(sField As String) As String

        Dim sJFL As String = GetConfigSetting("CURRENTJOB")
        Dim sHeader As String = GetJobHeaderLine(sJFL)
        Return ExtractJSONfield(sField, sHeader)

    End Function

    ''' <summary>
    ''' Returns "" on failure, so paths built from it then start at the root, e.g. "\K-matic".
    ''' </summary>
    Public Shared Function GetMyDocsFolder() As String

        Dim MyDocsFolder As System.IO.DirectoryInfo
        Try

            MyDocsFolder = New IO.DirectoryInfo(
                System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments))
            Return MyDocsFolder.FullName
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' STORAGE blank or exactly "Internal" (case-sensitive) uses the base folder. Any other value
    ''' is treated as a root-level folder name, so "Storage Card" gives \Storage
    ''' Card\K-Matic\MobileData.
    ''' </summary>
    Public Shared Function GetMyJobDataFolder() As String

        Dim sStorage = GetConfigSetting("STORAGE")
        If sStorage = "Internal" Or sStorage = "" Then
            Return GetMyDaldarixFolder() & "\MobileData"
        Else
            Return "\" & sStorage & "\K-Matic\MobileData"
        End If

    End Function

    Public Shared Function GetMyDesktopQueriesFile() As String
        'DEPRACATED...
        Dim sOut As String = GetMyDaldarixFolder() & "\K-Queries.TXT"
        ' GetFileLength returns -1 for a missing file, so only an existing file of 1 to 9 bytes is
        ' replaced by the desktop-data copy, and only when that copy exists; otherwise the base
        ' path is kept.
        Dim iLen As Integer = pelritoUtils.GetFileLength(sOut)
        If iLen > 0 And iLen < 10 Then
            Dim sDesktopQueriesFile As String = GetMyDaldarixDesktopDataFolder() & "\K-Queries.TXT"
            If IO.File.Exists(sDesktopQueriesFile) Then
                sOut = sDesktopQueriesFile
            End If
        End If
        Return sOut

    End Function


    ''' <summary>
    ''' Returns the alternative folder from K-Overlay.txt without checking that it exists, and that
    ''' value is "" when the setting is absent.
    ''' </summary>
    Public Shared Function GetMyMappingMobileFolder() As String

        Dim sOut As String = GetMyDocsFolder() & "\" & "OS DATA"
        If Not IO.Directory.Exists(sOut) Then
            sOut = GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
        End If
        Return sOut

    End Function

    ''' <summary>
    ''' Tries the base folder's OS Data, then an existing alternative folder, and finally returns
    ''' the base path even when it does not exist, so the result is never empty.
    ''' </summary>
    Public Shared Function GetMyMappingDeskTopFolder() As String

        Dim sOut As String = GetMyDaldarixFolder() & "\" & "OS Data"
        If IO.Directory.Exists(sOut) Then Return sOut

        Dim sAlternative As String = GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
        If IO.Directory.Exists(sAlternative) Then Return sAlternative

        Return sOut

    End Function

    ''' <summary>
    ''' Depth-first: every subfolder is cleared before the files of the current folder. Folders are
    ''' kept, DeleteFile failures are ignored, and a missing folder makes GetDirectories throw to
    ''' the caller.
    ''' </summary>
    Private Shared Sub ClearAllFolders(sfolder As String, sWild As String)

        For Each folder In IO.Directory.GetDirectories(sfolder)
            ClearAllFolders(folder, sWild)
        Next

        For Each filename In IO.Directory.GetFiles(sfolder, sWild)
            DeleteFile(filename)
        Next

    End Sub


    ''' <summary>
    ''' Recursively deletes job files under the job-data folder and form files under the forms
    ''' folder. Any exception from a missing folder reaches the caller.
    ''' </summary>
    Public Shared Sub WipeKmobileData()

        'all jobs
        Dim sJOBfolder As String = pelritoUtils.GetMyJobDataFolder
        Dim sFORMfolder As String = pelritoUtils.GetMyDaldarixFormsFolder
        ClearAllFolders(sJOBfolder, "*.JFL")
        ClearAllFolders(sFORMfolder, "*.ILU")

        Return


    End Sub


    ''' <summary>
    ''' For C:\jobs\Survey~2.JFL the extension and folder are dropped and the text from the last ~
    ''' is cut, giving Survey. A ~ at position 0 is kept, because only an index above 0 truncates.
    ''' </summary>
    Public Shared Function FormatedJobName(sJob As String) As String
        'truncate any ~ suffix added to job name...
        Dim sTruncName As String = IO.Path.GetFileNameWithoutExtension(sJob)
        Dim iExclIdx As Integer = sTruncName.LastIndexOf("~")
        If iExclIdx > 0 Then sTruncName = sTruncName.Substring(0, iExclIdx)

        Return sTruncName

    End Function

    ''' <summary>
    ''' Decides the base folder in a fixed order. On a PC, Redirect.txt beside the program wins if
    ''' its text, with newlines removed, names an existing folder. Only when that file is absent and
    ''' the program runs from a path containing Microsoft.NET is the fixed redirect file tried. On
    ''' CE a root marker file selects the storage-card folder. Everything else falls back to My
    ''' Documents\K-matic. Config reads call this each time, so the redirect file is reread on each
    ''' one.
    ''' </summary>
    Public Shared Function GetMyDaldarixFolder() As String

        If isPC() Then
            Dim sRedirect As String = getAppPath() & "\Redirect.txt"
            If IO.File.Exists(sRedirect) Then
                Dim s As String = pelritoUtils.ReadCompleteFile(sRedirect)
                s = s.Replace(Environment.NewLine, "")
                ' A Redirect.txt pointing at a missing folder does not lead to the fixed redirect
                ' path; control falls straight to the My Documents default.
                If IO.Directory.Exists(s) Then Return s
            Else
                If getAppPath.Contains("Microsoft.NET") Then
                    sRedirect = "C:\k-matic\Docs\WebData\Redirect.txt"
                    If IO.File.Exists(sRedirect) Then
                        Dim s As String = pelritoUtils.ReadCompleteFile(sRedirect)
                        s = s.Replace(Environment.NewLine, "")
                        If IO.Directory.Exists(s) Then Return s
                    End If
                End If
            End If
        Else
            If IO.File.Exists("\RunFromSD.mrk") Then
                Return "\Storage Card\My Documents\K-Matic"
            End If
        End If

        Return pelritoUtils.GetMyDocsFolder & "\K-matic"

    End Function

    Public Shared Function GetMyDaldarixDesktopDataFolder() As String
        ' The override is read from K-Config.txt, which lives in the base folder, so it moves
        ' desktop data but never the config file itself.
        Dim sOut = pelritoUtils.GetConfigSetting("DESKTOPDATAFOLDER")
        If sOut <> "" Then Return sOut
        Return GetMyDaldarixFolder() & "\DesktopData"

    End Function

    Public Shared Function GetMyDaldarixDesktopImageLibraryFolder() As String
        Dim sOut = pelritoUtils.GetConfigSetting("DESKTOPIMAGEFOLDER")
        If sOut <> "" Then Return sOut

        ' Without its own override, the image library follows DESKTOPDATAFOLDER because it is
        ' built from GetMyDaldarixDesktopDataFolder.
        Return GetMyDaldarixDesktopDataFolder() & "\ImageLibrary"

    End Function

    Public Shared Function GetMyDaldarixDesktopPostProFolder() As String

        Return GetMyDaldarixDesktopDataFolder() & "\PostProLibrary"

    End Function

    Public Shared Function GetMyDaldarixFormsFolder() As String

        ' DESKTOPFORMSFOLDER applies only on a PC; on CE the forms folder is always under the base
        ' folder.
        If isPC() Then
            Dim sOut = pelritoUtils.GetConfigSetting("DESKTOPFORMSFOLDER")
            If sOut <> "" Then Return sOut

        End If

        Return GetMyDaldarixFolder() & "\Forms"

    End Function

    Public Shared Function GetJobPath(sJOBname As String) As String
        ' Each job has its own folder named after it: Job1 maps to <job data>\Job1\Job1.JFL.
        Return GetMyJobDataFolder() & "\" & sJOBname & "\" & sJOBname & ".JFL"
    End Function

    Public Shared Function GetTempFolder() As String

        ' The folder is not created here; AppendToFile into a missing temp folder just returns
        ' False.
        If isPC() Then
            Return GetMyDaldarixFolder() & "\temp"
        Else
            Return "\temp"
        End If

    End Function

    Public Shared Function GetFormFilePath(sFormName As String) As String

        Return GetMyDaldarixFormsFolder() & "\" & sFormName & ".JSN"

    End Function

    ''' <summary>
    ''' Stores settings as one Name:"value", per line. Traced: a file holding A:"1", and B:"2", on
    ''' separate lines, with A set to 3, is read as A:"1",B:"2",, the A entry is removed, A:"3", is
    ''' appended, and the file is written back as B:"2", and A:"3", on separate lines, so a changed
    ''' setting moves to the end. A value containing a double quote breaks the parsing.
    ''' </summary>
    Public Shared Sub SetSetting(strSetting As String, strSetTo As String, strSettingFile As String)

        Dim sTarget As String = strSetting & ":" & Chr(34) & strSetTo & Chr(34) & ","
        Dim strSettings As String = ""

        Dim sw As IO.StreamWriter
        If IO.File.Exists(strSettingFile) Then
            Dim sr As New IO.StreamReader(strSettingFile)
            strSettings = sr.ReadToEnd.Replace(Environment.NewLine, "")
            sr.Close()
            Dim sCheck = ExtractJSONfield(strSetting, strSettings)
            ' An unchanged value skips the rewrite. Because a missing field also reads as "",
            ' setting an absent field to "" writes nothing.
            If sCheck = strSetTo Then
                Return
            End If
            strSettings = RemoveJSONfield(strSetting, strSettings)

        End If
        strSettings = strSettings & sTarget
        sw = New IO.StreamWriter(strSettingFile, False)
        ' The whole file is rewritten in one go, with a line break after every quote-comma pair to
        ' keep one setting per line.
        sw.Write(strSettings.Replace(Chr(34) & ",", Chr(34) & "," & Environment.NewLine))
        sw.Close()

    End Sub

    ''' <summary>
    ''' A missing file gives "", the same as an absent setting. The whole file is read on every
    ''' call.
    ''' </summary>
    Public Shared Function GetSetting(strSetting As String, strSettingFile As String, Optional ByRef ln As Integer = -1) As String

        If Not IO.File.Exists(strSettingFile) Then Return ""

        Dim sr As New IO.StreamReader(strSettingFile)
        Dim strSettings = sr.ReadToEnd
        sr.Close()
        Dim sVal = ExtractJSONfield(strSetting, strSettings)
        Return sVal

    End Function

    Public Shared Function GetConfigSetting(sSetting As String) As String

        ' All config settings come from K-Config.txt in the base folder, so a Redirect.txt change
        ' moves every setting with it.
        Dim sFileName As String = GetMyDaldarixFolder() & "\K-Config.txt"

        Return GetSetting(sSetting, sFileName)

    End Function

    Public Shared Function GetConfigSettingSafe(sSetting As String) As String
        Dim sValue As String = GetConfigSetting(sSetting)
        ' Reverses SetConfigSettingSafe: two single quotes become one double quote, so a stored
        ' value that really held two single quotes also comes back as a double quote.
        Return sValue.Replace("''", Chr(34))

    End Function

    Public Shared Sub SetConfigSettingSafe(sSetting As String, sValue As String)
        ' Double quotes would end the value early for ExtractJSONfield, so each is stored as two
        ' single quotes, e.g. say "hi" is stored as say ''hi''.
        sValue = sValue.Replace(Chr(34), "''")
        SetConfigSetting(sSetting, sValue)
    End Sub
    Public Shared Sub SetConfigSetting(sSetting As String, sValue As String)
        Dim sFileName As String = GetMyDaldarixFolder() & "\K-Config.txt"
        If isPC() Then
            SetSetting(sSetting, sValue, sFileName)
        Else
            SetSetting(sSetting, sValue, sFileName)
            ' On CE only, once the file exceeds 370 bytes, a copy is written to the temp folder
            ' after every save.
            If GetFileLength(sFileName) > 370 Then
                Dim sBackup As String = GetTempFolder() & "\K-ConfigBackup.txt"
                CopyFile(sFileName, sBackup)

            End If
        End If

    End Sub

    ''' <summary>
    ''' A missing folder or any other error gives 0, the same as no matches.
    ''' </summary>
    Public Shared Function GetFileCount(sFolder As String, sWild As String) As Integer
        Try
            Dim sFiles() As String = IO.Directory.GetFiles(sFolder, sWild)
            Return sFiles.Length

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' -1 marks a missing file, so callers can tell it apart from an empty file of length 0.
    ''' </summary>
    Public Shared Function GetFileLength(sFile As String) As Long
        If Not IO.File.Exists(sFile) Then Return -1
        Dim fileinfo As New IO.FileInfo(sFile)
        Return fileinfo.Length
    End Function

    ''' <summary>
    ''' A missing source counts as success. The destination folder is created and any existing file
    ''' of the same name is deleted first, because File.Move will not overwrite. Exceptions from
    ''' Delete or Move are not caught here.
    ''' </summary>
    Public Shared Function MoveFile(sFile As String, sMoveToFolder As String) As Boolean

        If Not IO.File.Exists(sFile) Then Return True
        IO.Directory.CreateDirectory(sMoveToFolder)
        Dim sDestination As String = sMoveToFolder & "\" & IO.Path.GetFileName(sFile)
        If IO.File.Exists(sDestination) Then
            IO.File.Delete(sDestination)
            If IO.File.Exists(sDestination) Then Return False
        End If
        IO.File.Move(sFile, sDestination)
        If Not IO.File.Exists(sDestination) Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Each MoveFile result is ignored; False comes only from an exception, which also stops moving
    ''' the remaining files.
    ''' </summary>
    Public Shared Function MoveFiles(sFolder As String, sWild As String, sMoveToFolder As String) As Boolean

        Try

            Dim sFiles() As String = IO.Directory.GetFiles(sFolder, sWild)
            For Each myFile As String In sFiles
                MoveFile(myFile, sMoveToFolder)
            Next

        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns -1 on success and 0 on failure, matching VB's integer values of True and False, so
    ''' callers must test against -1 or nonzero. Existing target files are overwritten.
    ''' </summary>
    Public Shared Function FileCopyAll(sSourceFolder As String, sWild As String, sTargetFolder As String) As Integer

        Try

            IO.Directory.CreateDirectory(sTargetFolder)
            Dim sFiles() As String = IO.Directory.GetFiles(sSourceFolder, sWild)
            For Each f In sFiles
                Dim fdest As String = sTargetFolder & "\" & IO.Path.GetFileName(f)
                IO.File.Copy(f, fdest, True)
            Next

        Catch
            Return 0
        End Try

        Return -1

    End Function

    Public Shared Function isOdd(inumber As Integer) As Boolean
        ' Floor keeps negatives correct: 7/2 gives 3, 6 differs from 7, so True; -3/2 gives -2, -4
        ' differs from -3, so True.
        Return (Math.Floor(inumber / 2) * 2 <> inumber)

    End Function

    Public Shared Function StandardDate(d As DateTime, bWithTime As Boolean) As String

        ' Day-first output; in custom .NET formats "/" and ":" are replaced by the current
        ' culture's date and time separators, so other cultures can show dots instead.
        Dim sOut As String = d.ToString("dd/MM/yyyy")
        If bWithTime Then
            sOut = sOut & " " & d.ToString("HH:mm:ss")
        End If

        Return sOut

    End Function

    ''' <summary>
    ''' Thresholds: under 2 minutes shows seconds, under 120 minutes shows minutes, under 48 hours
    ''' shows hours, and anything longer shows days. So 100 minutes gives 100 mins, 3 hours gives 3
    ''' hours, and 50 hours gives 2 days; negative spans show negative seconds.
    ''' </summary>
    Public Shared Function NiceTimeDecsription(ts As TimeSpan) As String
        If ts.TotalMinutes < 2 Then
            Return Math.Floor(ts.TotalSeconds) & " secs"
        ElseIf ts.TotalMinutes < 120 Then
            Return Math.Floor(ts.TotalMinutes) & " mins"
        ElseIf ts.TotalHours < 48 Then
            Return Math.Floor(ts.TotalHours) & " hours"
        Else
            Return Math.Floor(ts.TotalDays) & " days"
        End If

    End Function

    Public Shared Function ShortReadableDate(d As DateTime) As String

        ' Two-digit day, the culture's short month name, then Year minus 2000 padded to two
        ' digits, so 2009 gives 09 and a year before 2000 gives a negative value such as -01.
        ' ShowError uses this as a daily file name.
        Dim sOut As String = d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
        Return sOut

    End Function

    Public Shared Function ShortReadableTimeAndDate(d As DateTime) As String

        ' Same as ShortReadableDate with a 24-hour HHmm prefix and no separators.
        Dim sOut As String = d.ToString("HHmm") & d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
        Return sOut

    End Function

    Public Shared Function LongReadableDate(d As DateTime) As String

        ' Produces exactly the same text as ShortReadableDate.
        Dim sOut As String = d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
        Return sOut

    End Function

    Public Shared Function LongReadableDateAndTime(d As DateTime) As String

        Dim sOut As String = d.ToString("dd-MMM-yyyy HH:mm:ss")
        Return sOut

    End Function



    Public Shared Function VeryReadableTimeAndDate(d As DateTime, Optional bWithTime As Boolean = False) As String
        If bWithTime Then
            ' ddd is the culture's short day name, followed by a compact day, month and two-digit
            ' year.
            Return d.ToString("ddd ddMMMyy HH:mm:ss")
        Else
            Return d.ToString("ddd ddMMMyy")
        End If

    End Function

    Public Shared Function SQLDate(d As DateTime, bWithTime As Boolean) As String
        ' Year-first with hyphens, so text sorts in date order.
        Dim sOut As String = d.ToString("yyyy-MM-dd")
        If bWithTime Then
            sOut = sOut & " " & d.ToString("HH:mm:ss")
        End If
        Return sOut
    End Function


    Public Shared Function StandardURLDate(d As DateTime) As String
        ' Month-first, unlike StandardDate; the "/" and ":" separators still follow the current
        ' culture.
        Dim s As String = d.ToString("MM/dd/yyyy HH:mm:ss")
        Return s
    End Function

    Public Shared Function FixedFontSize(emSize As Single) As Single
        If isPC() Then
            ' On a PC every size passed in is doubled; CE keeps the size unchanged.
            Return emSize * 2
        Else
            Return emSize
        End If

    End Function

    Public Shared Function GetAppVer() As String
        ' Major.minor.build only; the revision number is left out.
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build
    End Function

    ''' <summary>
    ''' Returns the path unchanged if free; otherwise it drops any text from the last "(" in the
    ''' name and counts up from (1). Example: report.txt exists, so report(1).txt is returned;
    ''' passing an existing report(1).txt gives report(2).txt. Text after a "(" that is not a
    ''' counter is also dropped, e.g. a(b becomes a.
    ''' </summary>
    Public Shared Function MkUnique(sFile As String) As String
        If Not IO.File.Exists(sFile) Then Return sFile
        Dim sFolder As String = IO.Path.GetDirectoryName(sFile)
        Dim sName As String = IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = IO.Path.GetExtension(sFile)
        Dim iBraceLoc As Integer = sName.LastIndexOf("(")
        If iBraceLoc > 0 Then
            sName = sName.Substring(0, iBraceLoc)
        End If
        Dim i As Integer = 0
        Do While IO.File.Exists(sFile)
            i += 1
            sFile = sFolder & "\" & sName & "(" & i & ")" & sExt
        Loop
        Return sFile

    End Function


    Public Shared Function GetAppName() As String
        ' The name comes from the folder holding the module, not the executable file:
        ' C:\Apps\k-mobile2\run.exe gives k-mobile2, which the case-sensitive "k-" test turns into
        ' K-Mobile.
        Dim appName = System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName
        appName = IO.Path.GetDirectoryName(appName)
        appName = IO.Path.GetFileNameWithoutExtension(appName)
        If appName.StartsWith("k-") Then appName = "K-Mobile"
        Return appName

    End Function

    ''' <summary>
    ''' Returns the last copy in an unbroken run from (1): with a.txt, a(1).txt and a(2).txt it
    ''' returns a(2).txt, while a gap at (1) returns a.txt even if a(2).txt exists. A missing
    ''' original gives "".
    ''' </summary>
    Public Shared Function GetLastUnique(sFile As String) As String
        Dim sUnique As String = ""
        If Not IO.File.Exists(sFile) Then Return sUnique
        sUnique = sFile
        Dim sFolder As String = IO.Path.GetDirectoryName(sFile)
        Dim sName As String = IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = IO.Path.GetExtension(sFile)
        Dim iBraceLoc As Integer = sName.LastIndexOf("(")
        If iBraceLoc > 0 Then
            sName = sName.Substring(0, iBraceLoc)
        End If
        Dim i As Integer = 1
        Do While True
            Dim sTest As String = sFolder & "\" & sName & "(" & i & ")" & sExt
            If Not IO.File.Exists(sTest) Then Exit Do
            sUnique = sTest
            i += 1
        Loop
        Return sUnique

    End Function

    ''' <summary>
    ''' Does not check for existing files, so two calls in the same second give the same name. The
    ''' return type is Object because none is declared.
    ''' </summary>
    Public Shared Function MkTimeStampedUnique(sFile As String)
        Dim sFolder As String = IO.Path.GetDirectoryName(sFile)
        Dim sName As String = IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = IO.Path.GetExtension(sFile)
        Dim sNew As String = sFolder & "\" & sName & "(" & Now.ToString("ddMMMHHmmss") & ")" & sExt
        Return sNew

    End Function

    Public Shared Function GetJobStatus(sJob As String) As String
        ' Status comes from marker files beside the job file; a .FIN marker wins over .STS, and
        ' neither means New.
        If IO.File.Exists(IO.Path.ChangeExtension(sJob, ".FIN")) Then Return "Finished"
        If IO.File.Exists(IO.Path.ChangeExtension(sJob, ".STS")) Then Return "Ongoing"
        Return "New"

    End Function

    ''' <summary>
    ''' Each character's code, weighted 2 to 6 in a repeating cycle by position, is added to 1010,
    ''' and 1357 is then subtracted until the total is at most 9999. Example: empty user and company
    ''' leave "k-", giving 1010 + 107×2 + 45×3 = 1359, which returns 1359. A character above code
    ''' 255 makes Convert.ToByte throw, and that exception is not caught.
    ''' </summary>
    Public Shared Function GeneratePIN(sCompany As String, sUser As String) As String
        Dim j As Long = 1010
        Dim s As String = "K-" & sUser & sCompany
        s = s.ToLower
        Dim c As Char
        Dim i, cval As Integer
        For i = 0 To s.Length - 1
            cval = (i Mod 5) + 2
            c = CChar(s.Substring(i, 1))
            j = j + cval * Convert.ToByte(c)
        Next
        Do While j > 9999
            j = j - 1357
        Loop
        Return j.ToString("0000")

    End Function

    ''' <summary>
    ''' Success means the file is gone afterwards; a missing file counts as success, and delete
    ''' exceptions are replaced by the existence check.
    ''' </summary>
    Public Shared Function DeleteFile(sTarget As String) As Boolean
        If Not IO.File.Exists(sTarget) Then Return True
        Try
            IO.File.Delete(sTarget)
        Catch
        End Try
        If IO.File.Exists(sTarget) Then Return False
        Return True
    End Function

    Public Shared Function CopyFile(sSource As String, sTarget As String) As Boolean
        Try
            If Not IO.File.Exists(sSource) Then Return False
            ' The target is removed first, so a locked target that cannot be deleted stops the
            ' copy and returns False.
            If IO.File.Exists(sTarget) AndAlso Not DeleteFile(sTarget) Then Return False
            IO.File.Copy(sSource, sTarget, True)
            If Not IO.File.Exists(sTarget) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function RenameFile(sSource As String, sTarget As String) As Boolean
        Try
            If Not IO.File.Exists(sSource) Then Return False
            If IO.File.Exists(sTarget) AndAlso Not DeleteFile(sTarget) Then Return False

            ' File.Move cannot overwrite, so the check above must delete an existing target first.
            IO.File.Move(sSource, sTarget)
            If Not IO.File.Exists(sTarget) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A missing folder counts as success; every match is still attempted, and one failed deletion
    ''' makes the result False.
    ''' </summary>
    Public Shared Function DeleteFiles(sFolder As String, sWild As String) As Boolean
        Dim bOut As Boolean = True
        If Not IO.Directory.Exists(sFolder) Then Return True
        Dim f As String() = IO.Directory.GetFiles(sFolder, sWild)
        For Each sf As String In f
            If Not DeleteFile(sf) Then bOut = False
        Next
        Return bOut

    End Function


    Public Shared Function GenerateStartingFOID() As Long
        Dim dStartDate As Date = DateSerial(2014, 1, 1)
        ' Seconds since the same fixed date ToDate falls back to, in local time; VB rounds the
        ' Double to the nearest whole second when it is stored in the Long.
        Dim lOut As Long = Now.Subtract(dStartDate).TotalSeconds
        Return lOut

    End Function

    Public Shared Sub logtofile(sLine As String)
        Dim sFile As String = GetTempFolder() & "\K-Log.txt"
        ' Appends a timestamped line to K-Log.txt in the temp folder; a failed append is ignored.
        AppendToFile(sFile, StandardDate(Now, True) & " : " & sLine)
    End Sub

    ''' <summary>
    ''' Sum of every byte value in the file, e.g. bytes 1, 2 and 250 give 253, or -1 when the file
    ''' cannot be opened. The loop ends when ReadByte throws at end of stream, and any other read
    ''' exception also ends it early.
    ''' </summary>
    Public Shared Function GetFileCheckSum(sFile As String) As Long

        Try
            Dim b As Byte
            Dim br As New IO.BinaryReader(IO.File.Open(sFile, IO.FileMode.Open, IO.FileAccess.Read))

            GetFileCheckSum = 0
            Do
                Try
                    b = br.ReadByte
                    GetFileCheckSum = GetFileCheckSum + b
                Catch
                    Exit Do
                End Try

            Loop
            br.Close()

            Return GetFileCheckSum
        Catch ex As Exception
            Return -1
        End Try

    End Function

    Public Shared Function GetStringCheckSum(s As String) As Integer
        GetStringCheckSum = 0

        Try

            ' ASCII encoding turns each non-ASCII character into '?', so accented text checksums
            ' as though it held question marks.
            Dim b As Byte() = Text.Encoding.ASCII.GetBytes(s)

            For iLoop As Integer = 0 To b.Length - 1
                ' Each byte adds its value minus 20: "AB" gives 45 + 46 = 91.
                GetStringCheckSum += b(iLoop) - 20
            Next

        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Maps a fixed set of accented letters, fractions and a dash to plain ASCII; fractions gain a
    ''' leading space, so 2½ becomes 2 1/2. The return type is Object because none is declared.
    ''' </summary>
    Public Shared Function ReplaceExtendedChars(sText As String)
        Dim sOut As String = sText
        sOut = sOut.Replace("½", " 1/2")
        sOut = sOut.Replace("¼", " 1/4")
        sOut = sOut.Replace("¾", " 3/4")
        sOut = sOut.Replace("É", "E")
        sOut = sOut.Replace("é", "e")
        sOut = sOut.Replace("á", "a")
        sOut = sOut.Replace("ó", "o")
        sOut = sOut.Replace("–", "-")
        sOut = sOut.Replace("�", "$") 'seems to appear when euro symbol entered from Dialer !
        Return sOut
    End Function


    Public Shared Sub ShowError(sMsg As String)

        ' Uses ShortReadableDate as the name, so all errors from one day collect in one .Err file
        ' in the temp folder.
        Dim sErrFile As String = pelritoUtils.GetTempFolder & "\" & pelritoUtils.ShortReadableDate(Now) & ".Err"
        Dim sLine As String = "Error at " & StandardDate(Now, True) & Environment.NewLine
        sLine = sLine & sMsg & Environment.NewLine & "---------------------------------"
        AppendToFile(sErrFile, sLine)

        If isPC() Then
            ' The existence check is turned off because notepad is a bare name resolved by the
            ' system, not a path.
            pelritoUtils.StartNewApp("notepad", sErrFile, False, False, False)
        End If

    End Sub

    ' The key shared by EncryptJFL and DecryptJFL: the JFLENCRYPTIONKEY setting (16 characters),
    ' else the built-in key that the files already encrypted were written with.
    Private Shared Function GetJFLEncryptionKey() As String
        ' The setting is read on every call, so a changed key takes effect at once, including for
        ' files written with the old key.
        Dim sKey As String = GetConfigSetting("JFLENCRYPTIONKEY")
        If sKey = "" Then sKey = "ENCRYPTION_KEY16"
        Return sKey
    End Function

    ''' <summary>
    ''' Encrypts a job file in place and returns True on success. Only text starting with "{" is
    ''' accepted, so a file that does not begin that way is left alone and the method returns False.
    ''' </summary>
    Public Shared Function EncryptJFL(sFile As String) As Boolean

        Try


            Dim sContents As String = ReadCompleteFile(sFile)
            If Not sContents.StartsWith("{") Then
                Return False
            End If
            ' Key and IV come from the same ASCII bytes; Rijndael here needs 16 bytes for the IV,
            ' so a key setting of another length throws during setup and returns False before the
            ' file is opened for writing.
            Dim encryptKey() As Byte = Text.ASCIIEncoding.ASCII.GetBytes(GetJFLEncryptionKey())

            Dim algEncrypt As Security.Cryptography.SymmetricAlgorithm = New Security.Cryptography.RijndaelManaged
            algEncrypt.Key = encryptKey : algEncrypt.IV = encryptKey
            Dim transform As Security.Cryptography.ICryptoTransform = algEncrypt.CreateEncryptor
            ' The contents are already in memory, because FileMode.Create truncates the file as
            ' soon as this line runs.
            Dim outStream As IO.Stream = New IO.FileStream(sFile, IO.FileMode.Create)
            Dim encryptStream As Security.Cryptography.CryptoStream = New Security.Cryptography.CryptoStream(outStream, transform, Security.Cryptography.CryptoStreamMode.Write)

            Dim bufferWriter As IO.TextWriter = New IO.StreamWriter(encryptStream)
            bufferWriter.Write(sContents)
            ' Closing the writer closes the crypto stream, which writes the final padded block,
            ' and then the file stream.
            bufferWriter.Close()

        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Decrypts a job file in place. The plain text is accepted only if it starts with "{", so a
    ''' wrong key or a file that was never encrypted leaves the file unchanged and returns False.
    ''' </summary>
    Public Shared Function DecryptJFL(sFile As String) As Boolean

        Dim fileStream As IO.Stream = Nothing

        Try

            Dim encryptKey() As Byte = Text.ASCIIEncoding.ASCII.GetBytes(GetJFLEncryptionKey())
            Dim algCrypt As Security.Cryptography.SymmetricAlgorithm = New Security.Cryptography.RijndaelManaged
            algCrypt.Key = encryptKey : algCrypt.IV = encryptKey

            Dim transform As Security.Cryptography.ICryptoTransform = algCrypt.CreateDecryptor
            fileStream = New IO.FileStream(sFile, IO.FileMode.Open)
            Dim encryptStream As IO.Stream = New Security.Cryptography.CryptoStream(fileStream, transform, Security.Cryptography.CryptoStreamMode.Read)
            Dim decryptReader As IO.TextReader = New IO.StreamReader(encryptStream)
            Dim sOut = decryptReader.ReadToEnd

            ' All three streams are closed before WriteCompleteFile reopens the same path for
            ' writing.
            decryptReader.Close()
            encryptStream.Close()
            fileStream.Close()

            If Not sOut.StartsWith("{") Then
                Return False
            End If

            WriteCompleteFile(sFile, sOut)

        Catch ex As Exception
            ' The file stream is closed here so that a failed decryption does not leave the file
            ' open.
            If fileStream IsNot Nothing Then fileStream.Close()

            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Returns the platform's battery percentage as reported, or 0 when the native call returns
    ''' False.
    ''' </summary>
    Public Shared Function GetBatteryStrength() As Integer

        ' Declare a SYSTEM_POWER_STATUS object.
        Dim SysPowerStatus As New SYSTEM_POWER_STATUS
        Dim SysPowerStatusEX As New SYSTEM_POWER_STATUS_EX

        If isPC() Then

            If (GetSystemPowerStatus(SysPowerStatus)) Then
                Return SysPowerStatus.BatteryLifePercent
            End If
        Else

            If (GetSystemPowerStatusEx(SysPowerStatusEX, True)) Then
                Return SysPowerStatusEX.BatteryLifePercent
            End If
        End If

        Return 0

    End Function

    Public Shared Function FixTypeDesc(iFixType As Integer) As String
        ' Codes 1 to 4 and 101 each get a short label; every other value, 0 included, gives No
        ' Fix.
        Select Case iFixType
            Case 1
                Return "Atn"
            Case 2
                Return "Dif"
            Case 3
                Return "Flt"
            Case 4
                Return "Fix"
            Case 101
                Return "TS Fix"
            Case Else
                Return "No Fix"
        End Select

    End Function

    Public Shared Function sqlTextDelim(sText As String) As String

        ' Text with a single quote is wrapped in double quotes instead, e.g. it's becomes "it's";
        ' otherwise it is wrapped in single quotes.
        If sText.Contains("'") Then
            Return Chr(34) & sText & Chr(34)
        Else
            Return "'" & sText & "'"
        End If
    End Function

    Public Shared Sub CreateEmailMessage(sTo As String, sTitle As String, sBody As String)
        ' A message file holds three parts: the recipient line, the title line, then the body.
        ' Ticks make each name distinct per call, and the Cache folder is not created here.
        Dim sMsgFile As String = GetMyDaldarixFolder() & "\Cache\" & Now.Ticks.ToString & ".email"
        WriteCompleteFile(sMsgFile, sTo & Environment.NewLine & sTitle & Environment.NewLine & sBody)
    End Sub

    Public Shared Function isELTARELConsole() As Boolean
        ' True only when the ELTAREL setting is exactly "1".
        If pelritoUtils.GetConfigSetting("ELTAREL") = "1" Then Return True
        Return False
    End Function

    Public Shared Function isELTARELMobile() As Boolean
        ' Case-insensitive test on the name from GetAppName, which is the program's folder name.
        If GetAppName.ToLower.Contains("graf") Then Return True
        Return False
    End Function

    Public Shared Function mkJSONpair(sField As String, sValue As String) As String
        ' No escaping: mkJSONpair("User","bob") gives User:"bob", and a double quote inside the
        ' value ends it early for the readers.
        Return sField & ":" & Chr(34) & sValue & Chr(34)
    End Function

    Private Shared Function RandCharacter() As String
        Dim i As Integer
        SyncLock rand
            ' Next excludes its upper bound, so i runs 0 to 24 and the letters are A to Y.
            i = rand.Next(0, 25)
        End SyncLock
        Return Convert.ToChar(65 + i).ToString

    End Function

    ''' <summary>
    ''' Created once from four random letters and saved as DEVHASH, so it stays the same for as long
    ''' as K-Config.txt keeps it; 25^4 gives 390625 possible values.
    ''' </summary>
    Private Shared Function GetDeviceHash() As String
        Dim sHash As String = GetConfigSetting("DEVHASH")
        If sHash = "" Then
            sHash = RandCharacter() & RandCharacter() & RandCharacter() & RandCharacter()
            SetConfigSetting("DEVHASH", sHash)
        End If
        Return sHash

    End Function

    Public Shared Function mkFOID(sDeviceName As String, sPtNum As String)

        Dim sOut As String = sDeviceName

        ' Any USEDEVHASH value other than exactly "False", including an absent setting, adds the
        ' hash: Dev1 with point 17 gives Dev1-ABCD-17.
        If pelritoUtils.GetConfigSetting("USEDEVHASH") <> "False" Then
            sOut = sOut & "-" & GetDeviceHash()
        End If

        sOut = sOut & "-" & sPtNum

        ' USEGUID "True" replaces the whole ID with a new GUID, though a device hash may already
        ' have been generated and saved above.
        If pelritoUtils.GetConfigSetting("USEGUID") = "True" Then
            sOut = System.Guid.NewGuid.ToString
        End If

        Return sOut

    End Function

    Public Shared Function GetDataSourceExtentedSetting(sSource As String, sSetting As String) As String

        ' Each data source has its own settings file, K-<source>.TXT, in the desktop data folder;
        ' a missing file gives "".
        Dim sFileName As String = GetMyDaldarixDesktopDataFolder() & "\K-" & sSource & ".TXT"
        If Not IO.File.Exists(sFileName) Then Return ""
        Dim sValue As String = ReadCompleteFile(sFileName)
        sValue = sValue.Replace(Environment.NewLine, "")
        Dim sVal2 As String = ExtractJSONfield(sSetting, sValue)
        Return sVal2

    End Function

    ''' <summary>
    ''' Builds a job file's first line with placeholders and then substitutes them; the optional
    ''' list fields are added only when non-empty. The line ends with "}," so UpdateJSONField can
    ''' edit it and keep that ending.
    ''' </summary>
    Public Shared Function mkExtendedJobHeader(sJobName As String, sDesc As String, sUser As String, _
                                               Optional sFeatureList As String = "", Optional sAuditorList As String = "") As String
        Dim sHeader As String = "{Name:""!JOB"",JobDesc:""!DESC"",User:""!USER"",DateCreated:""!DATE"",TimeCreated:""!TIME"""
        If sFeatureList <> "" Then
            sHeader = sHeader & ",FeatureList:""!FEATURES"""
        End If
        If sAuditorList <> "" Then
            sHeader = sHeader & ",AuditorList:""!AUDITORLIST"""
        End If
        sHeader = sHeader & "},"

        sHeader = sHeader.Replace("!JOB", sJobName)
        sHeader = sHeader.Replace("!USER", sUser)
        sHeader = sHeader.Replace("!DESC", sDesc)
        sHeader = sHeader.Replace("!DATE", StandardDate(Now, False))
        sHeader = sHeader.Replace("!TIME", Now.ToString("HH:mm"))
        ' Commas in the lists become "+" so the field parsers, which split on commas, still read
        ' each list as one value, e.g. a,b is stored as a+b.
        sHeader = sHeader.Replace("!FEATURES", sFeatureList.Replace(",", "+"))
        sHeader = sHeader.Replace("!AUDITORLIST", sAuditorList.Replace(",", "+"))

        Return sHeader

    End Function


End Class
