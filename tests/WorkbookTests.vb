Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

Public Class WorkbookTests
    ''' <summary>
    ''' Default namespace for the generated workbook and worksheet XML, so a reader that looks up
    ''' SpreadsheetML elements by namespace finds sheets, rows and cells.
    ''' </summary>
    Private Const M As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    ''' <summary>
    ''' Used both as the namespace bound to the r prefix for each sheet's r:id and as the base of
    ''' each relationship's worksheet Type.
    ''' </summary>
    Private Const R As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

    ''' <summary>Writes a minimal .xlsx in the temp folder; each sheet is its name, then cell and value pairs.</summary>
    Private Shared Function Xlsx(ParamArray sheets()() As Object) As String
        ' The "N" format gives 32 hex digits without hyphens, so each call writes a new file and
        ' tests never share or overwrite a workbook.
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        ' The archive owns the file stream; disposing it at End Using writes the zip directory and
        ' closes the file, so the path is only usable after that point.
        Using zip As New ZipArchive(IO.File.Create(file), ZipArchiveMode.Create)
            ' Each entry's writer is disposed before the next CreateEntry, since a ZipArchive in
            ' Create mode allows only one entry stream open at a time.
            Dim put = Sub(name As String, xml As String)
                          Using w As New StreamWriter(zip.CreateEntry(name).Open())
                              w.Write(xml)
                          End Using
                      End Sub
            ' Both strings grow by one element per sheet and are written into workbook.xml and its
            ' relationships after the loop.
            Dim names As String = "", rels As String = ""
            ' The same 1-based i becomes the sheetId, the relationship Id r{i} and the part name
            ' s{i}.xml, which ties each workbook sheet to its worksheet part in argument order.
            For i As Integer = 1 To sheets.Length
                Dim s As Object() = sheets(i - 1)
                names &= $"<sheet name=""{s(0)}"" sheetId=""{i}"" r:id=""r{i}""/>"
                rels &= $"<Relationship Id=""r{i}"" Type=""{R}/worksheet"" Target=""worksheets/s{i}.xml""/>"
                ' Element 0 is the sheet name and every later pair is (cell ref, value), so the
                ' array must hold whole pairs: seven elements give three cells. Cells are grouped
                ' by the row number Cell returns, and rows are sorted ascending, while cells
                ' within a row keep their given order.
                Dim rows = Enumerable.Range(0, s.Length \ 2).Select(Function(k) Cell(CStr(s(2 * k + 1)), s(2 * k + 2))) _
                                     .GroupBy(Function(c) c.Key).OrderBy(Function(g) g.Key)
                ' Each worksheet holds only sheetData with one row element per distinct row
                ' number.
                put($"xl/worksheets/s{i}.xml", $"<worksheet xmlns=""{M}""><sheetData>" & String.Concat(rows.Select(
                    Function(g) $"<row r=""{g.Key}"">" & String.Concat(g.Select(Function(c) c.Value)) & "</row>")) & "</sheetData></worksheet>")
            Next
            ' The r prefix declared here is the one the sheet elements' r:id attributes use.
            put("xl/workbook.xml", $"<workbook xmlns=""{M}"" xmlns:r=""{R}""><sheets>{names}</sheets></workbook>")
            put("xl/_rels/workbook.xml.rels", $"<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">{rels}</Relationships>")
        End Using
        Return file
    End Function

    ''' <summary>The row number of cell ref and the cell's XML.</summary>
    Private Shared Function Cell(ref As String, value As Object) As KeyValuePair(Of Integer, String)
        ' Numbers are the default case and are written in the invariant culture, so 1234.5 stays
        ' "1234.5" under any test-machine locale.
        Dim xml As String = $"<c r=""{ref}""><v>{Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)}</v></c>"
        ' Booleans become t="b" cells whose value is 1 or 0.
        If TypeOf value Is Boolean Then xml = $"<c r=""{ref}"" t=""b""><v>{If(CBool(value), 1, 0)}</v></c>"
        ' Strings are stored inline rather than in a shared-string table; Escape turns characters
        ' such as & and < into entities so the XML stays well-formed.
        If TypeOf value Is String Then xml = $"<c r=""{ref}"" t=""inlineStr""><is><t>{Security.SecurityElement.Escape(CStr(value))}</t></is></c>"
        ' Trimming leading capital letters leaves the row number, e.g. "O234" gives 234. Refs must
        ' use capital column letters, or CInt fails.
        Return New KeyValuePair(Of Integer, String)(CInt(ref.TrimStart("ABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray())), xml)
    End Function

    ''' <summary>A sheet: its name, the cells given, then the rows from column A, the first at firstRow.</summary>
    Private Shared Function Sheet(name As String, cells As Object(), firstRow As Integer, ParamArray rows()() As Object) As Object()
        ' Row i of rows lands on sheet row firstRow + i, and its j-th value on column ChrW(65 +
        ' j). With firstRow 3, the first PlateSheet row fills A3 "Reagents", B3 "D1", C3 2, D3 1,
        ' E3 "EtOH" and F3 50. Only columns A to Z can be produced.
        Return New Object() {name}.Concat(cells).Concat(rows.SelectMany(Function(row, i) row.SelectMany(Function(v, j) {ChrW(65 + j) & (firstRow + i), v}))).ToArray()
    End Function

    ''' <summary>
    ''' The compiler fills file with the path of the calling source file at build time, so Sense.xls
    ''' is looked up in the folder of this test source.
    ''' </summary>
    Private Shared Function SourceFolder(<CallerFilePath> Optional file As String = "") As String
        Return Path.GetDirectoryName(file)
    End Function

    Private Shared Function PlateSheet() As Object()
        ' B1 holds 2, and layout rows start at row 3. The two EtOH rows are given with 2 before 1
        ' in column C; the Beads row has 2 in column D.
        Return Sheet("Plates", {"B1", 2}, 3, {"Reagents", "D1", 2, 1, "EtOH", 50}, {"Reagents", "D1", 1, 1, "EtOH", 50},
                     {"Reagents", "D1", 3, 2, "Beads", 30}, {"Samples", "C2", 1, 1, "Water", 100})
    End Function

    Private Shared Function Texts(f As Form) As String
        ' Joins the Text of every control FindAll yields from the form with "|", so assertions can
        ' search all visible text at once.
        Return String.Join("|", FindAll(Of Control)(f).Select(Function(c) c.Text))
    End Function

    ''' <summary>The values of the variables named, as the runner prints them, joined by commas.</summary>
    Private Shared Function Vars(app As Maestro, ParamArray names() As String) As String
        ' A name found in Locals is read as a local, any other as a global. Nothing prints as an
        ' empty string, and numbers use the invariant culture, so 33.3 keeps its dot.
        Return String.Join(",", names.Select(Function(n) Convert.ToString(If(app.Locals.ContainsKey(n), app.GetLocalVariableValue(n),
                                                                             app.GetGlobalVariableValue(n)), Globalization.CultureInfo.InvariantCulture)))
    End Function

    <Fact>
    Public Sub ReadsSenseCellsFromXlsxAndXls()
        ' Every name becomes a global g_SENSE_ variable preset to x, so each assertion shows a
        ' value that the read has replaced.
        Dim names As String() = ("NumberOfSampleColumns NumberOfRowsToProcess NumberOfSamples AssayID AreBeadsWashedString " &
            "IsRNAInputBelow10ngString UseOilForSealingString LibrarySizeOptionString AvailableVolume_MB AvailableVolume_HYB " &
            "AvailableVolume_RTST_1 AvailableVolume_RTST_2 AvailableVolume_RTE1 AvailableVolume_SE_1 AvailableVolume_SE_2 " &
            "AvailableVolume_Bar_1 AvailableVolume_Bar_2 AvailableVolume_PE AvailableVolume_EB AvailableVolume_BW " &
            "AvailableVolume_EtOH AvailableVolume_DPB AvailableVolume_PS AvailableVolume_BC").Split(" "c)
        ' Sense.xls (BIFF8) holds the same cells as this workbook.
        Dim book As String = Xlsx({"Other", "P10", 99}, {"SENSE", "P10", 4, "G7", "SENSE-01 µl", "G11", True, "O234", 1234.5})
        ' The same assertions run against the generated .xlsx and the BIFF8 Sense.xls, so both
        ' formats must give identical values.
        For Each file As String In {book, Path.Combine(SourceFolder(), "Sense.xls")}
            Dim app As Maestro = NewMaestro({"global g_ExcelWorkBook = " & file, "global g_ExcelWorkSheet = sense"}.Concat(
                                            names.Select(Function(n) "global g_SENSE_" & n & " = x")).ToArray())
            Run(app, "run LEX_ReadSENSEWorkbook")
            Assert.Empty(app.Errors)
            Assert.Equal(4.0, app.GetGlobalVariableValue("g_SENSE_NumberOfSampleColumns"))
            Assert.Equal(1234.5, app.GetGlobalVariableValue("g_SENSE_AvailableVolume_MB"))
            Assert.Equal("SENSE-01 µl", app.GetGlobalVariableValue("g_SENSE_AssayID"))
            Assert.Equal(True, app.GetGlobalVariableValue("g_SENSE_IsRNAInputBelow10ngString"))
            ' The preset x must be replaced by Nothing, so a cell absent from the sheet clears the
            ' variable instead of leaving it untouched.
            Assert.Null(app.GetGlobalVariableValue("g_SENSE_NumberOfSamples"))
        Next
    End Sub

    <Fact>
    Public Sub ReadsPlateLayoutAndWalksReagentWells()
        ' Starting with g_ApplicationAborted True shows that a successful read resets it to False.
        Dim app As Maestro = NewMaestro("global g_ExcelWorkBook = " & Xlsx(PlateSheet()), "global g_ExcelWorkSheet = PLATES",
            "global g_IsShowSimplePlateInfo = False", "global g_ApplicationAborted = True", "global g_NumberOfColumnsToProcess = 0",
            "param p_AspirateDeckID = d1", "param p_ReagentColumn = 1", "param p_AspirateVolume = 30",
            "local l_Row = 0", "local l_Col = 0", "local l_AspirateColStart = 0")
        Dim shown As String = Nothing
        ' The handler records the form's text and presses Continue, so Run can finish without a
        ' person.
        WhenShown(Of Form)(Sub(f)
                               shown = Texts(f)
                               Click(f, "Continue")
                           End Sub)
        Run(app, "run ReadExcelSpreadSheet")
        ' Form text is normalized to vbCrLf before matching the two-line reagent entry.
        Assert.Contains("Reagents at D1" & vbCrLf & "    Reagent 1 EtOH: columns 1, 2, 50 ul per well", shown.Replace(Environment.NewLine, vbCrLf))
        Assert.Contains("Samples at C2", shown)
        Assert.Equal("False,2", Vars(app, "g_ApplicationAborted", "g_NumberOfColumnsToProcess"))
        ' 30 ul from wells of 50 ul: each well once, down plate column 1, then column 2.
        For i As Integer = 0 To 15
            ' With 30 ul taken from 50 ul wells, each well serves once: i = 9 gives row 2, column
            ' 2, and after sixteen draws every well keeps 20 ul.
            Run(app, "run GetColAndRowByReagentColumn")
            Assert.Equal($"{i Mod 8 + 1},{i \ 8 + 1},1", Vars(app, "l_Row", "l_Col", "l_AspirateColStart"))
        Next
        ' 20 ul is left in each well.
        Run(app, "param p_AspirateVolume = 20", "run GetColAndRowByReagentColumn")
        ' Asking for exactly the 20 ul left starts over at row 1 of column 1.
        Assert.Equal("1,1,1", Vars(app, "l_Row", "l_Col", "l_AspirateColStart"))
        Run(app, "param p_AspirateVolume = 25", "run GetColAndRowByReagentColumn")
        ' Well A1 is now empty and every other well holds 20 ul, so no well can give 25 ul; the
        ' run reports an error and sets the abort flag.
        Assert.EndsWith("Reagent column 1 (EtOH) of plate Reagents (D1) has no well with 25 ul left.", app.Errors.Single())
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    <Fact>
    Public Sub PlateLayoutCancelOrMissingSheetAborts()
        ' With g_IsShowSimplePlateInfo True, the form lists plates only, one per line, without
        ' reagent lines such as EtOH.
        Dim app As Maestro = NewMaestro("global g_ExcelWorkBook = " & Xlsx(PlateSheet()), "global g_ExcelWorkSheet = Plates",
            "global g_IsShowSimplePlateInfo = True", "global g_ApplicationAborted = False", "global g_NumberOfColumnsToProcess = 0")
        Dim shown As String = Nothing
        WhenShown(Of Form)(Sub(f)
                               shown = Texts(f)
                               ' Pressing Cancel is what must leave g_ApplicationAborted True.
                               Click(f, "Cancel")
                           End Sub)
        Run(app, "run ReadExcelSpreadSheet")
        Assert.Contains("Reagents at D1" & Environment.NewLine & "Samples at C2", shown)
        Assert.DoesNotContain("EtOH", shown)
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
        ' A sheet name absent from the workbook must fail the read and abort again.
        Run(app, "global g_ApplicationAborted = False", "global g_ExcelWorkSheet = Nope", "run ReadExcelSpreadSheet")
        Assert.EndsWith("Unable to read global variables from excel.", app.Errors.Single())
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    Private Shared Function IndexApp(book As String, sheetName As String) As Maestro
        ' Every local the index routines write is preset to x, so the later Vars checks show real
        ' assignments.
        Return NewMaestro({"global g_ExcelWorkBook = " & book, "global g_IndexWorkSheet = " & sheetName, "global g_ExcelWorkSheet = Plates",
            "global g_IsShowSimplePlateInfo = True", "global g_ApplicationAborted = False", "global g_NumberOfColumnsToProcess = 0",
            "global g_NumberOfSamples = 0"}.Concat("l_MaxBarcodeIndex l_BarcodeIndexCounter l_NumIndex l_SourceWellID l_AspirateCol l_AspirateRow l_SubIndex l_IndexID l_PoolID l_SampleID l_DispenseCol l_DispenseRow l_DestinationWellID l_IsOneToOneMapping".Split(" "c).Select(
                Function(n) "local " & n & " = x")).ToArray())
    End Function

    <Fact>
    Public Sub ReadsBarcodeIndexAndWalksIndexes()
        ' Indexes 1, 2 and 9 lie in adapter wells A4, B4 and A5.
        Dim app As Maestro = IndexApp(Xlsx(Sheet("Index", {}, 2, {"S1", 1, "P1", "A1"}, {"S2", 2, "P1", "B1"}, {"S3", 9, "P2", "A2"},
                                                 {"S4", 2, "P2", "B3"})), "INDEX")
        ' Four samples are counted and 9 is the largest index.
        Run(app, "run GetNumberOfDNABarcodeSamples", "run GetMaxBarcodeIndex")
        Assert.Equal("4,9", Vars(app, "g_NumberOfSamples", "l_MaxBarcodeIndex"))
        ' Counter 2 selects index 2, whose adapter well is B4: row 2, column 4.
        Run(app, "local l_BarcodeIndexCounter = 2", "run GetNextBarcodeIndexID")
        Assert.Equal("2,B4,2,4", Vars(app, "l_NumIndex", "l_SourceWellID", "l_AspirateRow", "l_AspirateCol"))
        ' With l_SubIndex 1 the expected sample is S4 in pool P2, destination B3, with the source
        ' well still B4.
        Run(app, "local l_SubIndex = 1", "run GetSampleInfoForIndexLoopCounter")
        Assert.Equal("2,P2,S4,B4,B3,3,5", Vars(app, "l_IndexID", "l_PoolID", "l_SampleID", "l_SourceWellID",
                                                               "l_DestinationWellID", "l_DispenseRow", "l_DispenseCol"))
        ' The destinations A1, B1, A2 and B3 keep no single offset from A4, B4 and A5, so mapping
        ' is not one-to-one.
        Run(app, "run IsOneToOneMapping", "run SetAspirateDispenseColumn")
        Assert.Equal("False,4,1", Vars(app, "l_IsOneToOneMapping", "l_AspirateCol", "l_DispenseCol"))
        ' No sample uses index 3, so the source well is empty and row and column are 0.
        Run(app, "local l_BarcodeIndexCounter = 3", "run GetNextBarcodeIndexID")
        Assert.Equal(",0,0", Vars(app, "l_SourceWellID", "l_AspirateRow", "l_AspirateCol"))
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub ValidatesWorkbookWithOneToOneIndex()
        ' A4, B4 and A5 go to A2, B2 and A3: all two columns to the left.
        Dim app As Maestro = IndexApp(Xlsx(PlateSheet(), Sheet("Index", {}, 2, {"S1", 1, "P1", "A2"}, {"S2", 2, "P1", "B2"},
                                                               {"S3", 9, "P1", "A3"})), "Index")
        WhenShown(Of Form)(Sub(f) Click(f, "Continue"))
        Run(app, "run ValidateWorkBook", "run IsOneToOneMapping", "run SetAspirateDispenseColumn")
        Assert.Empty(app.Errors)
        ' A4 goes to A2: aspirate column 4, dispense column 2, both in row 1.
        Assert.Equal("True,4,2,1,1", Vars(app, "l_IsOneToOneMapping", "l_AspirateCol", "l_DispenseCol", "l_AspirateRow", "l_DispenseRow"))
        WhenShown(Of Form)(Sub(f) Click(f, "Continue"))
        ' An index sheet name not in the workbook must make validation fail and set the abort
        ' flag.
        Run(app, "global g_IndexWorkSheet = Nope", "run ValidateWorkBook")
        Assert.Contains("Please verify that the index sheet", app.Errors.Single())
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub

    Private Shared Function NormApp(sheetName As String) As Maestro
        ' 50 ul at 2 ng/ul: 10 ng/ul takes 10 ul, 3 ng/ul 33.3 ul, and 1.5 or 2 ng/ul the whole 50 ul.
        Dim book As String = Xlsx(Sheet("Norm", {"B1", 50, "B2", 2}, 4, {"N1", "A1", 10}, {"N2", "B1", 1.5}, {"N3", "C3", 3}, {"N4", "H2", 2}))
        Return NewMaestro("global g_ExcelWorkBook = " & book, "global g_ExcelWorkSheet = " & sheetName, "global g_ApplicationAborted = False",
            "global g_NumberOfColumnsToProcess = 0", "global g_TotalVolume = 0", "local l_NumberOfSamples = 0", "local l_CurrentSampleIndex = 1",
            "local l_SampleRowNumber = 0", "local l_SampleColumnNumber = 0", "local l_SampleAspirateVolume = 0")
    End Function

    <Fact>
    Public Sub ReadsNormalizationSheet()
        Dim app As Maestro = NormApp("Norm")
        Dim items As Integer
        WhenShown(Of frmNorm)(Sub(f)
                                  items = FindAll(Of ListView)(f).Single().Items.Count
                                  Click(f, "Continue")
                              End Sub)
        Run(app, "run ReadNormalizationWorkBook", "run GetTotalNormalizationSamples")
        Assert.Equal(4, items)
        ' The wells lie in columns 1, 1, 3 and 2, giving 3 distinct columns; the total volume is
        ' the 50 from B1.
        Assert.Equal("4,3,50", Vars(app, "l_NumberOfSamples", "g_NumberOfColumnsToProcess", "g_TotalVolume"))
        ' Each entry is row, column, volume: the well letter gives the row (H is 8) and the digit
        ' the column, so H2 gives "8,2".
        Dim expected As String() = {"1,1,10", "2,1,50", "3,3,33.3", "8,2,50"}
        For i As Integer = 1 To 4
            Run(app, "local l_CurrentSampleIndex = " & i, "run GetNextNormalizationSample")
            Assert.Equal(expected(i - 1), Vars(app, "l_SampleRowNumber", "l_SampleColumnNumber", "l_SampleAspirateVolume"))
        Next
        Assert.Empty(app.Errors)
    End Sub

    <Fact>
    Public Sub NormalizationSheetThatCannotBeReadAborts()
        Dim app As Maestro = NormApp("Nope")
        Dim shown As String = Nothing, canContinue As Boolean = True
        WhenShown(Of frmNorm)(Sub(f)
                                  shown = Texts(f)
                                  ' The Continue button must be disabled when the sheet cannot be
                                  ' read, leaving Cancel as the only way out.
                                  canContinue = FindAll(Of Button)(f).Single(Function(b) b.Text = "Continue").Enabled
                                  Click(f, "Cancel")
                              End Sub)
        Run(app, "run ReadNormalizationWorkBook")
        Assert.Contains("Unable to read sheet Nope", shown)
        Assert.False(canContinue)
        ' Cancelling must report the user abort as the only error and set g_ApplicationAborted.
        Assert.EndsWith("User has aborted the application", app.Errors.Single())
        Assert.Equal(True, app.GetGlobalVariableValue("g_ApplicationAborted"))
    End Sub
End Class
