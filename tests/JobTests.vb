''' <summary>
''' Runs the built synoTec.exe under mono as a user starts it, with HOME and TMPDIR in a fresh
''' folder, and reads the workbooks it writes with NPOI.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the system temp path; it is handed to synoTec
    ''' as HOME, so all the program's files land here and Dispose removes them.
    ''' </summary>
    Private ReadOnly sHome As String = IO.Path.Combine(IO.Path.GetTempPath(), "synoTec-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sTmp As String = IO.Path.Combine(sHome, "tmp")
    ''' <summary>
    ''' Mirrors GetMyDaldarixFormsFolder (My Documents\Daldarix\DesktopData\Forms), with My
    ''' Documents taken under the HOME set in RunProgram.
    ''' </summary>
    Private ReadOnly sForms As String = IO.Path.Combine(sHome, "Daldarix", "DesktopData", "Forms")
    ''' <summary>
    ''' A job card (Name, no _CLASS), two Poles and a Defect; P2 has no Owner, its Label unescapes
    ''' to ..\x, and the Defect carries a nested _GEOM object.
    ''' </summary>
    Private ReadOnly sJobLines() As String = {
        "{""Name"":""Job A"",""Client"":""Acme""}",
        "{""_CLASS"":""Pole"",""_FOID"":""P1"",""Height"":12.50,""Owner"":""North"",""Label"":""Alpha""}",
        "{""_CLASS"":""Pole"",""_FOID"":""P2"",""Height"":9,""Label"":""..\\x""}",
        "{""_CLASS"":""Defect"",""_FOID"":""D1"",""PoleRef"":""P1"",""Kind"":""crack"",""_GEOM"":{""type"":""Point""}}"}

    Public Sub New()
        ' Creating sTmp also creates sHome, so the tree Dispose deletes always exists.
        IO.Directory.CreateDirectory(sTmp)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(sHome, True)
    End Sub

    Private Sub RunProgram(ByVal sCommand As String)
        Dim sExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "synoTec.exe")
        Dim oInfo As New ProcessStartInfo("mono", sExe & " " & sCommand) With {.UseShellExecute = False}
        ' The program builds paths with backslashes and mixed case, so mono's path mapping must be
        ' on for them to resolve on a case-sensitive file system.
        oInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        oInfo.EnvironmentVariables("HOME") = sHome
        oInfo.EnvironmentVariables("TMPDIR") = sTmp
        Using oProcess As Process = Process.Start(oInfo)
            ' The exit code is never checked; each test judges the run only by the files it
            ' leaves, and a run over two minutes fails the test.
            Assert.True(oProcess.WaitForExit(120000), "synoTec did not exit: " & sCommand)
        End Using
    End Sub

    Private Function WriteFile(ByVal sFile As String, ByVal ParamArray sLines() As String) As String
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
        IO.File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    ''' <summary>A template with one sheet a "Name:cell|cell" entry, the cells in row 0.</summary>
    Private Sub MakeTemplate(ByVal sFile As String, ByVal ParamArray sSheets() As String)
        ' Only a name ending in upper-case ".XLS" gives a binary workbook, which makes
        ' OpenTemplate copy the sheets into a new XSSF workbook; ".XLSX" does not match.
        Dim oWB As IWorkbook = If(sFile.EndsWith(".XLS"), New NPOI.HSSF.UserModel.HSSFWorkbook(), New XSSFWorkbook())
        For Each sSheet As String In sSheets
            Dim oRow As IRow = oWB.CreateSheet(sSheet.Split(":"c)(0)).CreateRow(0)
            ' Cells follow the first colon, split on "|": "Page:[_FOID] of
            ' [Client]|[Height]|[Missing]" gives sheet Page with three cells in row 0.
            Dim sCells() As String = sSheet.Substring(sSheet.IndexOf(":") + 1).Split("|"c)
            For i As Integer = 0 To sCells.Length - 1
                oRow.CreateCell(i).SetCellValue(sCells(i))
            Next
        Next
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
        Using oStream As New IO.FileStream(sFile, IO.FileMode.Create)
            oWB.Write(oStream)
        End Using
    End Sub

    ''' <summary>Opens a workbook, its name matched without regard to case as Windows does.</summary>
    Private Function OpenWorkbook(ByVal sFolder As String, ByVal sName As String) As IWorkbook
        ' Single throws when no file or more than one file matches, so a missing output fails the
        ' test here.
        Dim sFile As String = IO.Directory.GetFiles(sFolder).Single(Function(f) String.Equals(IO.Path.GetFileName(f), sName, StringComparison.OrdinalIgnoreCase))
        Using oStream As New IO.FileStream(sFile, IO.FileMode.Open, IO.FileAccess.Read)
            Return WorkbookFactory.Create(oStream)
        End Using
    End Function

    Private Function CellText(ByVal oWB As IWorkbook, ByVal sSheet As String, ByVal iRow As Integer, ByVal iCol As Integer) As String
        ' A missing row or cell reads as "", so an absent field and an empty one look the same.
        Dim oCell As ICell = oWB.GetSheet(sSheet).GetRow(iRow)?.GetCell(iCol)
        Return If(oCell Is Nothing, "", oCell.ToString())
    End Function

    <Fact>
    Public Sub FullDumpWritesASheetPerClassWithHeaderAndRows()
        WriteFile(IO.Path.Combine(sTmp, "FullDump.JFL"), sJobLines)
        RunProgram("FULLDUMP")
        Dim oWB As IWorkbook = OpenWorkbook(sTmp, "FullDump.XLSX")
        ' Header order is the order fields first appear; P2 adds no column since all its fields
        ' are already there.
        Assert.Equal({"_CLASS", "_FOID", "Height", "Owner", "Label"}, oWB.GetSheet("Pole").GetRow(0).Cells.Select(Function(c) c.ToString()))
        Assert.Equal(2, oWB.GetSheet("Pole").LastRowNum)
        Assert.Equal("12.50", CellText(oWB, "Pole", 1, 2))
        ' P2 has no Owner, so WriteRow never creates that cell.
        Assert.Equal("", CellText(oWB, "Pole", 2, 3))
        Assert.Equal("..\x", CellText(oWB, "Pole", 2, 4))
        Assert.Equal("{""type"":""Point""}", CellText(oWB, "Defect", 1, 4))
        Assert.Equal("Acme", CellText(oWB, "JobCard", 1, 1))

        ' The second run reads the FullDump.JFL still left in sTmp.
        RunProgram("FULLDUMP-ESB")
        Assert.Equal("crack", CellText(OpenWorkbook(sTmp, "ESB.XLSX"), "Defect", 1, 3))
    End Sub

    <Fact>
    Public Sub JobFileGivesAPagePerFeatureFromTheMasterTemplate()
        Dim sJob As String = WriteFile(IO.Path.Combine(sHome, "jobs", "job1.JFL"), sJobLines)
        Dim sJobFolder As String = IO.Path.GetDirectoryName(sJob)
        MakeTemplate(IO.Path.Combine(sForms, "templates", "Master Template.xlsx"), "Page:[_FOID] of [Client]|[Height]|[Missing]")
        MakeTemplate(IO.Path.Combine(sForms, "templates", "POI.xlsx"), "Spot:POI [_FOID]")

        RunProgram(sJob)
        Dim oWB As IWorkbook = OpenWorkbook(sJobFolder, "job1.XLSX")
        ' One page per feature, named from _FOID; the job card gets none and the template page
        ' Page is removed.
        Assert.Equal({"P1", "P2", "D1"}, Enumerable.Range(0, oWB.NumberOfSheets).Select(Function(i) oWB.GetSheetName(i)))
        ' _FOID comes from the feature and Client from the job card, as FillPlaceholders merges
        ' them.
        Assert.Equal("P1 of Acme", CellText(oWB, "P1", 0, 0))
        Assert.Equal("9", CellText(oWB, "P2", 0, 1))
        ' A placeholder with no matching field is left as written.
        Assert.Equal("[Missing]", CellText(oWB, "D1", 0, 2))

        RunProgram("POI|" & sJob)
        Assert.Equal("POI D1", CellText(OpenWorkbook(sJobFolder, "job1.XLSX"), "D1", 0, 0))

        ' With no master template left, the same command is expected to give the plain dump, one
        ' sheet per class.
        IO.Directory.Delete(IO.Path.Combine(sForms, "templates"), True)
        RunProgram(sJob)
        Assert.Equal("P2", CellText(OpenWorkbook(sJobFolder, "job1.XLSX"), "Pole", 2, 1))
    End Sub

    <Fact>
    Public Sub XlsSheetsWritesAWorkbookPerAssetWithItsChildRows()
        Dim sJob As String = WriteFile(IO.Path.Combine(sHome, "jobs", "job1.JFL"), sJobLines)
        Dim sOut As String = IO.Path.Combine(sHome, "out")
        ' The Defect sheet's headers fix the columns: Kind is column 0, and the child's geometry
        ' is expected under _CHILDGEOM, not _GEOM.
        MakeTemplate(IO.Path.Combine(sForms, "Templates", "Pole.XLSX"), "Pole:[_FOID]/[Client]", "Defect:Kind|_CHILDGEOM")
        ' This setting links a Defect to its Pole through the Defect's PoleRef field.
        WriteFile(IO.Path.Combine(sHome, "Daldarix", "DesktopData", "Config.txt"), "XLSCHILDFORMPARENTFIELD-Pole=PoleRef")

        RunProgram("XLSSHEETS|" & sJob & "|" & sOut)
        Assert.Equal({"P1.xlsx", "P2.xlsx"}, IO.Directory.GetFiles(sOut).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f))
        Dim oWB As IWorkbook = OpenWorkbook(sOut, "P1.xlsx")
        Assert.Equal("P1/Acme", CellText(oWB, "Pole", 0, 0))
        Assert.Equal("crack", CellText(oWB, "Defect", 1, 0))
        Assert.Equal("{""type"":""Point""}", CellText(oWB, "Defect", 1, 1))
        ' P2 has no child, so its Defect sheet keeps only the header row.
        Assert.Equal(0, OpenWorkbook(sOut, "P2.xlsx").GetSheet("Defect").LastRowNum)
    End Sub

    <Fact>
    Public Sub XlsSheetsUnderMasterConsoleTakesTheCompanysTemplatesAndSettings()
        Dim sRoot As String = IO.Path.Combine(sTmp, "MasterConsoleData")
        Dim sCompany As String = IO.Path.Combine(sRoot, "AcmeCo")
        Dim sJob As String = WriteFile(IO.Path.Combine(sCompany, "TransferQueue", "pushed", "job1.JFL"), sJobLines)
        Dim sExports As String = IO.Path.Combine(sCompany, "TransferQueue", "exports")
        ' The job path contains MasterConsoleData\AcmeCo, so AcmeCo is the company and its folder
        ' is looked up under this root.
        WriteFile(IO.Path.Combine(sHome, "Daldarix", "DesktopData", "Config.txt"), "MASTERCONSOLEDATA=" & sRoot)
        ' -North leaves out P1 (Owner North); COPYTOPARENT also puts each workbook in the parent
        ' of the output folder.
        WriteFile(IO.Path.Combine(sCompany, "Config.txt"), "COPYTOPARENT=True", "XLSFILTER-Pole=-North")
        MakeTemplate(IO.Path.Combine(sCompany, "Forms", "Templates", "Pole.XLS"), "Pole:[_FOID] [Height]")

        RunProgram("XLSSHEETS|" & sJob & "|" & IO.Path.Combine(sExports, "d1"))
        ' The .XLS template is copied to XSSF, yet placeholders still fill: [Height] becomes 9.
        Assert.Equal("P2 9", CellText(OpenWorkbook(IO.Path.Combine(sExports, "d1"), "P2.xlsx"), "Pole", 0, 0))
        Assert.True(IO.File.Exists(IO.Path.Combine(sExports, "P2.xlsx")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sExports, "d1", "P1.xlsx")))
        Assert.True(IO.File.Exists(IO.Path.Combine(sCompany, "Temp", "P2.JFL")))
    End Sub

    <Fact>
    Public Sub XlsSheetsFilterAndFileNameFieldChooseTheWorkbooks()
        Dim sJob As String = WriteFile(IO.Path.Combine(sHome, "jobs", "job1.JFL"), sJobLines)
        Dim sConfig As String = IO.Path.Combine(sHome, "Daldarix", "DesktopData", "Config.txt")
        MakeTemplate(IO.Path.Combine(sForms, "Templates", "Pole.XLSX"), "Pole:[_FOID]")

        WriteFile(sConfig, "XLSFILTER-Pole=+North")
        RunProgram("XLSSHEETS|" & sJob & "|" & IO.Path.Combine(sHome, "plus"))
        ' +North keeps only features whose Owner is North, so only P1 gets a workbook.
        Assert.Equal({"P1.xlsx"}, IO.Directory.GetFiles(IO.Path.Combine(sHome, "plus")).Select(Function(f) IO.Path.GetFileName(f)))

        ' Writing the file again drops the filter; files are now named from Label.
        WriteFile(sConfig, "XLSFILENAMEFIELD=Label")
        RunProgram("XLSSHEETS|" & sJob & "|" & IO.Path.Combine(sHome, "named"))
        Assert.Equal({"Alpha.xlsx"}, IO.Directory.GetFiles(IO.Path.Combine(sHome, "named")).Select(Function(f) IO.Path.GetFileName(f)))
        ' P2's Label ..\x would point above the output folder; only Alpha.xlsx is written and no
        ' x.xlsx appears in sHome.
        Assert.False(IO.File.Exists(IO.Path.Combine(sHome, "x.xlsx")))
    End Sub

    <Fact>
    Public Sub XlsSheetsWithAnUnreadableTemplateFailsAndDeletesTheMarker()
        Dim sJob As String = WriteFile(IO.Path.Combine(sHome, "jobs", "job1.JFL"), sJobLines)
        ' The marker sits beside the job with the .mrk extension; the test expects a failed
        ' conversion to delete it.
        Dim sMarker As String = WriteFile(IO.Path.ChangeExtension(sJob, ".mrk"), "done")
        ' The template holds plain text, so opening it as a workbook fails.
        WriteFile(IO.Path.Combine(sForms, "Templates", "Pole.XLSX"), "not a workbook")

        RunProgram("XLSSHEETS|" & sJob & "|" & IO.Path.Combine(sHome, "out"))
        Assert.False(IO.File.Exists(sMarker))
        Assert.False(IO.File.Exists(IO.Path.Combine(sHome, "out", "P1.xlsx")))
    End Sub

End Class
