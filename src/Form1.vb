Option Compare Text

Imports System.ComponentModel
Imports System.Net
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Collects every message passed to ReportError during one run; Install clears it at the start,
    ''' and Button4_Click treats an empty result as success and otherwise shows the whole text.
    ''' </summary>
    Public errors As New StringBuilder

    ''' <summary>
    ''' Guards against a second install starting while one is running, because the
    ''' Application.DoEvents call in TransferFileDeep lets button clicks run during a download.
    ''' </summary>
    Public Shared installing As Boolean
    ''' <summary>
    ''' Base address that TransferFileDeep puts in front of every relative name such as "flt2.exe"
    ''' or "melreno.xml"; the environment variable replaces the default when it is set.
    ''' </summary>
    Shared url As String = If(Environment.GetEnvironmentVariable("MELRENO_URL"), "https://downloads.example/release/")

    ''' <summary>
    ''' Clears the read-only attribute first, then buffers the whole download in memory and writes
    ''' the file only when the transfer succeeded, so a failed download leaves any existing file as
    ''' it was.
    ''' </summary>
    Public Function TransferFile(uri As String, targetPath As String) As Boolean
        Try
            FlagAsDeletable(targetPath)
            Dim targetStream As New MemoryStream
            Dim transferred = TransferFileDeep(uri, targetStream)
            If transferred Then
                File.WriteAllBytes(targetPath, targetStream.ToArray())
            End If
            lblProgress.Text = ""
            Return transferred
        Catch ex As Exception
            ReportError(ex.Message)
        End Try

        ' Nothing converts to False for a Boolean return, so any exception reported above yields
        ' False.
        Return Nothing
    End Function
    ''' <summary>
    ''' Closes the caller's stream once the transfer returns; Install can still call ToArray on its
    ''' MemoryStream afterwards, because a MemoryStream keeps its buffer after being closed.
    ''' </summary>
    Public Function TransferFile(uri As String, targetStream As Stream) As Boolean
        Try
            Dim transferred = TransferFileDeep(uri, targetStream)
            targetStream.Close()
            lblProgress.Text = ""
            Return transferred
        Catch ex As Exception
            ReportError(ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' A request that cannot be created returns False silently, while a failed response is recorded
    ''' through ReportError before returning False; read or write exceptions propagate to the
    ''' calling TransferFile overload.
    ''' </summary>
    Public Function TransferFileDeep(uri As String, targetStream As Stream) As Boolean
        Progress(0)
        uri = url & uri
        Dim request As HttpWebRequest = Nothing
        Try
            request = CType(WebRequest.Create(uri), HttpWebRequest)
        Catch ex As Exception
        End Try
        If request Is Nothing Then Return False

        request.Method = "GET"
        Dim response As HttpWebResponse = Nothing
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            ReportError(ex.Message)
        End Try
        If response Is Nothing Then Return False

        Dim totalBytes As Integer = CInt(response.ContentLength)
        Dim responseStream As Stream = response.GetResponseStream()
        ' The array has 10001 elements, but each Read asks for at most 10000 bytes.
        Dim buffer(10000) As Byte
        Dim bytesDone As Integer
        lblProgress.Text = "Downloading file(s)"
        Try
            Do
                Dim count As Integer = responseStream.Read(buffer, 0, 10000)
                If count = 0 Then Exit Do
                bytesDone += count
                ' The / operator yields a Double, so 5000 of 20000 bytes gives 0.25 and a bar
                ' value of 25.
                Progress(bytesDone / totalBytes)
                ' Keeps the form repainting and the progress bar moving between chunks.
                Application.DoEvents()
                targetStream.Write(buffer, 0, count)
            Loop
        Finally
            ' Runs even when Read or Write throws, so the response is released before the
            ' exception reaches TransferFile.
            response.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Maps a fraction from 0 to 1 onto a 0 to 100 bar; CInt rounds to the nearest integer, so
    ''' 0.256 gives 26.
    ''' </summary>
    Private Sub Progress(n As Double)
        ProgressBar1.Value = CInt(n * 100)
    End Sub

    ''' <summary>
    ''' Takes the executable from the shell open command by appending a quote and splitting on
    ''' quotes, so parts(1) is the text between the first two quotes: a command of "C:\A\m.exe" "%1"
    ''' gives C:\A\m.exe. With no quote, parts(1) is empty, File.Exists fails, and "" comes back.
    ''' The path is only set when the file exists, and the version comes from the assembly metadata.
    ''' </summary>
    Private Function GetMeasureVersion(ByRef MeasurePath As String) As String
        Dim key As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Classes\Measure.Document\shell\Open\command", "", ""))
        If String.IsNullOrEmpty(key) Then Return ""

        Dim parts As String() = (key & """").Split(""""c)
        If Not File.Exists(parts(1)) Then
            Return ""
        End If
        MeasurePath = parts(1)
        Dim measureAssembly = AssemblyName.GetAssemblyName(parts(1))
        If measureAssembly Is Nothing Then Return ""

        Return measureAssembly.Version.ToString()
    End Function

    ''' <summary>
    ''' Parses the open command the same way as GetMeasureVersion, but reads the four parts of the
    ''' file version resource and joins them with dots.
    ''' </summary>
    Private Function GetFRVersion(ByRef floorRightPath As String) As String
        Dim key As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Classes\FRCommercial.Document.12.0\shell\open\command", "", ""))
        If String.IsNullOrEmpty(key) Then Return ""

        Dim parts As String() = (key & """").Split(""""c)
        If Not File.Exists(parts(1)) Then
            Return ""
        End If
        floorRightPath = parts(1)
        Dim versionInfo = FileVersionInfo.GetVersionInfo(parts(1))
        If versionInfo Is Nothing Then Return ""

        Return versionInfo.FileMajorPart & "." & versionInfo.FileMinorPart & "." & versionInfo.FileBuildPart & "." & versionInfo.FilePrivatePart

    End Function

    Private Function GetJobRunner() As String
        'HKEY_CLASSES_ROOT\fmp
        'no value
        '    REG_SZ    URL:FMP Protocol
        Dim key As String = CStr(Registry.GetValue("HKEY_CLASSES_ROOT\fmp", "", ""))
        If String.IsNullOrEmpty(key) Then Return ""
        ' Option Compare Text makes this comparison ignore case, and any other value counts as
        ' missing.
        If key = "URL:FMP Protocol" Then
            Return "1"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' An empty path fails File.Exists and returns "", which is how Install handles a derived path
    ''' whose parent program was not found.
    ''' </summary>
    Private Function GetVersion(ByRef filepath As String)
        If Not File.Exists(filepath) Then
            Return ""
        End If
        Dim versionInfo = FileVersionInfo.GetVersionInfo(filepath)
        If versionInfo Is Nothing Then Return ""

        Return versionInfo.FileMajorPart & "." & versionInfo.FileMinorPart & "." & versionInfo.FileBuildPart & "." & versionInfo.FilePrivatePart
    End Function

    Private Sub Button3_Click(sender As Object, e As EventArgs)
        Dim info = FileVersionInfo.GetVersionInfo("C:\FloorRightProjectFolder\FloorRight\src\x64\Commercial Release\flt.exe")
        Dim v = info.ProductVersion
    End Sub

    Public Function MeasureIsRunning() As Boolean
        Dim processes() As Process
        processes = System.Diagnostics.Process.GetProcesses()
        For Each runningProcess As Process In processes
            If runningProcess.ProcessName.Contains("msr6") Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The blank line keeps messages apart when Button4_Click shows them all in TextBox1.
    ''' </summary>
    Public Sub ReportError(s As String)
        errors.AppendLine(s)
        errors.AppendLine("")
    End Sub

    ''' <summary>
    ''' Exceptions that escape Install are added to the same error list as reported problems, so one
    ''' run can show several messages.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If installing Then Exit Sub
        installing = True
        Try
            Install()
        Catch ex As Exception
            ReportError($"The following error occurred: {ex.Message} Verify that you are running this utility as an administrator. You may also need to re-boot your computer.")
        End Try

        If errors.ToString() = "" Then
            TextBox1.Text = "Installation successful"
        Else
            TextBox1.Text = "Some errors occurred in installation. Please correct these are try again:" & vbCrLf & vbCrLf & errors.ToString()
        End If
        ProgressBar1.Value = 0
        installing = False
    End Sub

    ''' <summary>
    ''' Writes four sibling subkeys under the current user hive, each pointing at FMAPI.EXE in
    ''' C:\Pacific\FloorRight with a script file and, for three of them, a data file as parameters.
    ''' Integer arguments are stored as DWORD values and strings as string values.
    ''' </summary>
    Private Sub ApplyRegistryChanges()
        Dim customerKey As String = "HKEY_CURRENT_USER\Software\Saltire Software\FloorRight\Commercial v12.0\Customer"
        ApplyRegistry(customerKey, "current directory", 0)
        ApplyRegistry(customerKey, "data path", "C:\Pacific\FloorRight\customer.asc")
        ApplyRegistry(customerKey, "path relative", 0)
        ApplyRegistry(customerKey, "path", "C:\Pacific\FloorRight\FMAPI.EXE")
        ApplyRegistry(customerKey, "parameters", "C:\Pacific\FloorRight\FR_Customer.fmp12 C:\Pacific\FloorRight\customer.asc")

        Dim exporterKey = "HKEY_CURRENT_USER\Software\Saltire Software\FloorRight\Commercial v12.0\Exporter"
        ApplyRegistry(exporterKey, "current directory", 0)
        ApplyRegistry(exporterKey, "specific directory", "C:\Pacific\FloorRight")
        ApplyRegistry(exporterKey, "path relative", 0)
        ApplyRegistry(exporterKey, "path", "C:\Pacific\FloorRight\FMAPI.EXE")
        ApplyRegistry(exporterKey, "parameters", "C:\Pacific\FloorRight\FR_Export.fmp12")

        Dim importerKey = "HKEY_CURRENT_USER\Software\Saltire Software\FloorRight\Commercial v12.0\Importer"
        ApplyRegistry(importerKey, "current directory", 0)
        ApplyRegistry(importerKey, "data path", "C:\Pacific\FloorRight\ImpData1.dat")
        ApplyRegistry(importerKey, "path relative", 0)
        ApplyRegistry(importerKey, "path", "C:\Pacific\FloorRight\FMAPI.EXE")
        ApplyRegistry(importerKey, "standard format", 1)
        ApplyRegistry(importerKey, "parameters", "C:\Pacific\FloorRight\FR_Import.fmp12 C:\Pacific\FloorRight\ImpData1.dat")

        Dim serviceKey = "HKEY_CURRENT_USER\Software\Saltire Software\FloorRight\Commercial v12.0\Service"
        ApplyRegistry(serviceKey, "current directory", 0)
        ApplyRegistry(serviceKey, "data path", "C:\Pacific\FloorRight\ServImpData1.dat")
        ApplyRegistry(serviceKey, "path relative", 0)
        ApplyRegistry(serviceKey, "path", "C:\Pacific\FloorRight\FMAPI.EXE")
        ApplyRegistry(serviceKey, "standard format", 1)
        ApplyRegistry(serviceKey, "parameters", "C:\Pacific\FloorRight\FR_ServiceImport.fmp12 C:\Pacific\FloorRight\ServImpData1.dat")


    End Sub

    ''' <summary>
    ''' Registry.SetValue creates the key when it does not exist yet.
    ''' </summary>
    Sub ApplyRegistry(key As String, name As String, value As Object)
        Registry.SetValue(key, name, value)
    End Sub

    ''' <summary>
    ''' Downloads the configuration, reads the required versions, then locates the installed
    ''' programs. After that it checks the protocol key and writes registry settings, reports
    ''' version shortfalls, and finally places FMAPI.EXE, flt2.exe and the plugin. Problems are
    ''' collected rather than stopping the run; only a failed configuration download returns early.
    ''' </summary>
    Sub Install()
        TextBox1.Text = ""
        errors.Clear()
        Dim configStream As New MemoryStream
        configStream.Position = 0
        If Not Me.TransferFile("melreno.xml", configStream) Then
            ReportError("Error copying configuration file. Please check your internet connection.")
            Return
        End If
        Dim configXml As String = System.Text.Encoding.UTF8.GetString(configStream.ToArray())
        Dim configDoc As New XmlDocument
        configDoc.LoadXml(configXml)

        ' The first child of the document is used as the root, and each of the four version
        ' elements must be a direct child of it; a missing element makes SelectSingleNode return
        ' Nothing, and the exception lands in Button4_Click.
        Dim root As XmlNode = configDoc.ChildNodes(0)
        Dim requiredMeasureVersion As String = root.SelectSingleNode("requiredMeasureVersion").InnerXml
        Dim requiredFRVersion As String = root.SelectSingleNode("requiredFRVersion").InnerXml
        Dim requiredFLT2Version As String = root.SelectSingleNode("requiredFLT2Version").InnerXml
        Dim requiredPluginVersion As String = root.SelectSingleNode("requiredPluginVersion").InnerXml

        Dim MeasurePath As String = ""
        Dim MeasureVersion As String = GetMeasureVersion(MeasurePath)
        Dim floorRightPath As String = ""
        Dim floorRightVersion As String = GetFRVersion(floorRightPath)

        ' flt2.exe is expected next to the executable found by GetFRVersion, and the plugin in a
        ' Plugins folder next to the one found by GetMeasureVersion; both stay empty when that
        ' executable was not found.
        Dim FLT2Path As String = If(floorRightPath = "", "", Path.GetDirectoryName(floorRightPath) & "\flt2.exe")
        Dim pluginPath As String = If(MeasurePath = "", "", Path.GetDirectoryName(MeasurePath) & "\Plugins\ZenriVio.dll")

        Dim FLT2Version As String = GetVersion(FLT2Path)
        Dim pluginVersion As String = GetVersion(pluginPath)

        If GetJobRunner() = "" Then
            ReportError($"You do not have JobRunner installed.")
        End If

        ' Runs before the version checks, so the settings are written even when a prerequisite is
        ' missing or too old.
        ApplyRegistryChanges()

        ' A positive result means the installed version is older: required "12.1" against
        ' installed "12.0.9" compares 12 with 12, then 1 with 0. An empty installed version counts
        ' as all zeros, which is why the empty case is reported as not installed.
        If CompareVersions(requiredMeasureVersion, MeasureVersion) > 0 Then
            If MeasureVersion = "" Then
                ReportError($"You do not have Measure installed. Please install Measure {requiredMeasureVersion} or higher.")
            Else
                ReportError($"The version of Measure you have installed is not supported. Please update to Measure {requiredMeasureVersion} or higher.")
            End If
        End If

        If CompareVersions(requiredFRVersion, floorRightVersion) > 0 Then
            If floorRightVersion = "" Then
                ReportError($"You do not have FloorRight installed. Please install FloorRight {requiredFRVersion} or higher.")
            Else
                ReportError($"The version of FloorRight you have installed is not supported. Please update to FloorRight {requiredFRVersion} or higher.")
            End If
        End If


        Dim userFixMessage As String = "Please insure that you are running as an administrator. You might also have to reboot your computer."
        Dim pathToFMAPI As String = "C:\Pacific\FloorRight"
        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(pathToFMAPI) Then
            Directory.CreateDirectory(pathToFMAPI)
        End If
        Dim targetFMAPIPath As String = pathToFMAPI & "\FMAPI.EXE"
        ' FMAPI.EXE is only downloaded when absent; an existing copy is never compared or
        ' replaced.
        If Not File.Exists(targetFMAPIPath) Then
            If Not TransferFile("FMAPI.EXE", targetFMAPIPath) Then
                ReportError("Error copying fmapi.exe. " & userFixMessage)
            End If
        End If

        ' flt2.exe is replaced only when its folder is known and the installed copy is older or
        ' absent, since an absent file reads as version "".
        If FLT2Path <> "" AndAlso CompareVersions(requiredFLT2Version, FLT2Version) > 0 Then
            If Not TransferFile("flt2.exe", FLT2Path) Then
                ReportError("Error copying flt2.exe. " & userFixMessage)
            End If
        End If

        ' No plugin write is attempted while a process whose name contains msr6 is running; the
        ' check below then reports it.
        If pluginPath <> "" AndAlso CompareVersions(requiredPluginVersion, pluginVersion) > 0 AndAlso Not MeasureIsRunning() Then
            Dim pluginDir As String = Path.GetDirectoryName(pluginPath)
            If Not My.Computer.FileSystem.DirectoryExists(pluginDir) Then
                My.Computer.FileSystem.CreateDirectory(pluginDir)
            End If
            If Not TransferFile("ZenriVio.dll", pluginPath) Then
                ReportError("Error copying ZenriVio.dll. " & userFixMessage)
            End If
        End If

        ' Checked again after the file steps, so the user is told to close the process whenever it
        ' is running at the end.
        If MeasureIsRunning() Then
            ReportError("Measure is currently running. Please shut it down before continuing")
        End If


    End Sub
    ''' <summary>
    ''' Removes only the ReadOnly bit and keeps every other attribute, so File.WriteAllBytes can
    ''' overwrite the file.
    ''' </summary>
    Private Sub FlagAsDeletable(target As String)
        If File.Exists(target) Then
            Dim attributes = File.GetAttributes(target)
            attributes = attributes And Not FileAttributes.ReadOnly
            File.SetAttributes(target, attributes)

        End If
    End Sub
    Private Sub DeleteFile(target As String)
        If File.Exists(target) Then
            File.Delete(target)
        End If
    End Sub

    ''' <summary>
    ''' Compares the leading dot-separated numbers and recurses on the rest, so missing or
    ''' non-numeric parts count as 0. For "1.2" against "1.2.0", 1 equals 1, 2 equals 2, then ""
    ''' against "0" compares 0 with 0, and the next call gets two empty strings and returns 0. Mid
    ''' past the end returns "", which ends the recursion, and the sign comes from
    ''' Integer.CompareTo.
    ''' </summary>
    Public Shared Function CompareVersions(s1 As String, s2 As String) As Integer
        If s1 = "" And s2 = "" Then Return 0

        Dim n1 As Integer = (s1 & ".").IndexOf(".")
        Dim n2 As Integer = (s2 & ".").IndexOf(".")

        Dim result As Integer = SafeInt32(s1.Substring(0, n1)).CompareTo(SafeInt32(s2.Substring(0, n2)))
        If result = 0 Then
            ' if the first part is equal, compare the rest of the string
            result = CompareVersions(Mid(s1, n1 + 2), Mid(s2, n2 + 2))
        End If

        Return result
    End Function

    ''' <summary>
    ''' CInt throws on an empty or non-numeric string, and this maps that case to 0.
    ''' </summary>
    Public Shared Function SafeInt32(s As String) As Integer
        Try
            Return CInt(s)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Puts the running assembly's version in the window title.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Assem As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim AssemName As AssemblyName = Assem.GetName()
        Dim Ver As System.Version = AssemName.Version
        Me.Text = $"Install Pacific Solution Components for Measure - {Ver.ToString()}"
    End Sub
End Class
