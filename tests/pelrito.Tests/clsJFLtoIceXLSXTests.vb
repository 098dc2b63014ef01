Imports System.IO
Imports System.Linq
Imports ClosedXML.Excel
Imports Xunit

Public Class clsJFLtoIceXLSXTests
    Private Const Folder As String = "/var/tmp/backend/tests/pelrito/"
    Private ReadOnly _kmatic As String = Folder & "kmatic"
    Private ReadOnly _jfl As String = Folder & "data.JFL"

    Public Sub New()
        ' xUnit builds a new instance for each test, so this constructor runs before every test
        ' and wipes the shared folder, giving each test a fresh data file and no leftover template
        ' or K-Config.txt.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(_kmatic & "/Forms/templates")
        ' pelritoUtils finds the K-matic folder through Redirect.txt beside its assembly.
        File.WriteAllText(Path.GetDirectoryName(GetType(pelritoUtils).Assembly.Location) & "/Redirect.txt", _kmatic)
        ' Each record is one brace-wrapped line ending in a comma: two Span records with different
        ' field sets, then one Pole record.
        File.WriteAllLines(_jfl, {
            "{_CLASS:""Span"",_FOID:""S1"",_GEOM:""POINT(1.5 2 3)"",UniqueQRCode:"""",UniqueQRCodeNumber:""Q7"",CrossingTerrain:""Field+Forestry+Road"",Photo:""s1.jpg""},",
            "{_CLASS:""Span"",_FOID:""S2"",_GEOM:""POINT(4 5 6)"",UniqueQRCode:""Q8"",Crossing:""Rail"",OtherCrossing:""Stream"",Photo:""none""},",
            "{_CLASS:""Pole"",_FOID:""P1"",_GEOM:""POINT(7 8 9)"",Height:""9""},"})
    End Sub

    ''' <summary>
    ''' Joins cells 1 through the sheet's last used column with "|", so an empty cell inside that
    ''' range shows as an empty field, as in "Q8||Rail".
    ''' </summary>
    Private Shared Function Row(sheet As IXLWorksheet, r As Integer) As String
        Return String.Join("|", Enumerable.Range(1, sheet.LastColumnUsed().ColumnNumber()).Select(Function(c) sheet.Cell(r, c).GetString()))
    End Function

    <Fact>
    Public Sub WithoutATemplateEachClassGetsASheetWithItsFirstRecordsFields()
        Dim xls As String = Folder & "plain.xlsx"
        Call New clsJFLtoIceXLSX().ConvertJFLtoXLS(_jfl, xls)
        Using book As New XLWorkbook(xls)
            Assert.Equal({"Span", "Pole"}, book.Worksheets.Select(Function(s) s.Name).ToArray())
            Dim span As IXLWorksheet = book.Worksheet("Span")
            ' The header comes from S1's fields, with _GEOM split into X, Y and Z, so S2's
            ' Crossing and OtherCrossing get no column of their own.
            Assert.Equal("_FOID|X|Y|Z|UniqueQRCode|UniqueQRCodeNumber|CrossingTerrain|Photo", Row(span, 1))
            Assert.True(span.Cell(1, 1).Style.Font.Bold)
            ' S1 has an empty UniqueQRCode, and the test expects Q7 in both QR columns and
            ' "Field+Road" from "Field+Forestry+Road", with coordinates to three decimals.
            Assert.Equal("S1|1.500|2.000|3.000|Q7|Q7|Field+Road|s1.jpg", Row(span, 2))
            ' S2 has no UniqueQRCodeNumber, so that cell stays empty, and its Crossing value
            ' "Rail" is expected under CrossingTerrain.
            Assert.Equal("S2|4.000|5.000|6.000|Q8||Rail|none", Row(span, 3))
            Assert.Equal("P1|7.000|8.000|9.000|9", Row(book.Worksheet("Pole"), 2))
        End Using
    End Sub

    <Fact>
    Public Sub ANamedTemplateFillsItsHeadedColumnsAndLinksPhotos()
        ' The hyperlink prefix checked later comes from this K-Config.txt entry.
        File.WriteAllText(_kmatic & "/K-Config.txt", "XLSHYPERLINKPATH:""photos/"",")
        Using template As New XLWorkbook()
            Dim sheet As IXLWorksheet = template.Worksheets.Add("Span")
            sheet.Cell(1, 1).Value = "OtherCrossing" : sheet.Cell(1, 2).Value = "Photo" : sheet.Cell(1, 3).Value = "Y"
            template.SaveAs(_kmatic & "/Forms/templates/Report.xlsx")
        End Using
        Dim xls As String = Folder & "report.xlsx"
        Call New clsJFLtoIceXLSX().ConvertJFLtoXLS(_jfl, xls, "Report")
        Using book As New XLWorkbook(xls)
            Dim span As IXLWorksheet = book.Worksheet("Span")
            ' The template holds only a Span sheet, so no Pole sheet is expected.
            Assert.Equal(1, book.Worksheets.Count)
            ' Columns follow the template's headings. S1 has no OtherCrossing field, yet
            ' "Forestry" is expected there.
            Assert.Equal("Forestry|s1.jpg|2.000", Row(span, 2))
            Assert.Equal("Stream|none|5.000", Row(span, 3))
            Assert.Equal("photos/s1.jpg", span.Cell(2, 2).Hyperlink.ExternalAddress.OriginalString)
            ' A Photo value of "none" is expected to get no hyperlink.
            Assert.False(span.Cell(3, 2).HasHyperlink)
        End Using
    End Sub

    <Fact>
    Public Sub EachClassSheetIsHeadedFromTheClassFirstRecord()
        ' The Span scan stops at P1; the Pole scan reads the file again from its first line.
        File.AppendAllLines(_jfl, {"{_CLASS:""Pole"",_FOID:""P2"",_GEOM:""POINT(1 2 3)"",Owner:""North"",Height:""4""},"})
        Dim xls As String = Folder & "poles.xlsx"
        Call New clsJFLtoIceXLSX().ConvertJFLtoXLS(_jfl, xls)
        Using book As New XLWorkbook(xls)
            Dim pole As IXLWorksheet = book.Worksheet("Pole")
            ' P2's extra Owner field gets no column because the header comes only from P1, the
            ' first Pole record.
            Assert.Equal("_FOID|X|Y|Z|Height", Row(pole, 1))
            Assert.Equal("P2|1.000|2.000|3.000|4", Row(pole, 3))
        End Using
    End Sub

    <Fact>
    Public Sub APagedTemplateFillsThePlaceholdersOfEverySheet()
        Dim template As String = Folder & "paged.xlsx"
        Using book As New XLWorkbook()
            book.Worksheets.Add("Cover").Cell(2, 2).Value = "{Span!_FOID}"
            book.Worksheets.Add("Poles").Cell(2, 1).Value = "{Pole!Height}"
            book.SaveAs(template)
        End Using
        Dim xls As String = Folder & "pages.xlsx"
        ' With this three-record file, the call is expected to return 3.
        Assert.Equal(3, New clsJFLtoIceXLSX().ConvertJFLtoPagedXLSTemplate(_jfl, xls, template))
        Using book As New XLWorkbook(xls)
            ' A placeholder with several matching records fills down the column: S1 in row 2 and
            ' S2 in row 3.
            Assert.Equal("S1 S2", book.Worksheet("Cover").Cell(2, 2).GetString() & " " & book.Worksheet("Cover").Cell(3, 2).GetString())
            Assert.Equal("9", book.Worksheet("Poles").Cell(2, 1).GetString())
        End Using
    End Sub
End Class
