' Resolves photo references for exports and reads per-class form definition files to build field
' schemas, geometry types and map styles. ReadJPGOptions, SetKMLJPGOptions or ForceHyperLinkExport
' must run first, because they set the shared target folder, source folder, copy flag and
' include-path flag that ExpandPathToJPG reads for every photo. ExtractClassList counts records
' per class in a file with one JSON record per line. LoadFormDefinition turns each field line of a
' class's form file into a FieldDefEntry. The shared styling methods keep the last class's form
' data in Static variables, so repeated calls for the same class do not reread the file.
Imports System.IO
Imports pelrito.pelritoUtils

Public Class ExportHelper

    ''' <summary>
    ''' Holds either a folder path or, when it starts with "http", a URL prefix; ExpandPathToJPG
    ''' uses it both as the returned prefix and as the copy destination.
    ''' </summary>
    Private _sJPGTargetFolder As String = ""
    Private _sJPGSourceFolder As String = ""
    Private _bCopyJPGs As Boolean = False
    Private _bIncludePath As Boolean = False
    Public Structure ClassSummaryType
        Dim sClass As String
        Dim iCount As Integer
        Dim iDelCount As Integer
    End Structure
    ''' <summary>
    ''' Returns the bare name unless include-path is set. With target C:\Out and name a.jpg it
    ''' returns C:\Out\a.jpg. For an http target every backslash, including any inside the name,
    ''' becomes a forward slash and nothing is copied. Otherwise, when copying is on, the file is
    ''' copied into the target folder and overwrites any existing copy; a missing source is skipped
    ''' silently. The copy always goes to the target folder, even when the bare name is returned.
    ''' </summary>
    Public Function ExpandPathToJPG(ByVal sJPGName As String) As String
        Dim sJPGDest As String

        sJPGDest = sJPGName
        If _bIncludePath Then
            sJPGDest = _sJPGTargetFolder & "\" & sJPGName
        End If
        If _sJPGTargetFolder.StartsWith("http") Then
            sJPGDest = sJPGDest.Replace("\", "/")
        Else
            If _bCopyJPGs Then
                Dim sSource As String = _sJPGSourceFolder & "\" & sJPGName
                If File.Exists(sSource) Then
                    File.Copy(sSource, _sJPGTargetFolder & "\" & sJPGName, True)
                End If
            End If
        End If
        Return sJPGDest
    End Function
    ''' <summary>
    ''' Points exports at the configured photo URL and forces full paths, leaving the copy flag as
    ''' it was; with no URL configured nothing changes.
    ''' </summary>
    Public Sub ForceHyperLinkExport()
        Dim sUrl As String = GetConfigSetting("PHOTOONLINEURL")
        If sUrl <> "" Then
            _sJPGTargetFolder = sUrl
            _bIncludePath = True
        End If
    End Sub
    ''' <summary>
    ''' LIBRARY or an empty setting references photos where they already are, or at the online URL
    ''' when FINDIMAGESONLINE is 1 and a URL exists. WITHJOB copies photos into the caller's folder.
    ''' SPECIFIC copies them to the configured folder or to PhotoStore under the data folder,
    ''' creating it first. Any other value leaves the copy flag and target from the previous call,
    ''' but the include-path flag is always reset from EXPORTPHOTOPATH.
    ''' </summary>
    Public Sub ReadJPGOptions(ByVal sTargetFolder As String)
        Dim sOnLine As String
        Dim bFindOnline As Boolean
        sOnLine = GetConfigSetting("EXPORTPHOTO")
        bFindOnline = False
        If GetConfigSetting("FINDIMAGESONLINE") = "1" Then
            bFindOnline = True
        End If

        _sJPGSourceFolder = GetMyDaldarixDesktopImageLibraryFolder()

        If sOnLine = "LIBRARY" Or sOnLine = "" Then
            _bCopyJPGs = False
            _sJPGTargetFolder = _sJPGSourceFolder
            If bFindOnline Then
                Dim sUrl As String = GetConfigSetting("PHOTOONLINEURL")
                If sUrl <> "" Then
                    _sJPGTargetFolder = sUrl
                End If
            End If
        ElseIf sOnLine = "WITHJOB" Then
            _bCopyJPGs = True
            _sJPGTargetFolder = sTargetFolder
        ElseIf sOnLine = "SPECIFIC" Then
            _bCopyJPGs = True
            _sJPGTargetFolder = GetConfigSetting("EXPORTPHOTOSPECIFIC")
            If _sJPGTargetFolder = "" Then
                _sJPGTargetFolder = GetMyDaldarixDesktopDataFolder() & "\PhotoStore"
            End If
            Directory.CreateDirectory(_sJPGTargetFolder)
        End If
        If GetConfigSetting("EXPORTPHOTOPATH") = "1" Then
            _bIncludePath = True
        Else
            _bIncludePath = False
        End If
    End Sub
    ''' <summary>
    ''' Copies photos into an images subfolder of the target and returns bare file names from
    ''' ExpandPathToJPG.
    ''' </summary>
    Public Sub SetKMLJPGOptions(ByVal sTargetFolder As String)
        _sJPGSourceFolder = GetMyDaldarixDesktopImageLibraryFolder()
        _bCopyJPGs = True
        _sJPGTargetFolder = sTargetFolder & "\images"
        Directory.CreateDirectory(_sJPGTargetFolder)
        _bIncludePath = False
    End Sub
    ''' <summary>
    ''' Counting is case-insensitive, and the first spelling seen is kept, so lines with _CLASS
    ''' values Tree, TREE and Pole give [Tree:2, Pole:1] in order of first appearance. Lines with no
    ''' _CLASS are skipped, and iDelCount is left at 0.
    ''' </summary>
    Public Function ExtractClassList(ByVal sJFL As String) As List(Of ClassSummaryType)
        Dim myList As New List(Of ClassSummaryType)

        Dim s As String
        Dim sClass As String
        Dim myEntry As New ClassSummaryType
        Dim bFound As Boolean
        Dim i As Integer
        Dim sReader As New System.IO.StreamReader(sJFL)

        While True
            s = sReader.ReadLine()
            If s Is Nothing Then Exit While
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", s)
            If sClass <> "" Then
                bFound = False
                For i = 0 To myList.Count - 1
                    ' ClassSummaryType is a structure, so myEntry is a copy and must be written
                    ' back into the list for the increment to persist.
                    myEntry = myList(i)
                    If myEntry.sClass.ToUpper = sClass.ToUpper Then
                        myEntry.iCount += 1
                        myList(i) = myEntry
                        bFound = True
                    End If
                Next
                If Not bFound Then
                    Dim myNewEntry As New ClassSummaryType
                    myNewEntry.sClass = sClass
                    myNewEntry.iCount = 1
                    myNewEntry.iDelCount = 0
                    myList.Add(myNewEntry)
                End If
            End If
        End While
        sReader.Close()
        Return myList
    End Function

    ''' <summary>
    ''' One output column; LoadFormDefinition produces the type codes C, N and D, and passes other
    ''' form types through unchanged.
    ''' </summary>
    Public Class FieldDefEntry
        Public sFieldName As String
        Public sFieldType As String
        Public iFieldLength As Integer
        Public iFieldDecs As Integer
        Sub New(ByVal sFieldName As String,
        ByVal sFieldType As String,
        ByVal iFieldLength As Integer,
        ByVal iFieldDecs As Integer)
            Me.sFieldName = sFieldName
            Me.sFieldType = sFieldType
            Me.iFieldLength = iFieldLength
            Me.iFieldDecs = iFieldDecs
        End Sub
    End Class
    ''' <summary>
    ''' Ignores the line and always returns 32.
    ''' </summary>
    Private Function EstimateFieldLength(ByVal sLine As String) As Integer
        Return 32
    End Function
    ''' <summary>
    ''' Reads only the first line of the class's form file, where FeatureType is expected; a missing
    ''' file gives an empty string.
    ''' </summary>
    Public Function GetFormGeomType(ByVal sClass As String) As String
        Dim sGeom As String
        Dim sFPath As String = GetFormFilePath(sClass)
        If Not File.Exists(sFPath) Then
            Return ""
        End If
        Dim myReader As New StreamReader(sFPath)
        Dim sFirstLine As String
        sFirstLine = myReader.ReadLine
        myReader.Close()
        sGeom = ExtractJSONfield("FeatureType", sFirstLine)
        Return sGeom
    End Function
    ''' <summary>
    ''' Clears the caller's list and always seeds it with _FOID (C, 48) and _EDITTED (C, 20), so a
    ''' class with no form file still yields those two columns.
    ''' </summary>
    Public Sub LoadFormDefinition(ByVal sClass As String, ByVal myATP As List(Of FieldDefEntry))
        Dim sFPath As String = GetFormFilePath(sClass)

        Dim bImportDatesAsDates As Boolean = False
        myATP.Clear()
        myATP.Add(New FieldDefEntry("_FOID", "C", 48, 0))
        myATP.Add(New FieldDefEntry("_EDITTED", "C", 20, 0))
        If GetConfigSetting("SHPTIMESASDATES") = "1" Then
            bImportDatesAsDates = True
        End If

        If File.Exists(sFPath) Then 'if no def file then dont add any fields
            Dim sField As String = ""
            Dim sFieldType As String
            Dim iFieldLength As Integer
            Dim iFieldDec As Integer = 0
            Dim sReader As New System.IO.StreamReader(sFPath)
            Dim sLine As String = ""
            While True
                sLine = sReader.ReadLine
                If sLine Is Nothing Then Exit While
                sField = ExtractJSONfield("FieldName", sLine)
                If sField <> "" Then
                    sFieldType = ExtractJSONfield("FieldType", sLine)
                    iFieldLength = ToInt(ExtractJSONfield("FieldLength", sLine))
                    iFieldDec = 0
                    ' Photo and Sketch fields hold a file reference, stored as 99-character text.
                    If sFieldType = "Photo" Or sFieldType = "Sketch" Then
                        sFieldType = "C"
                        iFieldLength = 99

                    ElseIf sFieldType = "Numeric" Then
                        sFieldType = "N"
                        iFieldDec = ToInt(ExtractJSONfield("FieldDecimals", sLine))
                    ElseIf sFieldType = "Date/Time" Then
                        sFieldType = "C"
                        iFieldLength = 20
                        If ExtractJSONfield("Default", sLine) = "!DE" Or ExtractJSONfield("Default", sLine) = "!D" Or bImportDatesAsDates Then
                            sFieldType = "D"
                            iFieldLength = 10
                        End If
                    End If
                    ' A zero length, including one on a Numeric field, falls back to 32 from
                    ' EstimateFieldLength.
                    If iFieldLength = 0 Then
                        iFieldLength = EstimateFieldLength(sLine)
                    End If
                    myATP.Add(New FieldDefEntry(sField, sFieldType, iFieldLength, iFieldDec))
                End If
            End While
            sReader.Close()
        End If
    End Sub
    ''' <summary>
    ''' Builds a header record with unquoted keys and a trailing comma, ready for records to follow.
    ''' The values are inserted as given, with the time in 24-hour HH:mm form.
    ''' </summary>
    Public Shared Function mkJobHeader(ByVal sJobName As String, ByVal sUser As String) As String
        Dim sInitJobTemplate As String _
        = "{Name:""!JOB"",User:""!USER"",DateCreated:""!DATE"",TimeCreated:""!TIME""},"
        sInitJobTemplate = sInitJobTemplate.Replace("!JOB", sJobName)
        sInitJobTemplate = sInitJobTemplate.Replace("!USER", sUser)
        sInitJobTemplate = sInitJobTemplate.Replace("!DATE", StandardDate(DateTime.Now, False))
        sInitJobTemplate = sInitJobTemplate.Replace("!TIME", DateTime.Now.ToString("HH:mm"))
        Return sInitJobTemplate
    End Function
    ''' <summary>
    ''' Uses EXPORTSPECIFIEDFOLDER or Exports under the data folder; CreateDirectory does nothing
    ''' when the folder already exists.
    ''' </summary>
    Public Shared Function GetExportFolder() As String
        Dim sExportFolder As String = GetConfigSetting("EXPORTSPECIFIEDFOLDER")
        If sExportFolder = "" Then
            sExportFolder = GetMyDaldarixDesktopDataFolder() & "\Exports"
        End If
        Directory.CreateDirectory(sExportFolder)
        Return sExportFolder
    End Function
    ''' <summary>
    ''' Returns FeatureStyling, or Blue,3 when it is absent, with MapAnno appended when it is
    ''' positive. For example, Red,2 with MapAnno 5 gives Red,2,5. A missing form file returns
    ''' Blue,3 at once and leaves sStyledOnAttribute untouched; otherwise it is filled only when the
    ''' caller passes a value other than the default NA.
    ''' </summary>
    Public Shared Function FindAppropiateStyle(ByVal sClass As String, Optional ByRef sStyledOnAttribute As String = "NA") As String
        Static sLastColorByAttributedDef As String = ""
        Static sLastClass As String = ""
        Dim sJSON As String
        Dim sColorByAttributedDef As String

        If sLastClass <> sClass Then
            Dim sFormPath As String = GetFormFilePath(sClass)
            If Not File.Exists(sFormPath) Then
                sLastColorByAttributedDef = ""
                sLastClass = sClass
                Return "Blue,3"
            End If
            sLastColorByAttributedDef = ReadCompleteFile(sFormPath)
            sLastClass = sClass
        End If
        sJSON = ExtractJSONfield("FeatureStyling", sLastColorByAttributedDef)
        If sJSON = "" Then
            sJSON = "Blue,3"
        End If
        sColorByAttributedDef = ExtractJSONfield("MapAnno", sLastColorByAttributedDef)
        If ToInt(sColorByAttributedDef) > 0 Then
            sJSON = sJSON & "," & sColorByAttributedDef
        End If
        If sStyledOnAttribute <> "NA" Then
            sStyledOnAttribute = ExtractJSONfield("StyleOnAttribute", sLastColorByAttributedDef)
        End If
        Return sJSON
    End Function
    ''' <summary>
    ''' Looks up list items of the form value[color]. For Oak[Green], j is 3, the value is Oak, and
    ''' Substring(4, 9-3-2) gives Green. The match ignores case and takes the text between the first
    ''' bracket and the last character. Items with nothing before the bracket are skipped.
    ''' </summary>
    Private Shared Function FindNewColor(ByVal sColorByAttributedDef As String, ByVal sValue As String) As String
        Dim sListEntries = ExtractJSONfield("ListEntries", sColorByAttributedDef)
        Dim j As Integer
        If sListEntries = "" Then
            Return ""
        End If
        Dim sListItems() As String = sListEntries.Split(","c)
        Dim sListItem As String
        Dim sValue1 As String
        For Each sListItem In sListItems
            j = sListItem.IndexOf("[")
            If j > 0 Then
                sValue1 = sListItem.Substring(0, j).Trim
                If sValue1.ToUpper = sValue.ToUpper Then
                    Return sListItem.Substring(j + 1, sListItem.Length - j - 2)
                End If
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Keeps the form line whose FieldName equals the styled attribute, cached by class only. It
    ''' then swaps the color before the first comma of the record's _STYLE: with _STYLE Blue,3 and a
    ''' mapped color of Green, the result is Green,3. When the form file, the mapped color or the
    ''' comma is missing, the record is left unchanged.
    ''' </summary>
    Public Shared Sub RestyleOnAttribute(ByRef sFullJSON As String, ByVal sStyledAttribute As String, ByVal sClass As String)
        Static sColorAttributeDef As String = ""
        Static sLastClass As String = ""
        Dim sNewColor As String
        Dim i As Integer
        Dim sExistingStyle As String
        Dim sNewStyle As String
        Dim sStyledOnValue As String

        If sLastClass <> sClass Then
            sColorAttributeDef = ""
            sLastClass = sClass
            Dim sFormPath As String = GetFormFilePath(sClass)
            If Not File.Exists(sFormPath) Then
                Exit Sub
            End If
            Dim myAllLines As List(Of String) = ReadAllLines(sFormPath)
            For Each sLine As String In myAllLines
                If ExtractJSONfield("FieldName", sLine) = sStyledAttribute Then
                    sColorAttributeDef = sLine
                End If
            Next
        End If
        sStyledOnValue = ExtractJSONfield(sStyledAttribute, sFullJSON)
        sNewColor = FindNewColor(sColorAttributeDef, sStyledOnValue)
        If sNewColor = "" Then
            Exit Sub
        End If
        sExistingStyle = ExtractJSONfield("_STYLE", sFullJSON)
        If sExistingStyle = "" Then
            sExistingStyle = "Blue,3"
        End If
        i = sExistingStyle.IndexOf(",")
        If i < 0 Then
            Exit Sub
        End If
        sNewStyle = sNewColor & sExistingStyle.Substring(i)
        sFullJSON = ReplaceJSONfield("_STYLE", sNewStyle, sFullJSON)
    End Sub
    ''' <summary>
    ''' Key unquoted, value quoted as given: mkJSONpair("A", "b") gives A:"b".
    ''' </summary>
    Public Shared Function mkJSONpair(ByVal sField As String, ByVal sValue As String) As String
        Return sField & ":" & """" & sValue & """"
    End Function
End Class
