' Stand-in for the outside programs that MelreNo checks and downloads: Measure (msr6.exe), FloorRight (flt.exe),
' flt2.exe, FMAPI.EXE and the ZenriVio.dll plug-in. stubs/run builds it once per name and version, so that
' AssemblyName.GetAssemblyName and FileVersionInfo read real versions from it.
' Given a registry key, a value name and a value, it writes them, as the installer of the program it stands for would.
Module Program
    Sub Main(args As String())
        If args.Length = 3 Then Microsoft.Win32.Registry.SetValue(args(0), args(1), args(2))
    End Sub
End Module
