''' <summary>
''' A form that takes one command string and converts JFL files into Excel workbooks through
''' pelrito.clsJFLtoIceXLSX, with each JFL line handled as one JSON record. Form1_Load stores the
''' command in _sCommand and enables TimerAutoStart. The first timer tick reads the command's prefix
''' and chooses one path: a full dump, per-feature sheets (XLSSHEETS), or a master-template
''' conversion. After that it closes the form. The XLSSHEETS path splits the source JFL into one
''' temporary JFL per feature, optionally filters it, and renders it through a template for the
''' feature's class. The buttons run the same conversions by hand.
''' </summary>
Public Class Form1

#Region "Form Constants"
    ''' <summary>
    ''' Written only in Form1_Load and read by TimerAutoStart_Tick. For XLSSHEETS it holds
    ''' pipe-separated fields: mode|source JFL|export folder.
    ''' </summary>
    Dim _sCommand As String

#End Region

#Region "Form Button Handlers"
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' An empty template name makes the output FullDump.XLSX, next to FullDump.JFL in the temp
        ' folder.
        StartFullDumpConversion("")
        MsgBox("Complete")
    End Sub
    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ' Command() returns the raw command-line argument text, which is empty when the program
        ' starts without arguments.
        _sCommand = Command()
        ' Each assignment in this block replaces the one before it, so with no arguments only the
        ' last value (the t1-to-1.JFL export path at the end) is used.
        If _sCommand = "" Then
            'add a clean ESB here for pole survey
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\Alpha DaldaRix\TransferQueue\pushed\myfirstjob2.JFL|C:\daldarix\MasterConsoleData\Alpha DaldaRix\TransferQueue\exports\13Nov17"
            'clean esb 2
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\Beta DaldaRix\TransferQueue\pushed\SingleDefect.jfl|C:\daldarix\MasterConsoleData\Beta DaldaRix\TransferQueue\exports\20Nov17"
            _sCommand = "Height Test|c:\temp\exports\My First Job(5843)\Height Test.JFL"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\pushed\MySecondJob(6476).JFL|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\exports\03Jan18"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\pushed\Gamma City Council(6228).JFL|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\exports\07Feb"
            _sCommand = "XLSSHEETS|D:\My DaldaRix Accounts\Delta DaldaRix\DesktopData\Inbox\Unknown\delta321.JFL|D:\My DaldaRix Accounts\Delta DaldaRix\DesktopData\Exports\1"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\pushed\Gamma County Council Week 9(7915).JFL|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\exports\01Mar"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\pushed\Depot Demo.JFL|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\exports\16Apr"
            _sCommand = "D:\My DaldaRix Accounts\Epsilon DaldaRix\DesktopData\Inbox\user one\J4.JFL"
            _sCommand = "D:\My DaldaRix Accounts\Epsilon DaldaRix\DesktopData\Inbox\user two\New test 3 0805.JFL"
            _sCommand = "D:\My DaldaRix Accounts\Epsilon DaldaRix\DesktopData\Inbox\user two\User Test11d~3635.JFL"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\pushed\Zeta Week 22(0967).JFL|C:\daldarix\MasterConsoleData\AlphaUS DaldaRix\TransferQueue\exports\30May"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\Eta DaldaRix\TransferQueue\pushed\surveyEta(0428).JFL|C:\daldarix\MasterConsoleData\Eta DaldaRix\TransferQueue\exports\11Jun18"
            _sCommand = "D:\My DaldaRix Accounts\Epsilon DaldaRix\DesktopData\Exports\shep7.JFL"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\pushed\test 3rd july office.JFL|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\exports\18Jul"
            _sCommand = "D:\My DaldaRix Accounts\Epsilon DaldaRix\DesktopData\Exports\Sample Road.JFL"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\pushed\Depot Demo.JFL|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\exports\24Aug"
            _sCommand = "XLSSHEETS|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\pushed\AlphaNR2.JFL|C:\daldarix\MasterConsoleData\AlphaNR DaldaRix\TransferQueue\exports\24Aug"

            _sCommand = "D:\rubbish\MyQGISProjects\5138~7384\5138~7384.JFL"
            _sCommand = "D:\rubbish\MyQGISProjects\Sample Road~9999\Sample Road~9999.JFL"

            _sCommand = "C:\Users\user1\Documents\Daldarix\DesktopData\Exports\1.JFL"
            _sCommand = "D:\rubbish\MyQGISProjects\Epsilon Job1\Epsilon Job1.JFL"
            _sCommand = "D:\rubbish\MyQGISProjects\3487~3948\3487~3948.JFL"
            _sCommand = "C:\Users\user1\Documents\Daldarix\DesktopData\Exports\t1.JFL"
            _sCommand = "C:\Users\user1\Documents\Daldarix\DesktopData\Exports\1.JFL"

        End If
        txtCommand.Text = _sCommand
        ' The work starts from the timer rather than from Load, so the form is already shown and
        ' lblStatus can display progress.
        TimerAutoStart.Enabled = True
    End Sub
    ''' <summary>
    ''' Always reads FullDump.JFL from the temp folder. The output goes to the same path with .XLSX,
    ''' unless sTemplateName is given: then "FULLDUMP-Trees" reaches here as "Trees" and the output
    ''' becomes &lt;temp&gt;\Trees.XLSX. The name is also passed to the converter.
    ''' </summary>
    Private Sub StartFullDumpConversion(ByVal sTemplateName As String)

        Dim sJFL As String = ""

        lblStatus.Text = "Converting To ESB XLSX:" & sTemplateName
        pauseForSecs(2.0)
        sJFL = GetTempFolder() & "\FullDump.JFL"
        'change extension of sJFL here for XLSX
        Dim sXLSTemplate As String = System.IO.Path.ChangeExtension(sJFL, ".XLSX")
        If sTemplateName <> "" Then
            'need to put the full path here
            sXLSTemplate = System.IO.Path.GetDirectoryName(sXLSTemplate) & "\" & sTemplateName & ".XLSX"
        End If
        Dim oPELRITO As New pelrito.clsJFLtoIceXLSX

        oPELRITO.ConvertJFLtoSimpleXLS(sJFL, sXLSTemplate, sTemplateName)


        Beep()
        lblStatus.Text = "ESB Complete"
        pauseForSecs(2.0)
    End Sub

    ''' <summary>
    ''' Accepts either "template|path" or a bare path, and returns the converter's result. For
    ''' example, "POI|C:\x\Trees.JFL" gives template POI, source C:\x\Trees.JFL and output
    ''' C:\x\Trees.XLSX. A bare path uses the template "Master Template".
    ''' </summary>
    Private Function StartMasterTemplateConversion(ByVal sJFL As String) As Integer

        Dim sMasterTemplate As String = "Master Template"
        If sJFL.Contains("|") Then
            sMasterTemplate = getCSVField(0, sJFL, "|")
            sJFL = getCSVField(1, sJFL, "|")
        End If

        Dim sXLSTemplate As String = System.IO.Path.ChangeExtension(sJFL, ".XLSX")
        ' ChangeExtension appends .xlsx to "Master Template", which has no dot. A template name
        ' containing a dot, such as "v1.2", would have its text after the dot replaced instead.
        Dim sMasterXLSTemplate As String = System.IO.Path.ChangeExtension(GetFormFilePath("\templates\" & sMasterTemplate), ".xlsx")
        If System.IO.File.Exists(sMasterXLSTemplate) = False Then
            sMasterXLSTemplate = System.IO.Path.ChangeExtension(sMasterXLSTemplate, ".xls")
        End If
        If System.IO.File.Exists(sMasterXLSTemplate) = False Then
            sMasterXLSTemplate = System.IO.Path.ChangeExtension(sMasterXLSTemplate, ".xls")
        End If
        ' The last fallback tries .xlsm. If no candidate exists, the Else branch below converts
        ' without a template.
        If System.IO.File.Exists(sMasterXLSTemplate) = False Then
            sMasterXLSTemplate = System.IO.Path.ChangeExtension(sMasterXLSTemplate, ".xlsm")
        End If
        Dim oPELRITO As New pelrito.clsJFLtoIceXLSX
        Dim iRes As Integer = 0

        If System.IO.File.Exists(sMasterXLSTemplate) Then
            lblStatus.Text = "Converting To Paged Templated XLSX:" & sMasterTemplate
            pauseForSecs(1.0)
            ' The output path has the source's folder and name with .XLSX, so any earlier workbook
            ' at that path is the target again.
            iRes = oPELRITO.ConvertJFLtoPagedXLSTemplate(sJFL, sXLSTemplate, sMasterXLSTemplate)
        Else
            lblStatus.Text = "Converting To Default XLSX"
            pauseForSecs(1.0)
            ' sXLSTemplate already ends in .XLSX from the ChangeExtension above, so this keeps the
            ' same output path.
            sXLSTemplate = System.IO.Path.ChangeExtension(sXLSTemplate, ".XLSX")
            iRes = oPELRITO.ConvertJFLtoSimpleXLS(sJFL, sXLSTemplate, "")
        End If
        Beep()
        lblStatus.Text = "Complete"
        pauseForSecs(2.0)
        Return iRes
    End Function

    ''' <summary>
    ''' The timer is disabled first so the conversion runs once. The checks go in order: the
    ''' FULLDUMP prefix, then XLSSHEETS, then a path containing ".JFL" or ".exported". Contains is
    ''' case-sensitive, so a command ending in ".jfl" matches nothing, no conversion runs and the
    ''' form stays open.
    ''' </summary>
    Private Sub TimerAutoStart_Tick(sender As Object, e As System.EventArgs) Handles TimerAutoStart.Tick
        TimerAutoStart.Enabled = False
        Beep()

        If _sCommand.StartsWith("FULLDUMP") Then
            StartFullDumpConversion(_sCommand.Replace("FULLDUMP-", ""))
            Me.Close()
        ElseIf _sCommand.StartsWith("XLSSHEETS") Then
            StartSingleFeatureXLSProductionFromFullURL(_sCommand)
            Me.Close()
        ElseIf _sCommand.Contains(".JFL") Or _sCommand.Contains(".exported") Then
            StartMasterTemplateConversion(_sCommand)
            Me.Close()
        ElseIf _sCommand = "" Then
            ' This only fills the text box. Button2 must be pressed to run it, and the "POI|" part
            ' then becomes the master template name.
            txtCommand.Text = "POI|C:\Users\user1\Documents\Daldarix\DesktopData\Exports\Trees~7917-POI.JFL"
        End If

    End Sub

    Private Sub Button2_Click(sender As Object, e As System.EventArgs) Handles Button2.Click
        ' An empty box falls back to CBA.JFL in the temp folder.
        If txtCommand.Text = "" Then
            txtCommand.Text = GetTempFolder() & "\CBA.JFL"
        End If

        Dim iRes As Integer = StartMasterTemplateConversion(txtCommand.Text)
        MessageBox.Show(iRes.ToString & " Completed")
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False when the template file is missing or the converter returns -1, and True for
    ''' any other result. The caller deletes the source's .mrk file when it gets False.
    ''' </summary>
    Private Function StartSingleFeatureXLSProduction(ByVal sJFL As String, ByVal sJOBCard As String, ByVal sTemplateXLSX As String, ByVal sFinalXLS As String) As Boolean

        If System.IO.File.Exists(sTemplateXLSX) = False Then Return False

        Dim oPELRITO As New pelrito.clsJFLtoIceXLSX
        Dim iRes As Integer = 0

        lblStatus.Text = "Converting To Single Feature Templated XLSX:" & sTemplateXLSX
        pauseForSecs(1.0)
        iRes = oPELRITO.ConvertSingleFeatureJFLtoTemplatedXLS(sJFL, sJOBCard, sFinalXLS, sTemplateXLSX)
        If iRes = -1 Then Return False
        lblStatus.Text = "Complete OK:" & sFinalXLS
        pauseForSecs(1.0)
        Return True


    End Function
    ''' <summary>
    ''' Writes &lt;temp&gt;\&lt;foid&gt;.JFL with the parent line first, then every line whose
    ''' sChildformParentFOID field equals sFoid, then the job card line. For example, with field
    ''' ParentID and FOID 42, each line carrying ParentID 42 is copied. Replace renames every
    ''' "_GEOM" text in the line, values included, to "_CHILDGEOM". The StreamWriter overwrites a
    ''' file left by an earlier feature with the same FOID.
    ''' </summary>
    Private Function MakeSingleAssetJob(ByVal sParentLine As String, ByVal sFoid As String, ByVal sChildformParentFOID As String, ByVal sLines As List(Of String), ByVal sTempFolder As String, ByVal sJobCardLine As String) As String

        Dim sTempJSL As String = sTempFolder & "\" & sFoid & ".JFL"

        Dim oSW As New System.IO.StreamWriter(sTempJSL)

        oSW.WriteLine(sParentLine)

        If sChildformParentFOID <> "" Then
            For Each sLine As String In sLines
                Dim sParentFOID As String = ExtractJSONfield(sChildformParentFOID, sLine)
                If sParentFOID = sFoid Then
                    sLine = sLine.Replace("_GEOM", "_CHILDGEOM")
                    oSW.WriteLine(sLine)
                End If
            Next
        End If

        oSW.WriteLine(sJobCardLine)
        oSW.Close()

        Return sTempJSL
    End Function
    ''' <summary>
    ''' Rebuilds a line as name/value pairs, each followed by a comma, so the result ends with a
    ''' comma. Fields not starting with "_" get "&lt;prefix&gt;!", and any non-empty suffix is
    ''' appended to every field. With class Pipe and suffix 7, "Depth" becomes "Pipe!Depth-7" and
    ''' "_CLASS" becomes "_CLASS-7".
    ''' </summary>
    Private Function PrefixJSONFields(ByVal sLine As String, ByVal sPrefix As String, ByVal sSuffix As String) As String
        Dim sJSON As String = ""
        Dim sFlds As List(Of String) = ExtractJSONFieldNames(sLine)
        For Each sFld As String In sFlds
            Dim sVal As String = ExtractJSONfield(sFld, sLine)
            If sFld.StartsWith("_") = False Then sFld = sPrefix & "!" & sFld
            If sSuffix <> "" Then sFld = sFld & "-" & sSuffix
            sJSON &= mkJSONpair(sFld, sVal) & ","
        Next
        Return sJSON
    End Function
    Private Function CalcSuffix(ByVal sClass As String, ByVal sLines As List(Of String), ByVal icnt As Integer, ByRef iMatch As Integer, ByVal bMatchDown As Boolean, ByVal sMHref As String, ByVal sUpRef As String, ByVal sDnRef As String) As String

        If sClass = "JobCard" Then Return ""
        For j As Integer = 0 To icnt
            Dim sLine As String = sLines(j)
            Dim sClass2 As String = ExtractJSONfield("_CLASS", sLine)
            If sClass2 = sClass Then
                If bMatchDown And sMHref = ExtractJSONfield(sDnRef, sLine) Then
                    iMatch += 1
                End If
                If bMatchDown = False And sMHref = ExtractJSONfield(sUpRef, sLine) Then
                    iMatch += 1
                End If
            End If
        Next
        Return iMatch.ToString
    End Function
    ''' <summary>
    ''' Builds &lt;temp&gt;\&lt;sMHref&gt;.JFL from the parent line, prefixed with its own class and
    ''' given no suffix. Only when both reference field names are non-empty does it add each line
    ''' whose up or down reference equals sMHref, plus job card lines. These are renamed so that
    ''' several connected lines of one class do not collide.
    ''' </summary>
    Private Function MakeSingleAssetJobPipe(ByVal sParentLine As String, ByVal sMHref As String, ByVal sUpRef As String, ByVal sDnRef As String, ByVal sLines As List(Of String), ByVal sTempFolder As String) As String

        Dim sTempJSL As String = sTempFolder & "\" & sMHref & ".JFL"

        Dim oSW As New System.IO.StreamWriter(sTempJSL)
        'need to change all fields in here to start with the classname ...
        sParentLine = PrefixJSONFields(sParentLine, ExtractJSONfield("_CLASS", sParentLine), "")
        oSW.WriteLine(sParentLine)

        If sUpRef <> "" And sDnRef <> "" Then
            Dim icnt As Integer = 0
            For Each sLine As String In sLines
                Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                ' A line with no _CLASS but with a Name field is treated as the job card, the same
                ' rule used in StartSingleFeatureXLSProductionFromFullURL.
                If sClass = "" And ExtractJSONfield("Name", sLine) <> "" Then sClass = "JobCard"
                Dim sUpFOID As String = ExtractJSONfield(sUpRef, sLine)
                Dim sDnFOID As String = ExtractJSONfield(sDnRef, sLine)
                If sUpFOID = sMHref Or sDnFOID = sMHref Or sClass = "JobCard" Then
                    Dim iMatch As Integer = 0
                    Dim bMatchDown As Boolean = False
                    ' When both references equal sMHref, the line is counted as downstream.
                    If sDnFOID = sMHref Then
                        bMatchDown = True
                        iMatch = 6

                    End If
                    Dim sSuffix As String = CalcSuffix(sClass, sLines, icnt, iMatch, bMatchDown, sMHref, sUpRef, sDnRef)
                    sLine = PrefixJSONFields(sLine, sClass, sSuffix)
                    oSW.WriteLine(sLine)
                End If
                ' icnt tracks the current line's index in sLines for CalcSuffix, so it increases
                ' for every line, written or not.
                icnt += 1
            Next
        End If
        oSW.Close()

        Return sTempJSL
    End Function


    ''' <summary>
    ''' GetFullPath collapses ".." segments before the comparison. For example, C:\T with
    ''' C:\T\..\x.JFL resolves to C:\x.JFL and returns False. The added "\" stops C:\T2 from
    ''' counting as inside C:\T. The comparison ignores case.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        Dim sBase As String = IO.Path.GetFullPath(sFolder & "\")
        Dim sFull As String = IO.Path.GetFullPath(sPath)
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies a file one folder up: C:\e\24Aug\A.xlsx is copied to C:\e\A.xlsx.
    ''' </summary>
    Private Sub CopyToParentFolder(ByVal sFile As String)
        Dim sOutFolder As String = System.IO.Path.GetDirectoryName(sFile)
        Dim sSubFolder As String = System.IO.Path.GetDirectoryName(sOutFolder)
        Dim sFile2 As String = sSubFolder & "\" & System.IO.Path.GetFileName(sFile)
        CopyFile(sFile, sFile2)
    End Sub
    ''' <summary>
    ''' A filter starting "-" rejects files containing the rest of the text, and "+" requires it.
    ''' Any other filter always passes. The match is a case-sensitive substring search over the
    ''' whole file, so child lines and the job card count too.
    ''' </summary>
    Private Function DoesSingleMatchFilter(ByVal sTempSingleAssetJSL As String, ByVal sFilter As String) As Boolean

        '19Jul focus on single *+lamp or excluded single: -CONSTRUCTED/CANCELLED
        'so we want to permit/exclude lines in combined jobs, not just individual jobs.
        Dim sJSL As String = System.IO.File.ReadAllText(sTempSingleAssetJSL)

        If sFilter.StartsWith("-") Then
            sFilter = sFilter.Substring(1)
            If sJSL.Contains(sFilter) Then Return False
        ElseIf sFilter.StartsWith("+") Then
            sFilter = sFilter.Substring(1)
            If sJSL.Contains(sFilter) = False Then Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Treats the text after the first character as a comma-separated list. With "-", any listed
    ''' value present excludes the file. With "+", at least one present includes it, so "+Lamp,Pole"
    ''' passes a file containing only "Pole". A filter with neither prefix returns True.
    ''' </summary>
    Private Function DoesSingleMatchFilterNEW(ByVal sTempSingleAssetJSL As String, ByVal sFilter As String) As Boolean
        Dim sJSL As String = System.IO.File.ReadAllText(sTempSingleAssetJSL)
        If sFilter = "" Then Return True
        Dim sFlds() As String = sFilter.Substring(1).Split(",")

        Dim DoInclude As Boolean = True
        If sFilter.StartsWith("+") Then DoInclude = False
        For Each sFld As String In sFlds
            If sFilter.StartsWith("-") Then
                If sJSL.Contains(sFld) Then DoInclude = False
            ElseIf sFilter.StartsWith("+") Then
                If sJSL.Contains(sFld) Then DoInclude = True
            End If
        Next

        Return DoInclude
    End Function
    Private Sub StartSingleFeatureXLSProductionFromFullURL(ByVal sCommand As String)
        'get the XLSTemplate to be used
        'loop through all lines and create Single Feature jobs
        'call the above function

        Dim sJFL As String = getCSVField(1, sCommand, "|")
        ' Command field 1 is the source JFL and field 2 is the export folder that receives each
        ' feature's workbook.
        Dim sXLSFolder As String = getCSVField(2, sCommand, "|")
        Dim sTemp As String = ""
        Dim sXLSTemplate As String = ""
        Dim sChildformParentFOID As String = ""
        Dim sFilter As String = ""
        Dim sXLSFILENAMEFIELD As String = ""
        Dim bPipeLine As Boolean = False

        ' An empty company name selects the temp folder, the forms templates folder and
        ' GetConfigSetting. Otherwise the company's master console folders and settings are used.
        Dim sCompany As String = ExtractMasterCompanyName(sJFL)
        Dim bDoCopyToParent As Boolean = False
        If sCompany = "" Then
            sTemp = GetTempFolder()
            sXLSTemplate = GetMyDaldarixFormsFolder() & "\Templates"
        Else
            sTemp = GetMyMasterConsoleRootFolder(sCompany) & "\Temp"
            If GetConfigSettingMasterConsole(sCompany, "COPYTOPARENT") = "True" Then bDoCopyToParent = True
            sXLSTemplate = GetMyMasterConsoleRootFolder(sCompany) & "\Forms\Templates"
        End If
        ' CreateDirectory does nothing when the folder already exists.
        IO.Directory.CreateDirectory(sTemp)

        Dim sLines As List(Of String) = ReadAllLines(sJFL)

        Dim sJobCARD As String = ""
        For Each sLine As String In sLines
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            If sClass = "" And ExtractJSONfield("Name", sLine) <> "" Then sClass = "JobCard"
            ' The job card is captured as the loop goes, so feature lines that come before it in
            ' the file are processed with an empty or earlier job card.
            If sClass.ToUpper = "JOBCARD" Then sJobCARD = sLine
            If sClass = "" Or sFOID = "" Then Continue For

            Dim sTemplateXLSX As String = sXLSTemplate & "\" & sClass & ".XLSX"
            If System.IO.File.Exists(sTemplateXLSX) = False Then sTemplateXLSX = sXLSTemplate & "\" & sClass & ".XLS"
            ' Classes without a .XLSX or .XLS template of the same name produce no output.
            If System.IO.File.Exists(sTemplateXLSX) = False Then Continue For
            Dim sTempSingleAssetJSL As String = ""
            ' This branch is taken only when there is no company and bPipeLine is set. It groups
            ' lines around the value of the line's RPSSRID field instead of its FOID.
            If sCompany = "" And bPipeLine Then
                sChildformParentFOID = "RPSSRID"
                sFilter = GetConfigSetting("XLSFILTER-" & sClass)
                sXLSFILENAMEFIELD = GetConfigSetting("XLSFILENAMEFIELD")

                'singlelines : in this JFL, loop thru each Up/Dn line, extract the 3 lines combined (MH/Up/Dn) into 1x JFL
                'then process that jfl into an xlsx
                'then if filtered OK, process the final unique xlsx name
                'then if successful,  move this file into a parent folder (same name as the original jfl, prefix S- )
                'then move to the parent folder ..

                'make a test JFL that has just the MH, UP and DN lines in it 
                'start at the upref/dnref makes perfect sense
                Dim sSingleJob As String = ExtractJSONfield(sChildformParentFOID, sLine)
                ' Skips any feature whose field value would resolve the temporary file outside the
                ' temp folder, for example through "..".
                If IsInsideFolder(sTemp, sTemp & "\" & sSingleJob & ".JFL") = False Then Continue For

                sTempSingleAssetJSL = MakeSingleAssetJobPipe(sLine, sSingleJob, "UpRef", "DnRef", sLines, sTemp)

            Else
                'production of singles in master company folders

                'because we have a fairly set jfl structure provided by daldarix 

                sChildformParentFOID = GetConfigSettingMasterConsole(sCompany, "XLSCHILDFORMPARENTFIELD-" & sClass)
                ' The second lookup accepts the key written without the hyphen.
                If sChildformParentFOID = "" Then sChildformParentFOID = GetConfigSettingMasterConsole(sCompany, "XLSCHILDFORMPARENTFIELD" & sClass)

                sFilter = GetConfigSettingMasterConsole(sCompany, "XLSFILTER-" & sClass)
                sXLSFILENAMEFIELD = GetConfigSettingMasterConsole(sCompany, "XLSFILENAMEFIELD")

                ' The FOID names the temporary file, so it is checked the same way before anything
                ' is written.
                If IsInsideFolder(sTemp, sTemp & "\" & sFOID & ".JFL") = False Then Continue For
                sTempSingleAssetJSL = MakeSingleAssetJob(sLine, sFOID, sChildformParentFOID, sLines, sTemp, sJobCARD)
            End If

            If sFilter <> "" And DoesSingleMatchFilter(sTempSingleAssetJSL, sFilter) = False Then Continue For

            ' The output name is the FOID, unless the configured name field is non-empty on this
            ' line. With XLSFILENAMEFIELD=AssetNo and AssetNo "L12", the output is
            ' <folder>\L12.xlsx. Features with equal names share one output path.
            Dim sFinalFileName As String = sFOID
            If sXLSFILENAMEFIELD <> "" Then
                If ExtractJSONfield(sXLSFILENAMEFIELD, sLine) <> "" Then
                    sFinalFileName = ExtractJSONfield(sXLSFILENAMEFIELD, sLine)
                End If
            End If
            Dim sFinalXLSX As String = sXLSFolder & "\" & sFinalFileName & ".xlsx"
            If IsInsideFolder(sXLSFolder, sFinalXLSX) = False Then Continue For
            ' The name field may contain "\", so its subfolder is created. The check above keeps
            ' it inside the export folder.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFinalXLSX))
            If StartSingleFeatureXLSProduction(sTempSingleAssetJSL, sJobCARD, sTemplateXLSX, sFinalXLSX) Then
                If bDoCopyToParent Then
                    CopyToParentFolder(sFinalXLSX)
                End If
            Else
                'if failure, don't create a completed mrk file
                'ie.. the jfl remains in inbox ready for next attempt
                DeleteFile(System.IO.Path.ChangeExtension(sJFL, ".mrk"))
            End If

        Next
    End Sub



    ''' <summary>
    ''' Runs one single-feature conversion on fixed paths with an empty job card, ignores the result
    ''' and closes the form.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As System.EventArgs) Handles Button3.Click

        Dim xlsTemplate As String = "C:\daldarix\MasterConsoleData\Theta DaldaRix\Forms\Templates\Signal Inspection.xls"
        Dim jflPath As String = "C:\daldarix\MasterConsoleData\Theta DaldaRix\TransferQueue\exports\Job123.JFL"
        Dim xlsPath As String = "C:\daldarix\MasterConsoleData\Theta DaldaRix\TransferQueue\exports\MMMdd\Signal ABC.xlsx"
        jflPath = "C:\daldarix\MasterConsoleData\Theta DaldaRix\TransferQueue\Inbox\Alpha1.JFL"
        StartSingleFeatureXLSProduction(jflPath, "", xlsTemplate, xlsPath)
        Me.Close()


    End Sub
#End Region

End Class
