Imports Spire.Xls
Imports Spire.Xls.Core

''' <summary>
''' Writes JFL records (one JSON object per line) into an XLSX, either into a template's sheets or
''' into a header-only workbook built from the data.
''' </summary>
Public Class clsJFLtoIceXLSX
    Public Event eRequestMap(ByVal sGEOM As String, ByVal iScale As Integer, ByVal sJPG As String)
    Private _myExportHelper As New ExportHelper
    ''' <summary>
    ''' Nothing in this class changes this flag, so the BRIRERA conversion rules in
    ''' ConvertSingleLineJSONtoSingleCell always run.
    ''' </summary>
    Private _bISESB As Boolean = True
    ''' <summary>
    ''' Block key to Patrol MO, filled on the first lookup.
    ''' </summary>
    Private _dicBlockList As New Dictionary(Of String, String)

    ''' <summary>
    ''' The column list comes from the first record of a class only; a POINT geometry there gives X,
    ''' Y, Z columns for the whole sheet.
    ''' </summary>
    Private Function OutputCSVheaderFromJSON(ByVal sJSON As String, ByVal sFirstGEOM As String)
        'takes a class structure (json) as a template, and outputs the json fieldnames as a list
        '...but with special treatment for the _GEOM col - if a POINT geom, then its serparated into x,y,z
        Dim cols As List(Of String) = kmtutils.ExtractJSONFieldNames(sJSON)
        Dim csvCols As New List(Of String)
        For Each sCol As String In cols
            If sCol = "_CLASS" Then
                'dont put it in
            ElseIf sCol = "_GEOM" Then
                'column header must be X,Y,Z or Start Point X etc, based on geom type...
                If sFirstGEOM.StartsWith("POINT") Then
                    csvCols.Add("X")
                    csvCols.Add("Y")
                    csvCols.Add("Z")
                Else
                    csvCols.Add(sCol)
                End If
            Else
                csvCols.Add(sCol)
            End If
        Next
        Return csvCols
    End Function
    Private Function LookupPatrolMO(ByVal sBlockID As String)
        ' The cache is only built while empty, so a list file with no usable rows is reread on
        ' every call.
        If _dicBlockList.Count = 0 Then
            'build the list 1st time round
            Dim listFile As String = "C:\k-matic\Docs\WebData\BRIRERA\OCR Valtavia template.csv"
            Dim lines() As String = System.IO.File.ReadAllLines(listFile)
            For Each sLine As String In lines
                Dim BlockID1 As String = kmtutils.getCSVField(0, sLine, ",")
                Dim BlockID2 As String = kmtutils.getCSVField(3, sLine, ",")
                ' Rows missing either block id are skipped.
                If BlockID1 = "" Or BlockID2 = "" Then Continue For
                ' The key joins fields 0 and 3 with one space, so the BlockID in the JSON must
                ' have exactly that form.
                Dim sKey As String = BlockID1 & " " & BlockID2
                Dim sPatrolMO As String = kmtutils.getCSVField(4, sLine, ",")
                ' Dictionary.Add throws on a duplicate key and the error is swallowed, so the
                ' first row for a key wins.
                Try
                    _dicBlockList.Add(sKey, sPatrolMO)
                Catch
                End Try
            Next
        End If
        Dim sPatrol As String = ""
        ' An unknown block gives an empty string.
        If _dicBlockList.TryGetValue(sBlockID, sPatrol) Then Return sPatrol
        Return ""
    End Function
    Private Function GetValidCrossingOptions(ByVal sSelectedList As String, ByVal bValid As Boolean) As String
        'for BRIRERA 
        '...takes a comma seperated list as input
        '... the input fieldlist will contain a mix of 'valid' crossing types and 'other' crossing types
        '... compare the input list against a saved list of valid options
        '...if bvalid specified, then return a fieldlist of valid options
        '... if not, then return a field list of others
        'format of list = "Through/Over +Field+ Forestry"
        'could split the list by '+' and process each field in turn... and could also check ';' separated list in each field
        'the above format is 'crossing'
        '... 'crossing terrain' = .... ;Field;.... i.e. 4th array item should be split by ';'...
        Dim sValidList As String = ",Field,Garden,Footpath,Road,Through/Over  Forestry,Building,River,Canal,Waterway,Rail,Mountainous Terrain,"
        ' Entries are matched exactly and case-sensitively with no trimming. For example
        ' "Field+Forestry+Road" gives valid "Field+Road" and other "Forestry", because only
        ' "Through/Over  Forestry" is listed.
        Dim myChecklist() As String = sSelectedList.Split("+")
        Dim sFoundValid As String = ""
        Dim sFoundOther As String = ""
        For Each sField As String In myChecklist
            'is the field valid?
            If sValidList.Contains("," & sField & ",") Then
                sFoundValid = sFoundValid & sField & "+"
            Else
                sFoundOther = sFoundOther & sField & "+"
            End If
        Next
        ' Removes the trailing '+' left by the loop. Empty input splits to one empty entry, which
        ' ends up as "NA" either way.
        sFoundValid = sFoundValid.Trim("+")
        sFoundOther = sFoundOther.Trim("+")
        If sFoundValid = "" Then sFoundValid = "NA"
        If sFoundOther = "" Then sFoundOther = "NA"
        If bValid Then Return sFoundValid
        Return sFoundOther
    End Function
    Private Function ConvertSingleLineJSONtoSingleCell(ByVal sJSONLine, ByVal sField) As String
        ConvertSingleLineJSONtoSingleCell = ""
        ' X, Y and Z are the split-out point columns made by OutputCSVheaderFromJSON, so they are
        ' read from _GEOM, not from fields of those names.
        If sField = "X" Or sField = "Y" Or sField = "Z" Then
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sJSONLine)
            Dim myPt As New pelritoMaths.dPT3d(sGEOM)
            If sField = "X" Then Return myPt.X.ToString("0.000")
            If sField = "Y" Then Return myPt.Y.ToString("0.000")
            If sField = "Z" Then Return myPt.Z.ToString("0.000")
        ElseIf sField = "Patrol Mo" Then
            'get the  block id, call the function to convert that to an MO using an array...
            'int eh 1st instnace, get the preloaded list into an array... in future, just search the source CSV list
            Dim sBlockID As String = pelritoUtils.ExtractJSONfield("BlockID", sJSONLine)
            Return LookupPatrolMO(sBlockID)

        Else
            ' By default the heading names the JSON field to copy; the rules below then adjust a
            ' few headings.
            ConvertSingleLineJSONtoSingleCell = pelritoUtils.ExtractJSONfield(sField, sJSONLine)
            'JSON not a simple select field copy operation... 
            'add in some BRIRERA conversion rules here:
            If _bISESB Then
                ' An empty UniqueQRCode falls back to UniqueQRCodeNumber.
                If sField = "UniqueQRCode" And ConvertSingleLineJSONtoSingleCell = "" Then
                    ConvertSingleLineJSONtoSingleCell = pelritoUtils.ExtractJSONfield("UniqueQRCodeNumber", sJSONLine)
                End If
                ' This fallback must run before the filter below, so a value taken from "Crossing"
                ' is filtered too.
                If sField = "CrossingTerrain" And ConvertSingleLineJSONtoSingleCell = "" Then
                    'try the join 2 it as it might be the other way round...
                    ConvertSingleLineJSONtoSingleCell = pelritoUtils.ExtractJSONfield("Crossing", sJSONLine)
                End If
                ' Only the valid crossing options are kept, or "NA" if there are none.
                If sField = "CrossingTerrain" Then
                    'complicated one...the massaging is done AFTER the paste
                    'work out if the crossing field is valid... if valid, leave blank, 2 fields will be merged later
                    ConvertSingleLineJSONtoSingleCell = GetValidCrossingOptions(ConvertSingleLineJSONtoSingleCell, True)
                End If
                If sField = "OtherCrossing" Then
                    ' An OtherCrossing already set to anything except "" or "NA" is kept as is.
                    If ConvertSingleLineJSONtoSingleCell = "" Or ConvertSingleLineJSONtoSingleCell = "NA" Then
                        'if blank, then find the crossings described as 'other'
                        ConvertSingleLineJSONtoSingleCell = pelritoUtils.ExtractJSONfield("CrossingTerrain", sJSONLine)
                        If ConvertSingleLineJSONtoSingleCell = "" Then ConvertSingleLineJSONtoSingleCell = pelritoUtils.ExtractJSONfield("Crossing", sJSONLine)
                        ' False returns the entries not in the valid list.
                        ConvertSingleLineJSONtoSingleCell = GetValidCrossingOptions(ConvertSingleLineJSONtoSingleCell, False)
                    End If

                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' One cell per heading, in heading order.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoCells(ByVal sJSONLine As String, ByVal sCSVHeaders As List(Of String)) As List(Of String)
        Dim convertedLine As New List(Of String)
        For Each sHeading In sCSVHeaders
            'now for each heading, extract the json value associated with that heading, 
            'and convert to a string
            Dim sThisCell As String = ConvertSingleLineJSONtoSingleCell(sJSONLine, sHeading)
            convertedLine.Add(sThisCell)
        Next
        Return convertedLine
    End Function

    Private Function CheckForWellDefinedTemplate(ByVal sClass As String, ByRef sCSVHeaderLine As String, ByRef sCSVDefined As String) As Boolean
        Dim sTemplateFile As String = pelritoUtils.GetMyDaldarixFormsFolder & "\Templates\" & sClass & ".CSV"
        If System.IO.File.Exists(sTemplateFile) = False Then Return False
        Dim mylist As List(Of String) = pelritoUtils.ReadAllLines(sTemplateFile)
        If mylist.Count > 0 Then sCSVHeaderLine = mylist(0)
        If mylist.Count > 1 Then sCSVDefined = mylist(1) Else sCSVDefined = sCSVHeaderLine
        Return True
    End Function

    ''' <summary>
    ''' Builds one sheet per class, with a bold header row taken from the first record of that
    ''' class.
    ''' </summary>
    Private Function ConvertJFLtoSimpleXLStemplate(ByVal sJFL As String, ByVal sXLS As String) As Integer
        'Using work file - get list of classes
        Dim myClassCounts As List(Of ExportHelper.ClassSummaryType)
        Dim myWorkBook As New Spire.Xls.Workbook
        Console.WriteLine("Starting Template creation")
        myClassCounts = _myExportHelper.ExtractClassList(sJFL)
        '' Add a sheet for each class
        myWorkBook.Worksheets.Clear()
        Dim JSONfile As New System.IO.StreamReader(sJFL)
        Dim sLine As String
        For Each classSummary In myClassCounts
            ' The sheet is named exactly as the class, because ConvertJFLtoXLS finds sheets by
            ' exact name.
            Dim mySheet As Spire.Xls.Worksheet = myWorkBook.Worksheets.Add(classSummary.sClass)
            Dim linenum As Integer = 2
            Dim bFoundFirstline As Boolean = False
            JSONfile.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            JSONfile.DiscardBufferedData()
            Dim csvCols As List(Of String)
            csvCols = New List(Of String)
            Dim iCol As Integer = 1
            While True
                sLine = JSONfile.ReadLine
                If sLine Is Nothing Then Exit While
                'get the class, look for the header bit
                Dim sClass As String = kmtutils.ExtractJSONfield("_CLASS", sLine)
                Dim sGEOM As String = kmtutils.ExtractJSONfield("_GEOM", sLine)
                ' Scanning stops at the first other-class line after this class's first line, so
                ' it relies on records being grouped by class.
                If sClass = classSummary.sClass Then
                    'this is the sheet we are doing
                    If bFoundFirstline = False Then
                        csvCols = OutputCSVheaderFromJSON(sLine, sGEOM)
                        For Each s In csvCols
                            mySheet.Range(1, iCol).Text = s
                            mySheet.Range(1, iCol).Style.Font.IsBold = True
                            iCol += 1
                        Next
                        bFoundFirstline = True
                    End If
                Else
                    'different class - could be a new class if the sheet had finished....
                    'onlt add the header once per class, and only for the 1st class
                    If bFoundFirstline Then
                        'this class must have already been done, so the class sheets are not interleaved, so break out the current class
                        Exit While
                    End If
                End If
            End While
            'do some formatting
            iCol = 1
            For Each s In csvCols
                mySheet.AutoFitColumn(iCol)
                iCol += 1
            Next
        Next
        Console.WriteLine(myWorkBook.Worksheets.Count & " Worksheets created")
        JSONfile.Close()
        ' The old output is deleted first so the save writes a new file.
        pelritoUtils.DeleteFile(sXLS)
        myWorkBook.SaveToFile(sXLS)
    End Function

    ''' <summary>
    ''' iCurrentRow starts at 2 because row 1 holds the headings.
    ''' </summary>
    Public Class clsSheetProgress
        'this holds the mapping of class name vs sheetNumber and next avail row
        'if not yet created, then the sheet for the defined class is not yet created
        Public sClass As String
        Public iSheetNum As Integer
        Public iCurrentRow As Integer
        Public Sub New(ByVal sNewClass As String, ByVal iNewSheetNum As Integer)
            sClass = sNewClass
            iSheetNum = iNewSheetNum
            iCurrentRow = 2
        End Sub
    End Class
    ''' <summary>
    ''' Each class is looked up once. A class with no sheet is cached with iSheetNum -1, so its
    ''' later records skip the search.
    ''' </summary>
    Private Function FindClassSheet(ByVal clsSheets As List(Of clsSheetProgress), ByVal sClass As String, ByVal workbook As Spire.Xls.Workbook) As clsSheetProgress
        For Each clsSheet In clsSheets
            If clsSheet.sClass = sClass Then Return clsSheet
        Next
        Dim iSheetNum As Integer = -1
        ' The first sheet whose name equals the class, compared case-sensitively.
        For i As Integer = 0 To workbook.Worksheets.Count - 1
            Dim sheet As Spire.Xls.Worksheet = workbook.Worksheets(i)
            If sheet.Name = sClass Then
                iSheetNum = i
                Exit For
            End If
        Next
        Dim newSheetProgress As New clsSheetProgress(sClass, iSheetNum)
        clsSheets.Add(newSheetProgress)
        Return clsSheets(clsSheets.Count - 1)
    End Function
    ''' <summary>
    ''' Rereads the lookup file on every call. Every tab-separated line whose field 0 equals the A
    ''' code is returned, so one A code can count against several CUs.
    ''' </summary>
    Private Function FindCUrequirements(ByVal sACode As String, ByVal sCULookup As String) As List(Of String)
        'open up the CU Lookup file to find mapping from A Code list to the CU list
        Dim cuList() As String = System.IO.File.ReadAllLines(sCULookup)
        FindCUrequirements = New List(Of String)
        For Each sLine As String In cuList
            Dim sACodeCandidate As String = pelritoUtils.getCSVField(0, sLine, vbTab)
            If sACodeCandidate = sACode Then
                FindCUrequirements.Add(sLine)
            End If

        Next
    End Function

    ''' <summary>
    ''' Only rows 2 to 999 are scanned, and the first empty cell in column A ends the table.
    ''' </summary>
    Private Function FindCURow(ByVal sheet As Spire.Xls.Worksheet, ByVal sCUcode As String, ByVal sCUdesc As String) As Integer
        'Looks up the CU code in the supplied sheet - if found, returns the row id
        ' if not found, creates a new row with the specfied CU and returns the row id...
        Dim iRow As Integer
        For iRow = 2 To 999
            Dim sCandidate As String = sheet.Range(iRow, 1).Text
            If sCandidate Is Nothing Then Exit For 'no more rows...
            If sCandidate = "" Then Exit For
            If sCandidate = sCUcode Then Return iRow
        Next
        'not found, so add the CU on this row
        sheet.Range(iRow, 1).Text = sCUcode
        sheet.Range(iRow, 2).Text = sCUdesc
        ' The count starts at "0" because the caller increments it right away, so a first
        ' occurrence shows 1.
        sheet.Range(iRow, 3).Text = "0"
        Return iRow
    End Function
    Private Sub AddBRIRERASummaryCUTable(ByVal sJFL As String, ByVal sheet As Spire.Xls.Worksheet, ByVal sCULookup As String)
        'for the given jfl file, produce an A/B summary table in the supplied empy html
        'A code in json. CU code is read from lookup list
        'starting from the worksheet passed in.
        If sheet Is Nothing Then Return
        Dim jfllist() As String = System.IO.File.ReadAllLines(sJFL)
        For Each sLine As String In jfllist
            'for each line, get the acode, and match that against known acodes
            Dim sACode As String = pelritoUtils.ExtractJSONfield("Acode Value", sLine)
            If sACode = "" Then Continue For
            Dim CUneeded As List(Of String) = FindCUrequirements(sACode, sCULookup)
            Dim CUcode, CUdesc, ACode1, ACode2 As String
            For Each CUline In CUneeded
                'find the CU in the main sheet
                'put the description in the correct Acode location
                'Using JobCardModHeaders, the format is (all fields seperated by tab):
                '"Primary Acode" "Primary Acode Desc" "Primary CU" "Primary CU Desc"  "Secondary Acode" "Secondary Acodce Desc" "Secondary CU" "Secondardary CU"
                '... so if "ACTIVITYCODE",...,"JobCardMod...", then the array is 
                '0:primary acode, 1: primary Acde desc,
                ' 2: primary CU, 3 primary cu desc,
                ' 4 secondary acode, etc
                'the list also can contain undefined secondaries, so the list is not always 8 long, often its 4
                'the format of the A/B Summary table - columns are: CU code, Desc, No of Faults
                '... so a simple append of te CU template array shoul do the 1/2 job.
                'if the secondary is blank, then dont check it...
                CUcode = pelritoUtils.getCSVField(3, CUline, vbTab)
                CUdesc = pelritoUtils.getCSVField(5, CUline, vbTab)
                ACode2 = pelritoUtils.getCSVField(2, CUline, vbTab)
                ACode1 = pelritoUtils.getCSVField(4, CUline, vbTab)
                ' The CU code is field 3 and the description field 5 of the lookup line.
                Dim iRowid As Integer = FindCURow(sheet, CUcode, CUdesc)
                If iRowid > -1 Then
                    'increment the pop total
                    Dim iCount As Integer = kmtutils.ToInt(sheet.Range(iRowid, 3).Text)
                    iCount += 1
                    sheet.Range(iRowid, 3).Text = iCount.ToString
                End If
            Next

        Next

    End Sub
    ''' <summary>
    ''' Uses master.xlsx from the forms templates folder, or a named template in that folder
    ''' (without extension). If the template is missing, a header-only workbook is built from the
    ''' data.
    ''' </summary>
    Public Function ConvertJFLtoXLS(ByVal sJFL As String, ByVal sXLS As String, Optional ByVal sOptionalTemplateName As String = "") As Integer
        Dim sTemplateFile As String = pelritoUtils.GetFormFilePath("\templates\master")
        sTemplateFile = System.IO.Path.ChangeExtension(sTemplateFile, ".xlsx")
        If sOptionalTemplateName <> "" Then sTemplateFile = System.IO.Path.GetDirectoryName(sTemplateFile) & "\" & sOptionalTemplateName & ".xlsx"
        If System.IO.File.Exists(sTemplateFile) Then
            pelritoUtils.CopyFile(sTemplateFile, sXLS)
        Else
            'well defined template does not exist, so build a simple template file to work from
            ConvertJFLtoSimpleXLStemplate(sJFL, sXLS)
        End If

        Dim myWorkBook As New Spire.Xls.Workbook 'create empty book
        ' The copied file is loaded, so the template itself is never written.
        myWorkBook.LoadFromFile(sXLS)
        'main process
        Dim JSONfile As New System.IO.StreamReader(sJFL)

        Dim iPointTotal As Integer = 0
        Dim clsSheets As New List(Of clsSheetProgress)
        Dim iWritten As Integer = 0
        Dim iRecord As Integer = 0
        ' Prefix for photo links. An empty value turns hyperlinks off. It is joined directly to
        ' the file name, so it must end with a separator.
        Dim sPath As String = pelritoUtils.GetConfigSetting("XLSHYPERLINKPATH")
        While True
            Dim sLine As String = JSONfile.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sClass As String = kmtutils.ExtractJSONfield("_CLASS", sLine)
            Dim sGeom As String = kmtutils.ExtractJSONfield("_GEOM", sLine)
            ' Records whose class has no sheet are read but write nothing.
            Dim classSheetProgress As clsSheetProgress = FindClassSheet(clsSheets, sClass, myWorkBook)
            If classSheetProgress.iSheetNum > -1 Then
                Dim iCol As Integer = 1
                Dim mySheet As Spire.Xls.Worksheet = myWorkBook.Worksheets(classSheetProgress.iSheetNum)
                ' Row 1 headings choose the field for each column, including the special X, Y, Z
                ' and "Patrol Mo".
                For Each sheetCol In mySheet.Columns
                    Dim sHeading As String = mySheet.Range(1, iCol).Text
                    Dim sValue As String = ConvertSingleLineJSONtoSingleCell(sLine, sHeading)
                    mySheet.Range(classSheetProgress.iCurrentRow, iCol).Text = sValue
                    'if jpg, make it a hyperlink
                    If sPath <> "" Then
                        ' Case-insensitive match on the .jpg extension.
                        If sValue.ToUpper.EndsWith(".JPG") Then
                            Dim myHyperlink As Spire.Xls.HyperLink = mySheet.HyperLinks.Add(mySheet.Range(classSheetProgress.iCurrentRow, iCol))
                            myHyperlink.TextToDisplay = sValue
                            myHyperlink.Type = HyperLinkType.Url
                            myHyperlink.Address = sPath & sValue
                        End If
                    End If
                    iCol += 1
                Next
                classSheetProgress.iCurrentRow += 1
            End If
            ' Beeps about once per 1001 records as a progress signal.
            If iWritten > 1000 Then
                'Beep? or set caption
                Beep()
                iWritten = 0
            End If
            iWritten += 1
            iRecord += 1
        End While
        JSONfile.Close()
        'once JSON work is finished, extra work for BRIRERA
        If sXLS.Contains("LVU Summary") Then
            'create A?B code summary table in sheet 2 of new file
            Dim sCUlookup As String = System.IO.Path.GetDirectoryName(sTemplateFile) & "\CU Lookup.txt"
            ' The index is zero-based, so this is the second sheet.
            AddBRIRERASummaryCUTable(sJFL, myWorkBook.Worksheets(1), sCUlookup)
        End If
        myWorkBook.SaveToFile(sXLS)
    End Function

    ''' <summary>
    ''' A template cell "{Class!Field}" maps to a class and field. For example "{Pole!Height}" gives
    ''' sClass "Pole" and sField "Height".
    ''' </summary>
    Public Class clsSpecialCell
        Public sClass As String
        Public sField As String
        Public iSheet As Integer
        Public iRow As Integer
        Public iCol As Integer
        Public Sub New(ByVal sNewClassField As String, ByVal iNewSheet As Integer, ByVal iNewRow As Integer, ByVal iNewCol As Integer)
            ' All braces are removed, not just the outer pair.
            sNewClassField = sNewClassField.Replace("{", "").Replace("}", "")
            sClass = pelritoUtils.getCSVField(0, sNewClassField, "!")
            sField = pelritoUtils.getCSVField(1, sNewClassField, "!")
            iSheet = iNewSheet : iRow = iNewRow : iCol = iNewCol
        End Sub
    End Class
    Private Sub FindSpecialCells(ByVal mySheet As Spire.Xls.Worksheet, ByVal specialCells As List(Of clsSpecialCell))
        Dim iRow As Integer
        Dim iCol As Integer
        Dim sText As String
        ' Rows 1 to 51 are scanned, because the exit test comes after row 51 is done.
        For iRow = 1 To mySheet.Rows.Count
            For iCol = 1 To mySheet.Columns.Count
                sText = mySheet.Range(iRow, iCol).Text
                If sText Is Nothing Then Continue For
                If sText.StartsWith("{") And sText.EndsWith("}") Then
                    specialCells.Add(New clsSpecialCell(sText, mySheet.Index, iRow, iCol))
                End If
            Next
            If iRow > 50 Then Exit For
        Next
    End Sub
    Private Function InsertDataIntoSheet(ByVal myBook As Spire.Xls.Workbook, ByVal specialCells As List(Of clsSpecialCell), ByVal sJsonLine As String) As Boolean
        Dim bInserted As Boolean = False
        Dim sClass As String = kmtutils.ExtractJSONfield("_CLASS", sJsonLine)
        If sClass = "" And pelritoUtils.ExtractJSONfield("Name", sJsonLine) <> "" Then
            sClass = "JobCard"
        End If
        For Each mySpecialCell In specialCells
            ' Every placeholder of the record's class is filled, and each one moves down a row, so
            ' successive records of a class fill downward.
            If mySpecialCell.sClass = sClass Then
                'find the field in the json and insert the value into the Spire Cell
                Dim sValue As String = kmtutils.ExtractJSONfield(mySpecialCell.sField, sJsonLine)
                myBook.Worksheets(mySpecialCell.iSheet).Range(mySpecialCell.iRow, mySpecialCell.iCol).Text = sValue
                mySpecialCell.iRow += 1
                bInserted = True
            End If
        Next
        Return bInserted
    End Function
    ''' <summary>
    ''' Returns -1 if the template is missing or the old output could not be deleted. Otherwise it
    ''' returns the number of records that filled at least one cell.
    ''' </summary>
    Public Function ConvertJFLtoPagedXLSTemplate(ByVal sJFL As String, ByVal sXLS As String, ByVal sTemplate As String) As Integer
        Dim iLinesWritten As Integer = 0
        If Not System.IO.File.Exists(sTemplate) Then Return -1
        pelritoUtils.DeleteFile(sXLS)
        ' Checking after the delete stops a file that could not be deleted from being overwritten
        ' with the template.
        If System.IO.File.Exists(sXLS) Then Return -1
        pelritoUtils.CopyFile(sTemplate, sXLS)
        Dim myWorkBook As New Spire.Xls.Workbook 'create empty book
        myWorkBook.LoadFromFile(sXLS)
        'main process
        Dim iLineRead As Integer = 0
        Dim jflLines() As String = System.IO.File.ReadAllLines(sJFL)
        'Find all cells in all sheets where value is 'paste me' from the json input
        Dim specialCells As New List(Of clsSpecialCell)
        For Each mySheet As Worksheet In myWorkBook.Worksheets
            FindSpecialCells(mySheet, specialCells)
        Next
        For iLine As Integer = 0 To jflLines.Length - 1
            'read next json line
            Dim sJsonline As String = jflLines(iLine)
            Dim sClass As String = kmtutils.ExtractJSONfield("_CLASS", sJsonline)
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sJsonline)
            If sClass = "" And pelritoUtils.ExtractJSONfield("Name", sJsonline) <> "" Then
                sClass = "JobCard"
            End If
            'for each special cell defined, check if the class matches, then find the field value from the json
            If InsertDataIntoSheet(myWorkBook, specialCells, sJsonline) Then
                iLinesWritten += 1
            End If

        Next
        myWorkBook.SaveToFile(sXLS)
        Return iLinesWritten
    End Function
End Class
