''' <summary>
''' Shared helpers of the converter: folders and settings of the desktop install and of the
''' master console, and reading of JFL lines (one JSON object a line).
''' </summary>
Public Module modGeneral

    ''' <summary>Waits dSecs seconds while the form keeps painting.</summary>
    Public Sub pauseForSecs(ByVal dSecs As Double)
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        While oWatch.Elapsed.TotalSeconds < dSecs
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>The system temp folder without its trailing separator.</summary>
    Public Function GetTempFolder() As String
        Return IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar, "\"c)
    End Function

    ''' <summary>Field iField (0-based) of sText split on sDelim; "" when there is no such field.</summary>
    Public Function getCSVField(ByVal iField As Integer, ByVal sText As String, ByVal sDelim As String) As String
        Dim sFlds() As String = Split(sText, sDelim)
        If iField < 0 Or iField >= sFlds.Length Then Return ""
        Return sFlds(iField)
    End Function

    ''' <summary>
    ''' The top-level pairs of a JFL line, in order: a JSON object, or its pairs without braces and
    ''' with a trailing comma. Strings are unescaped; other values come back as written. A blank or
    ''' unreadable line gives no pairs.
    ''' </summary>
    Friend Function ReadJSONPairs(ByVal sLine As String) As List(Of KeyValuePair(Of String, String))
        Dim oPairs As New List(Of KeyValuePair(Of String, String))
        Dim sText As String = If(sLine, "").Trim()
        If sText = "" Then Return oPairs
        If sText.StartsWith("{") = False Then sText = "{" & sText.TrimEnd(","c) & "}"
        Try
            Dim oReader As New Newtonsoft.Json.JsonTextReader(New IO.StringReader(sText))
            oReader.DateParseHandling = Newtonsoft.Json.DateParseHandling.None
            oReader.FloatParseHandling = Newtonsoft.Json.FloatParseHandling.Decimal
            If oReader.Read() = False OrElse oReader.TokenType <> Newtonsoft.Json.JsonToken.StartObject Then Return New List(Of KeyValuePair(Of String, String))
            While oReader.Read() AndAlso oReader.TokenType = Newtonsoft.Json.JsonToken.PropertyName
                Dim sName As String = oReader.Value.ToString()
                oReader.Read()
                Dim sValue As String
                Select Case oReader.TokenType
                    Case Newtonsoft.Json.JsonToken.String : sValue = oReader.Value.ToString()
                    Case Newtonsoft.Json.JsonToken.Null : sValue = ""
                    Case Else : sValue = Newtonsoft.Json.Linq.JToken.ReadFrom(oReader).ToString(Newtonsoft.Json.Formatting.None)
                End Select
                oPairs.Add(New KeyValuePair(Of String, String)(sName, sValue))
            End While
        Catch ex As Newtonsoft.Json.JsonException
            Return New List(Of KeyValuePair(Of String, String))
        End Try
        Return oPairs
    End Function

    ''' <summary>The value of a top-level field of a JFL line; "" when it is missing.</summary>
    Public Function ExtractJSONfield(ByVal sField As String, ByVal sLine As String) As String
        For Each oPair As KeyValuePair(Of String, String) In ReadJSONPairs(sLine)
            If oPair.Key = sField Then Return oPair.Value
        Next
        Return ""
    End Function

    ''' <summary>The top-level field names of a JFL line, in order.</summary>
    Public Function ExtractJSONFieldNames(ByVal sLine As String) As List(Of String)
        Return ReadJSONPairs(sLine).Select(Function(oPair) oPair.Key).ToList()
    End Function

    ''' <summary>"name":"value", both JSON-escaped.</summary>
    Public Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return Newtonsoft.Json.JsonConvert.ToString(sName) & ":" & Newtonsoft.Json.JsonConvert.ToString(sValue)
    End Function

    ''' <summary>The file's lines; an empty list when the file does not exist.</summary>
    Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
        If IO.File.Exists(sFile) = False Then Return New List(Of String)
        Return IO.File.ReadAllLines(sFile).ToList()
    End Function

    Public Sub CopyFile(ByVal sFrom As String, ByVal sTo As String)
        IO.File.Copy(sFrom, sTo, True)
    End Sub

    Public Sub DeleteFile(ByVal sFile As String)
        If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
    End Sub

    ''' <summary>The forms folder of the desktop install: My Documents\Daldarix\DesktopData\Forms.</summary>
    Public Function GetMyDaldarixFormsFolder() As String
        Return GetDesktopDataFolder() & "\Forms"
    End Function

    Private Function GetDesktopDataFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix\DesktopData"
    End Function

    ''' <summary>A path under the forms folder; sRelative starts with "\".</summary>
    Public Function GetFormFilePath(ByVal sRelative As String) As String
        Return GetMyDaldarixFormsFolder() & sRelative
    End Function

    ''' <summary>A general setting: KEY=VALUE lines of DesktopData\Config.txt; "" when missing.</summary>
    Public Function GetConfigSetting(ByVal sKey As String) As String
        Return ReadConfigFile(GetDesktopDataFolder() & "\Config.txt", sKey)
    End Function

    Private Function ReadConfigFile(ByVal sFile As String, ByVal sKey As String) As String
        For Each sLine As String In ReadAllLines(sFile)
            Dim iEq As Integer = sLine.IndexOf("=")
            If iEq > 0 AndAlso String.Equals(sLine.Substring(0, iEq).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                Return sLine.Substring(iEq + 1).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The folder name that follows a MasterConsoleData folder in the job's path; "" when the path
    ''' has none.
    ''' </summary>
    Public Function ExtractMasterCompanyName(ByVal sJFL As String) As String
        Dim sParts() As String = sJFL.Split("\"c, "/"c)
        For i As Integer = 0 To sParts.Length - 3
            If String.Equals(sParts(i), "MasterConsoleData", StringComparison.OrdinalIgnoreCase) Then Return sParts(i + 1)
        Next
        Return ""
    End Function

    ''' <summary>The company's folder under the MASTERCONSOLEDATA setting (C:\daldarix\MasterConsoleData when unset).</summary>
    Public Function GetMyMasterConsoleRootFolder(ByVal sCompany As String) As String
        Dim sRoot As String = GetConfigSetting("MASTERCONSOLEDATA")
        If sRoot = "" Then sRoot = "C:\daldarix\MasterConsoleData"
        Return sRoot & "\" & sCompany
    End Function

    ''' <summary>A setting of the company's Config.txt; with no company, the general setting.</summary>
    Public Function GetConfigSettingMasterConsole(ByVal sCompany As String, ByVal sKey As String) As String
        If sCompany = "" Then Return GetConfigSetting(sKey)
        Return ReadConfigFile(GetMyMasterConsoleRootFolder(sCompany) & "\Config.txt", sKey)
    End Function

End Module
