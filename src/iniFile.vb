' Keeps an INI-style configuration file in memory as a dictionary of sections, each holding a
' dictionary of key/value items, both keyed by upper-cased names so lookups ignore case. The
' parameterless constructor may read Application.ini first to find the real file path, then
' LoadFromFile parses the chosen file. Reads go through the default Config property, and every
' assignment through it rewrites the whole file with SaveToFile. Lines starting with an apostrophe
' are kept as remarks on the next section or key and are written back above it.
Option Explicit On
Option Strict On
Imports System.Windows.Forms

''' <summary> 2006-4-18 : 简单的Ini文件操作类，文件存放在应用程序所在的目录下，以Application.ini为文件名。
''' 同时记载了ini文件的路径：如CONFIG.AppIni=d:\Test\Config.ini
''' 用法：To Read or Write application config
''' inifile.config(section,keyname)=value
''' 如：inifile.config("sysinfo","applicationini")=d:\test\config.ini'
''' 这里，applicationini保存了ini文件的路径。</summary>
Public Class IniFile
    Private SectionList As New Dictionary(Of String, iniSection)
    Private mIniFile As String
    ''' <summary>
    ''' CurSection and CurItem are scratch state shared by loading, saving and Config; SaveToFile's
    ''' loop also assigns into CurSection.
    ''' </summary>
    Private CurSection As iniSection
    Private CurItem As iniItem

    Class iniSection : Inherits iniBase
        '   添加一个字典表
        Friend Itemlist As New Dictionary(Of String, iniItem)

        ReadOnly Property Items() As Dictionary(Of String, iniItem)
            Get
                Return Itemlist
            End Get
        End Property

        ''' <summary>
        ''' A loaded Remark already ends with a line break, so this adds a blank line after it;
        ''' blank lines are skipped on load, so the remark survives a reload.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim ss As String = Nothing
            If Remark.Length > 0 Then
                ss = Remark & vbCrLf
            End If
            ' Name keeps the case it had in the file, but sections created by the Config setter
            ' carry the upper-cased name, so their headers are written in capitals.
            ss &= "[" & Name & "]" & vbCrLf
            Dim m As iniItem
            For Each m In Itemlist.Values
                ss &= m.ToString()
            Next
            Return ss
        End Function

        Sub New(ByVal sName As String)
            Name = sName
        End Sub
    End Class

    Class iniItem : Inherits iniBase
        Sub New(ByVal sName As String)
            Name = sName
        End Sub
        Public Value As String

        Public Overrides Function ToString() As String
            Dim ss As String = Nothing
            If Remark.Length > 0 Then
                ss = Remark & vbCrLf
            End If
            ' A Value of Nothing is written as an empty string after "=".
            Return ss & Name & "=" & Value & vbCrLf
        End Function
    End Class

    MustInherit Class iniBase
        Public Remark As String = String.Empty
        Public Name As String = String.Empty
    End Class

    Sub New()
        '   添加缺省应用程序的配置文件
        Dim ss As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\Application.ini"
        If System.IO.File.Exists(ss) Then
            mIniFile = ss
            LoadFromFile()
            ' If Application.ini has no CONFIG/AppIni key, Config returns "" and the code falls
            ' back to the executable's own .ini file.
            ss = Config("CONFIG", "AppIni")
            If ss.Length = 0 Then
                ss = System.IO.Path.ChangeExtension(Application.ExecutablePath, "ini")
            End If
        Else
            '   Application.ini文件不存在，使用app命名的ini
            ss = System.IO.Path.ChangeExtension(Application.ExecutablePath, "ini")
        End If
        ' The second LoadFromFile calls reset, so nothing loaded from Application.ini stays in
        ' memory unless it is itself the chosen file; with AppIni=d:\test\config.ini, only that
        ' file's contents remain.
        mIniFile = ss
        LoadFromFile()
    End Sub

    Public Sub Save()
        SaveToFile()
    End Sub

    Private Sub reset()
        SectionList.Clear()
        CurSection = Nothing
        CurItem = Nothing
    End Sub

    Private Sub SaveToFile()
        ' The False argument truncates the file, so the file holds exactly the sections in memory.
        Using writer As System.IO.TextWriter = New System.IO.StreamWriter(mIniFile, False)
            For Each CurSection In SectionList.Values
                writer.WriteLine(CurSection.ToString())   ' Write a new line of text.
            Next
            writer.Close()
        End Using
    End Sub

    Private Sub LoadFromFile()
        ' Clearing first keeps a reload from mixing old and new entries or throwing on duplicate
        ' keys.
        reset()
        If System.IO.File.Exists(mIniFile) Then
            Using reader As System.IO.TextReader = New System.IO.StreamReader(mIniFile)

                '   Read one line.
                Dim line As String = reader.ReadLine()
                Dim PreviewRemark As String = ""
                While Not line Is Nothing
                    line = line.Trim()
                    If line.Length > 0 Then
                        ' Remark lines accumulate until a section or key takes them; remarks after
                        ' the last entry are dropped.
                        If line.StartsWith("'") Then
                            '   记忆**
                            PreviewRemark &= line & vbCrLf
                        ElseIf line.StartsWith("[") Then
                            '   开始一段，全部，配置，等
                            CurSection = New iniSection(line.Substring(1, line.Length - 2))
                            CurSection.Remark = PreviewRemark
                            PreviewRemark = ""
                            ' A second header with the same name in any case, such as [Main] and
                            ' [MAIN], makes Add throw.
                            SectionList.Add(CurSection.Name.ToUpper, CurSection)
                        ElseIf line.IndexOf("=") > 0 Then
                            CurItem = New iniItem(line.Substring(0, line.IndexOf("=")))
                            CurItem.Remark = PreviewRemark
                            PreviewRemark = ""
                            CurItem.Value = line.Substring(line.IndexOf("=") + 1)
                            ' A key belongs to the most recent section above it, and a key above
                            ' every header to a section with an empty name. A key repeated
                            ' within one section makes Add throw.
                            If CurSection Is Nothing Then
                                CurSection = New iniSection("")
                                SectionList.Add("", CurSection)
                            End If
                            CurSection.Itemlist.Add(CurItem.Name.ToUpper, CurItem)
                        End If
                    End If
                    '   Read the next line.
                    line = reader.ReadLine()
                End While
                reader.Close()
            End Using
        End If

    End Sub

    Public ReadOnly Property Sections() As Dictionary(Of String, iniSection).ValueCollection
        Get
            Return SectionList.Values
        End Get
    End Property

    Default Public Property Config(ByVal Section As String, ByVal Name As String) As String
        Get
            ' A missing section or key yields "" rather than Nothing.
            Dim result As String = ""
            Section = Section.ToUpper
            Name = Name.ToUpper
            If SectionList.ContainsKey(Section) Then
                CurSection = SectionList.Item(Section)
                If CurSection.Itemlist.ContainsKey(Name) Then
                    result = CurSection.Itemlist.Item(Name).Value
                End If
            End If
            Return result
        End Get
        Set(ByVal value As String)
            Section = Section.ToUpper
            Name = Name.ToUpper
            If SectionList.ContainsKey(Section) Then
                CurSection = SectionList.Item(Section)
            Else
                CurSection = New iniSection(Section)
                SectionList.Add(Section, CurSection)
            End If
            If Not CurSection.Itemlist.ContainsKey(Name) Then
                CurItem = New iniItem(Name)
                CurSection.Itemlist.Add(Name, CurItem)
            End If
            CurSection.Itemlist.Item(Name).Value = value
            ' Each assignment rewrites the whole file immediately.
            SaveToFile()
        End Set
    End Property

    ''' <summary>
    ''' If the given file does not exist, the configuration starts empty, and the first Config
    ''' assignment creates the file.
    ''' </summary>
    Sub New(ByVal INIFile As String)
        mIniFile = INIFile
        LoadFromFile()
    End Sub
End Class
