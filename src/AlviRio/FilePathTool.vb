Namespace AlviRio
Public Class FilePathTool
    Public Enum RelativePathFormat
        Dot
    End Enum

    Public Shared Function PathIsRelative(ByVal path As String) As Boolean
        Return Not IO.Path.IsPathRooted(path)
    End Function

    ''' <summary>
    ''' A path on another root is returned as it is. Dot puts "." and the separator before a path
    ''' that does not start with "..".
    ''' </summary>
    Public Shared Function FixPath2Relative(ByVal path As String, ByVal folder As String, ByVal format As RelativePathFormat) As String
        If path = "" OrElse PathIsRelative(path) Then Return path
        Dim sep As Char = IO.Path.DirectorySeparatorChar
        ' On a system whose separator is a backslash, parts compare ignoring case; elsewhere they
        ' must match exactly.
        Dim cmp As StringComparison = If(sep = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim a() As String = IO.Path.GetFullPath(folder).TrimEnd(sep).Split(sep)
        Dim b() As String = IO.Path.GetFullPath(path).Split(sep)
        Dim i As Integer
        ' The loop stops before b's last part, so the file name is never matched away and at least
        ' one part stays in the result.
        While i < a.Length AndAlso i < b.Length - 1 AndAlso String.Equals(a(i), b(i), cmp)
            i += 1
        End While
        If i = 0 Then Return path
        ' Example: folder C:\a\b and path C:\a\c\f.txt share C: and a (i = 2), so one .. for the
        ' leftover b, then c and f.txt, giving ..\c\f.txt.
        Dim rel As String = String.Join(sep, Enumerable.Repeat("..", a.Length - i).Concat(b.Skip(i)))
        ' Folder C:\a with path C:\a\f.txt leaves just f.txt, which Dot turns into .\f.txt.
        If format = RelativePathFormat.Dot AndAlso Not rel.StartsWith("..") Then rel = "." & sep & rel
        Return rel
    End Function

    Public Shared Function FixPath2Abs(ByVal path As String, ByVal folder As String) As String
        If IO.Path.IsPathRooted(path) Then Return path
        Return IO.Path.GetFullPath(IO.Path.Combine(folder, path))
    End Function
End Class
End Namespace
