' The Install job through Form1, with the stand-ins that stubs/run makes ready. Tests put back what they change.
' The tests share the registry and Form1's Shared state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every check drives the real Install button on a live Form1, so any registry change it makes must
''' be undone before the next click.
''' </summary>
Public Class InstallTests
    Const MeasureKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Classes\Measure.Document\shell\Open\command"
    Const FloorRightKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Classes\FRCommercial.Document.12.0\shell\open\command"
    Const JobRunnerKey As String = "HKEY_CLASSES_ROOT\fmp"

    ' Clicks Install on a shown Form1 after change, puts things back with undo, and gives the text box's text.
    Private Shared Function ClickInstall(Optional change As Action = Nothing, Optional undo As Action = Nothing) As String
        Using form As New Form1()
            form.Show()
            ' The change runs after Show, so only the click sees it and not the form's load.
            change?.Invoke()
            Try
                CType(form.Controls.Find("Button4", True)(0), Button).PerformClick()
            Finally
                ' Undo sits in Finally, so the registry and the fields are put back even when the
                ' click throws.
                undo?.Invoke()
            End Try
            Return form.Controls.Find("TextBox1", True)(0).Text
        End Using
    End Function

    ''' <summary>
    ''' The default value holds a quoted command line. For "C:\A\msr6.exe" "%1", item 1 of the split
    ''' is C:\A\msr6.exe, giving C:\A.
    ''' </summary>
    Private Shared Function RegisteredFolder(key As String) As String
        Return Path.GetDirectoryName(CStr(Registry.GetValue(key, "", "")).Split(""""c)(1))
    End Function

    <Fact>
    Public Sub InstallDownloadsTheComponentsOnceAndWritesFloorRightSettings()
        ' Deleting the three files first means the first click must fetch each one.
        Dim files = {"C:\Pacific\FloorRight\FMAPI.EXE", RegisteredFolder(FloorRightKey) & "\flt2.exe", RegisteredFolder(MeasureKey) & "\Plugins\ZenriVio.dll"}
        For Each file In files
            IO.File.Delete(file)
        Next

        Assert.Equal("Installation successful", ClickInstall())
        For Each file In files
            Assert.True(IO.File.Exists(file), file)
        Next
        Assert.Equal(files(0), Registry.GetValue("HKEY_CURRENT_USER\Software\Saltire Software\FloorRight\Commercial v12.0\Customer", "path", Nothing))

        ' The second click must leave every write time unchanged, which shows that files already
        ' present are not fetched again.
        Dim written = files.Select(AddressOf IO.File.GetLastWriteTimeUtc).ToArray()
        Assert.Equal("Installation successful", ClickInstall())
        Assert.Equal(written, files.Select(AddressOf IO.File.GetLastWriteTimeUtc).ToArray())
    End Sub

    <Fact>
    Public Sub InstallReportsWhatStandsInTheWay()
        ' The url field is private and Shared, so it is reached by reflection. Port 1 on loopback
        ' refuses the connection, so the download fails.
        Dim urlField = GetType(Form1).GetField("url", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim url = urlField.GetValue(Nothing)
        Assert.Contains("Error copying configuration file. Please check your internet connection.",
                        ClickInstall(Sub() urlField.SetValue(Nothing, "http://127.0.0.1:1/"), Sub() urlField.SetValue(Nothing, url)))

        Dim measure = Registry.GetValue(MeasureKey, "", "")
        Dim floorRight = Registry.GetValue(FloorRightKey, "", "")
        ' Registered as the open command, this points the version check at the test assembly
        ' itself, which the click must report as unsupported.
        Dim olderProgram = $"""{GetType(Form1).Assembly.Location}"" ""%1"""
        Assert.Contains("The version of Measure you have installed is not supported.",
                        ClickInstall(Sub() Registry.SetValue(MeasureKey, "", olderProgram), Sub() Registry.SetValue(MeasureKey, "", measure)))

        ' A missing Measure command and an unsupported FloorRight are both reported in one click,
        ' and neither ends in the general error message.
        Dim measureMissing = ClickInstall(Sub()
                                              Registry.SetValue(MeasureKey, "", "")
                                              Registry.SetValue(FloorRightKey, "", olderProgram)
                                          End Sub,
                                          Sub()
                                              Registry.SetValue(MeasureKey, "", measure)
                                              Registry.SetValue(FloorRightKey, "", floorRight)
                                          End Sub)
        Assert.Contains("You do not have Measure installed.", measureMissing)
        Assert.Contains("The version of FloorRight you have installed is not supported.", measureMissing)
        Assert.DoesNotContain("The following error occurred", measureMissing)

        Assert.Contains("You do not have JobRunner installed.",
                        ClickInstall(Sub() Registry.SetValue(JobRunnerKey, "", ""), Sub() Registry.SetValue(JobRunnerKey, "", "URL:FMP Protocol")))

        Dim msr6 = Path.Combine(Path.GetTempPath(), "msr6")
        ' Copying sleep under the name msr6 keeps a process of that name alive for 60 seconds
        ' during the click. Undo kills it afterwards.
        File.Copy("/bin/sleep", msr6, True)
        Using running = Process.Start(msr6, "60")
            Assert.Contains("Measure is currently running.", ClickInstall(undo:=AddressOf running.Kill))
        End Using
    End Sub

    <Fact>
    Public Sub CompareVersionsComparesPartByPartNumerically()
        Assert.Equal(1, Form1.CompareVersions("1.10", "1.2"))
        Assert.Equal(-1, Form1.CompareVersions("12.0.4.9", "12.0.5"))
        Assert.Equal(0, Form1.CompareVersions("6.2", "6.2.0.0"))
        Assert.Equal(1, Form1.CompareVersions("6.2", ""))
    End Sub
End Class
