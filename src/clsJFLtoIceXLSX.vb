Namespace pelrito

    ''' <summary>
    ''' Turns a JFL job file (one JSON feature a line) into an .xlsx workbook: a plain dump, a
    ''' paged workbook from a master template, or one asset's workbook from its class template.
    ''' Each conversion returns -1 when the job, the template or the output fails.
    ''' </summary>
    Public Class clsJFLtoIceXLSX

        ''' <summary>Every line as a row, one sheet per class. Returns the number of rows.</summary>
        Public Function ConvertJFLtoSimpleXLS(ByVal sJFL As String, ByVal sXLSX As String, ByVal sTemplateName As String) As Integer
            Try
                If IO.File.Exists(sJFL) = False Then Return -1
                Dim oWB As New XSSFWorkbook()
                Dim iRows As Integer = WriteRows(oWB, ReadAllLines(sJFL), True)
                SaveWorkbook(oWB, sXLSX)
                Return iRows
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' A copy of the master template's first sheet for each feature, named after its _FOID and
        ''' filled from the feature and the job card; the template page is left out. Returns the
        ''' number of pages.
        ''' </summary>
        Public Function ConvertJFLtoPagedXLSTemplate(ByVal sJFL As String, ByVal sXLSX As String, ByVal sMasterTemplate As String) As Integer
            Try
                If IO.File.Exists(sJFL) = False Then Return -1
                Dim sLines As List(Of String) = ReadAllLines(sJFL)
                Dim sJobCard As String = sLines.FirstOrDefault(Function(sLine) LineClass(sLine) = "JobCard")
                Dim oWB As IWorkbook = OpenTemplate(sMasterTemplate)
                Dim iPages As Integer = 0
                For Each sLine As String In sLines
                    Dim sClass As String = LineClass(sLine)
                    If sClass = "" Or sClass = "JobCard" Then Continue For
                    Dim oPage As ISheet = oWB.CloneSheet(0)
                    Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
                    If sFOID <> "" Then oWB.SetSheetName(oWB.GetSheetIndex(oPage), NPOI.SS.Util.WorkbookUtil.CreateSafeSheetName(sFOID))
                    FillPlaceholders(oPage, sLine, sJobCard)
                    iPages += 1
                Next
                oWB.RemoveSheetAt(0)
                SaveWorkbook(oWB, sXLSX)
                Return iPages
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' The first line is the asset: every sheet of the template is filled from it, then from
        ''' sJOBCard. The following lines with a _CLASS are written as rows. Returns 1 + the number
        ''' of child rows.
        ''' </summary>
        Public Function ConvertSingleFeatureJFLtoTemplatedXLS(ByVal sJFL As String, ByVal sJOBCard As String, ByVal sXLSX As String, ByVal sTemplateXLSX As String) As Integer
            Try
                If IO.File.Exists(sJFL) = False Then Return -1
                Dim sLines As List(Of String) = ReadAllLines(sJFL)
                Dim oWB As IWorkbook = OpenTemplate(sTemplateXLSX)
                For i As Integer = 0 To oWB.NumberOfSheets - 1
                    FillPlaceholders(oWB.GetSheetAt(i), sLines.FirstOrDefault(), sJOBCard)
                Next
                Dim iRes As Integer = 1 + WriteRows(oWB, sLines.Skip(1), False)
                SaveWorkbook(oWB, sXLSX)
                Return iRes
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>The line's _CLASS; "JobCard" for a line with Name and no _CLASS.</summary>
        Private Function LineClass(ByVal sLine As String) As String
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If sClass = "" And ExtractJSONfield("Name", sLine) <> "" Then sClass = "JobCard"
            Return sClass
        End Function

        ''' <summary>
        ''' Writes each line that has a _CLASS as a row, job card lines too when bJobCard. Returns the
        ''' number of rows.
        ''' </summary>
        Private Function WriteRows(ByVal oWB As IWorkbook, ByVal sLines As IEnumerable(Of String), ByVal bJobCard As Boolean) As Integer
            Dim iRows As Integer = 0
            For Each sLine As String In sLines
                Dim sClass As String = If(bJobCard, LineClass(sLine), ExtractJSONfield("_CLASS", sLine))
                If sClass = "" Then Continue For
                WriteRow(oWB, sClass, sLine)
                iRows += 1
            Next
            Return iRows
        End Function

        ''' <summary>
        ''' Writes the line on the next free row of its class's sheet, each field under the header
        ''' of its name in row 0; a missing sheet or header is added.
        ''' </summary>
        Private Sub WriteRow(ByVal oWB As IWorkbook, ByVal sClass As String, ByVal sLine As String)
            Dim sSheet As String = NPOI.SS.Util.WorkbookUtil.CreateSafeSheetName(sClass)
            Dim oSheet As ISheet = If(oWB.GetSheet(sSheet), oWB.CreateSheet(sSheet))
            Dim oHeader As IRow = If(oSheet.GetRow(0), oSheet.CreateRow(0))
            Dim oRow As IRow = oSheet.CreateRow(oSheet.LastRowNum + 1)
            For Each oPair As KeyValuePair(Of String, String) In ReadJSONPairs(sLine)
                Dim oCell As ICell = oHeader.Cells.FirstOrDefault(Function(c) c.ToString() = oPair.Key)
                If oCell Is Nothing Then
                    oCell = oHeader.CreateCell(Math.Max(CInt(oHeader.LastCellNum), 0))
                    oCell.SetCellValue(oPair.Key)
                End If
                oRow.CreateCell(oCell.ColumnIndex).SetCellValue(oPair.Value)
            Next
        End Sub

        ''' <summary>Replaces [Field] in the sheet's text cells, from sLine first, then sJobCard.</summary>
        Private Sub FillPlaceholders(ByVal oSheet As ISheet, ByVal sLine As String, ByVal sJobCard As String)
            Dim oValues As New Dictionary(Of String, String)
            For Each sSource As String In {sJobCard, sLine}
                For Each oPair As KeyValuePair(Of String, String) In ReadJSONPairs(sSource)
                    If oPair.Value <> "" Or oValues.ContainsKey(oPair.Key) = False Then oValues(oPair.Key) = oPair.Value
                Next
            Next
            For Each oRow As IRow In oSheet
                For Each oCell As ICell In oRow.Cells
                    If oCell.CellType <> CellType.String Then Continue For
                    Dim sText As String = oCell.StringCellValue
                    Dim sFilled As String = Text.RegularExpressions.Regex.Replace(sText, "\[([^\[\]]+)\]",
                        Function(m) If(oValues.ContainsKey(m.Groups(1).Value), oValues(m.Groups(1).Value), m.Value))
                    If sFilled <> sText Then oCell.SetCellValue(sFilled)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Opens an .xlsx template; an .xls or macro-enabled one is copied into a new XSSF workbook
        ''' (sheet names, numbers and text), so the output is a plain .xlsx.
        ''' </summary>
        Private Function OpenTemplate(ByVal sTemplate As String) As IWorkbook
            Dim oTemplate As IWorkbook
            Using oStream As New IO.FileStream(sTemplate, IO.FileMode.Open, IO.FileAccess.Read)
                oTemplate = WorkbookFactory.Create(oStream)
            End Using
            If TypeOf oTemplate Is XSSFWorkbook AndAlso DirectCast(oTemplate, XSSFWorkbook).IsMacroEnabled() = False Then Return oTemplate
            Dim oWB As New XSSFWorkbook()
            For i As Integer = 0 To oTemplate.NumberOfSheets - 1
                Dim oFrom As ISheet = oTemplate.GetSheetAt(i)
                Dim oTo As ISheet = oWB.CreateSheet(oFrom.SheetName)
                For Each oRow As IRow In oFrom
                    Dim oNewRow As IRow = oTo.CreateRow(oRow.RowNum)
                    For Each oCell As ICell In oRow.Cells
                        If oCell.CellType = CellType.Numeric Then oNewRow.CreateCell(oCell.ColumnIndex).SetCellValue(oCell.NumericCellValue)
                        If oCell.CellType = CellType.String Then oNewRow.CreateCell(oCell.ColumnIndex).SetCellValue(oCell.StringCellValue)
                    Next
                Next
            Next
            Return oWB
        End Function

        Private Sub SaveWorkbook(ByVal oWB As IWorkbook, ByVal sXLSX As String)
            Using oStream As New IO.FileStream(sXLSX, IO.FileMode.Create)
                oWB.Write(oStream)
            End Using
        End Sub

    End Class

End Namespace
