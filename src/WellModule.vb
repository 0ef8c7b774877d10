''' <summary>
''' Well IDs and the late-bound Excel reading shared by the workbook readers.
''' </summary>
Public Module WellModule
    ''' <summary>
    ''' Row from the letter and column from the number of a well ID: B3 gives row 2, column 3.
    ''' </summary>
    Public Sub GetRowColBasedOnWellID(ByVal wellID As String, ByRef row As Integer, ByRef col As Integer)
        wellID = wellID.Trim.ToUpper
        row = Asc(wellID(0)) - Asc("A"c) + 1
        col = CInt(wellID.Substring(1))
    End Sub

    ''' <summary>
    ''' Opens workbook fileName read-only in Excel, as ReadParametersFromWorkbookToGlobalVariables
    ''' does, and runs read on the sheet whose name is sheetName in any case, or on Nothing when
    ''' the workbook has no such sheet. Excel is quit afterwards.
    ''' </summary>
    Public Sub ReadWorksheet(ByVal fileName As String, ByVal sheetName As String, ByVal read As Action(Of Object))
        Dim oExcel As Object = CreateObject("Excel.Application")
        Try
            Dim oBook As Object = oExcel.Workbooks.Open(fileName, False, True)
            oBook.Activate()
            Dim oSheets As Object = oBook.Sheets
            Dim oSheet As Object = Nothing
            For worksheetCounter As Integer = 1 To oSheets.Count
                If oSheets(worksheetCounter).Name.ToUpper.Equals(sheetName.ToUpper) Then
                    oSheet = oSheets(worksheetCounter)
                End If
            Next
            read(oSheet)
        Finally
            oExcel.Quit()
        End Try
    End Sub
End Module
