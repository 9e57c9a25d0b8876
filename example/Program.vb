''' <summary>Opens the application's default INI file: with "section key value" it assigns the value,
''' with "section key" it prints it, then it lists every section.</summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim ini As New IniFile()
        If args.Length >= 3 Then
            ini.Config(args(0), args(1)) = args(2)
        End If
        If args.Length >= 2 Then
            Console.WriteLine(ini.Config(args(0), args(1)))
        End If
        For Each section As IniFile.iniSection In ini.Sections
            Console.Write(section.ToString())
        Next
    End Sub
End Module
