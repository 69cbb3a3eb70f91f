Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' AutoSweeper：查找图纸旁的可疑文件（如acad.lsp），按设置删除或改名为.as0。
''' 设置存于插件键下：ASFiles（以|分隔的文件名或通配符），ASStyle（ASHandleStyle的值）。
''' </summary>
Public Class AutoSweeperClass

    ''' <summary>
    ''' 找到文件后的处理方式
    ''' </summary>
    Public Enum ASHandleStyle
        ''' <summary>删除</summary>
        Delete = 0
        ''' <summary>改名，在文件名后加.as0</summary>
        Rename = 1
    End Enum

    ''' <summary>
    ''' The names are separated by |, and wildcards work because each piece is passed to
    ''' Directory.GetFiles as a search pattern.
    ''' </summary>
    Private Const DefaultASFiles As String = "acad.lsp|acaddoc.lsp|acad.fas|acaddoc.fas|*.vlx"
    Private Const DefaultASStyle As Integer = ASHandleStyle.Rename

    ''' <summary>
    ''' The key is opened writable on every call, and each caller closes it. Registry key names
    ''' ignore case, so this is the same key AboutTab uses.
    ''' </summary>
    Private Shared Function AppKey() As RegistryKey
        Return My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll", True)
    End Function

    ''' <summary>
    ''' 要查找的文件；尚无设置时写入默认值。
    ''' </summary>
    Public Shared Function GetASFile() As String()
        Dim ReG As RegistryKey = AppKey()
        ' The first read writes the default, so the setting exists from then on.
        If ReG.GetValue("ASFiles") Is Nothing Then ReG.SetValue("ASFiles", DefaultASFiles)
        Dim S As String = CStr(ReG.GetValue("ASFiles"))
        ReG.Close()
        ' Empty pieces are dropped, so "a||b|" yields two patterns.
        Return S.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' 处理方式；尚无设置时写入默认值（改名）。
    ''' </summary>
    Public Shared Function GetASStyle() As ASHandleStyle
        Dim ReG As RegistryKey = AppKey()
        If ReG.GetValue("ASStyle") Is Nothing Then ReG.SetValue("ASStyle", DefaultASStyle, RegistryValueKind.DWord)
        Dim V As Integer = CInt(ReG.GetValue("ASStyle"))
        ReG.Close()
        Return CType(V, ASHandleStyle)
    End Function

    ''' <summary>
    ''' P为文件夹时查找其中，为图纸路径时查找其所在文件夹。按Com.ASHStyle处理找到的文件。
    ''' 返回(0)已处理的文件，(1)无法处理的文件，每个一行。
    ''' </summary>
    Public Shared Function FindFileAndTryDel(ByVal P As String, ByVal Files() As String) As String()
        Dim Done As String = "", Fail As String = ""
        Dim Folder As String = P
        ' A path that is not an existing folder is treated as a file, so "D:\a\b.dwg" searches
        ' "D:\a".
        If Not Directory.Exists(Folder) Then Folder = Directory.GetParent(P).FullName
        For Each Pat As String In Files
            Dim Found() As String = New String() {}
            Try
                ' A bad pattern or an unreadable folder leaves Found empty, and that pattern is
                ' skipped.
                Found = Directory.GetFiles(Folder, Pat, SearchOption.TopDirectoryOnly)
            Catch ex As Exception
            End Try
            For Each F As String In Found
                Try
                    ' This uses the value cached in Com.ASHStyle rather than reading the registry.
                    ' Any value other than Delete renames.
                    If Com.ASHStyle = ASHandleStyle.Delete Then
                        File.Delete(F)
                    Else
                        ' 旧的.as0被新找到的文件替换
                        If File.Exists(F & ".as0") Then File.Delete(F & ".as0")
                        File.Move(F, F & ".as0")
                    End If
                    ' Every path ends with vbLf, so an empty string means no files.
                    Done &= F & vbLf
                Catch ex As Exception
                    Fail &= F & vbLf
                End Try
            Next
        Next
        Return New String() {Done, Fail}
    End Function

End Class
