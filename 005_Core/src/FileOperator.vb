Imports System.IO
Imports System.Text

Namespace Extend

    ''' <summary>File and path helpers. Paths may use "\" or "/" whatever the platform.</summary>
    Public Module FileOperator

#Region "Paths"
        ''' <summary>
        ''' Both separators are honoured on every platform, so a Windows-style path splits the same
        ''' way elsewhere; TrimEnd and LastIndexOfAny below share this array.
        ''' </summary>
        Private ReadOnly mSeparators As Char() = {"\"c, "/"c}

        ''' <summary>The file name without folder and extension: "...\ABCD07_2019.DB" gives "ABCD07_2019".</summary>
        Public Function GetFileNameWOExt(ByVal FilePath As String) As String
            ' Trailing separators are dropped first, so "C:\Data\" yields "Data" instead of an
            ' empty name; Nothing is treated as "".
            Dim s As String = If(FilePath, "").TrimEnd(mSeparators)
            ' With no separator, LastIndexOfAny gives -1 and the +1 keeps the whole string.
            s = s.Substring(s.LastIndexOfAny(mSeparators) + 1)
            Dim i As Integer = s.LastIndexOf("."c)
            ' Only the last dot counts ("a.b.DB" gives "a.b"), and i > 0 keeps a leading dot, so
            ' ".ini" stays ".ini".
            Return If(i > 0, s.Substring(0, i), s)
        End Function

        ''' <summary>The folder holding the file, without a trailing separator; "" for "".</summary>
        Public Function GetParentPath(ByVal FilePath As String) As String
            Dim s As String = If(FilePath, "").TrimEnd(mSeparators)
            ' Example: "C:\Data\x.DB" finds its last "\" at 7 and returns "C:\Data"; "x.DB" has
            ' none and gives "".
            Dim i As Integer = s.LastIndexOfAny(mSeparators)
            If i < 0 Then Return ""
            ' A separator at position 0 means a rooted path such as "/x", whose parent is the root
            ' "/" rather than "".
            If i = 0 Then Return s.Substring(0, 1)
            Return s.Substring(0, i)
        End Function

        ''' <summary>The last part of the path without its separators and extension: a file is named after itself.</summary>
        Public Function GetPathWithOutSeparator(ByVal FilePath As String) As String
            Return GetFileNameWOExt(FilePath)
        End Function

        ''' <summary>Full paths of the files in Folder that match Pattern; empty when there are none.</summary>
        Public Function FindFiles(ByVal Folder As String, ByVal Pattern As String) As ArrayList
            Dim lst As New ArrayList
            ' A missing or empty folder gives an empty list instead of the exception
            ' Directory.GetFiles would raise.
            If String.IsNullOrEmpty(Folder) OrElse Not Directory.Exists(Folder) Then Return lst
            lst.AddRange(Directory.GetFiles(Folder, Pattern))
            Return lst
        End Function

        Public Sub CreateDir(ByVal Folder As String)
            ' An existing folder is left as it is, and any missing parent folders are created too.
            Directory.CreateDirectory(Folder)
        End Sub
#End Region

#Region "INI files"
        ''' <summary>Value of Key in Section of the INI file (both without regard to case); "" when missing.</summary>
        Public Function ReadProFile(ByVal IniFile As String, ByVal Section As String, ByVal Key As String) As String
            If String.IsNullOrEmpty(IniFile) OrElse Not File.Exists(IniFile) Then Return ""
            Dim inSection As Boolean = False
            ' Lines are scanned in order, so the first matching key inside the section wins.
            For Each raw As String In File.ReadAllLines(IniFile, Encoding.Default)
                Dim line As String = raw.Trim
                If line.StartsWith("[") AndAlso line.Contains("]") Then
                    ' Each header line resets inSection, so keys match only between the wanted
                    ' header and the next one; "[ Main ]" matches "Main" after Trim.
                    inSection = String.Equals(line.Substring(1, line.IndexOf("]"c) - 1).Trim, Section, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    ' Only the first "=" splits the line, so "Path=a=b" yields "a=b".
                    Dim i As Integer = line.IndexOf("="c)
                    If String.Equals(line.Substring(0, i).Trim, Key, StringComparison.OrdinalIgnoreCase) Then
                        ' Quotes around the value are removed after trimming: Key = "C:\x" gives
                        ' C:\x.
                        Return line.Substring(i + 1).Trim.Trim(""""c)
                    End If
                End If
            Next
            Return ""
        End Function
#End Region

#Region "Shortcuts"
        ''' <summary>The target path stored in a Windows .lnk file (its own binary format); "" when there is none.</summary>
        Public Function GetShortcutPath(ByVal LnkFile As String) As String
            Try
                If String.IsNullOrEmpty(LnkFile) OrElse Not File.Exists(LnkFile) Then Return ""
                ' The whole file is read at once; an offset that runs past the array throws and
                ' lands in the Catch, which returns "".
                Dim b As Byte() = File.ReadAllBytes(LnkFile)
                ' ShellLinkHeader: size 0x4C, then the class id 00021401-0000-0000-C000-000000000046.
                If b.Length < &H4C OrElse BitConverter.ToInt32(b, 0) <> &H4C Then Return ""
                ' These flag bits decide which optional blocks follow the header, and so where pos
                ' must point.
                Dim flags As Integer = BitConverter.ToInt32(b, &H14)
                Dim pos As Integer = &H4C
                ' The ID list is skipped by its 2-byte size field plus the size it holds.
                If (flags And &H1) <> 0 Then pos += 2 + BitConverter.ToUInt16(b, pos)       ' HasLinkTargetIDList
                If (flags And &H2) <> 0 Then                                                   ' HasLinkInfo
                    ' Offsets read inside LinkInfo are relative to its start, kept in info.
                    Dim info As Integer = pos
                    Dim headerSize As Integer = BitConverter.ToInt32(b, info + 4)
                    Dim infoFlags As Integer = BitConverter.ToInt32(b, info + 8)
                    Dim suffix As String = ""
                    ' Unicode offsets are read only when the header is long enough to hold them;
                    ' otherwise, or when empty, the ANSI copy is used.
                    If headerSize >= &H24 Then suffix = ReadUnicodeZ(b, info + BitConverter.ToInt32(b, info + &H20))
                    If suffix = "" Then suffix = ReadAnsiZ(b, info + BitConverter.ToInt32(b, info + &H18))
                    If (infoFlags And &H1) <> 0 Then                                           ' VolumeIDAndLocalBasePath
                        Dim basePath As String = ""
                        If headerSize >= &H24 Then basePath = ReadUnicodeZ(b, info + BitConverter.ToInt32(b, info + &H1C))
                        If basePath = "" Then basePath = ReadAnsiZ(b, info + BitConverter.ToInt32(b, info + &H10))
                        Return JoinPath(basePath, suffix)
                    End If
                    If (infoFlags And &H2) <> 0 Then                                           ' CommonNetworkRelativeLinkAndPathSuffix
                        Dim net As Integer = info + BitConverter.ToInt32(b, info + &H14)
                        Return JoinPath(ReadAnsiZ(b, net + BitConverter.ToInt32(b, net + 8)), suffix)
                    End If
                    ' With neither location flag set, the whole LinkInfo is skipped by its size,
                    ' so StringData parsing starts after it.
                    pos += BitConverter.ToInt32(b, info)
                End If
                ' No LinkInfo: the relative path in StringData, taken from the folder of the .lnk.
                Dim unicode As Boolean = (flags And &H80) <> 0
                ' Lengths count characters, so Unicode doubles them: 10 characters advance pos by
                ' 2 + 20 bytes.
                If (flags And &H4) <> 0 Then pos += 2 + BitConverter.ToUInt16(b, pos) * If(unicode, 2, 1)   ' NAME_STRING
                If (flags And &H8) <> 0 Then                                                                   ' RELATIVE_PATH
                    Dim n As Integer = BitConverter.ToUInt16(b, pos)
                    Dim rel As String = If(unicode, Encoding.Unicode.GetString(b, pos + 2, n * 2), Encoding.Default.GetString(b, pos + 2, n))
                    ' The relative path is resolved against the folder of the .lnk itself.
                    If rel <> "" Then Return JoinPath(GetParentPath(LnkFile), rel)
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function ReadAnsiZ(ByVal b As Byte(), ByVal start As Integer) As String
            Dim i As Integer = start
            ' Stops at the first zero byte or at the end of the array, so an unterminated string
            ' still ends.
            Do While i < b.Length AndAlso b(i) <> 0
                i += 1
            Loop
            Return Encoding.Default.GetString(b, start, i - start)
        End Function

        Private Function ReadUnicodeZ(ByVal b As Byte(), ByVal start As Integer) As String
            Dim i As Integer = start
            ' Steps two bytes at a time and stops on a zero pair, keeping UTF-16 units aligned to
            ' start.
            Do While i + 1 < b.Length AndAlso (b(i) <> 0 OrElse b(i + 1) <> 0)
                i += 2
            Loop
            Return Encoding.Unicode.GetString(b, start, i - start)
        End Function

        Private Function JoinPath(ByVal basePath As String, ByVal suffix As String) As String
            If suffix = "" Then Return basePath
            If basePath = "" Then Return suffix
            ' Exactly one "\" joins the parts: "C:\a\" and "\b" give "C:\a\b".
            Return basePath.TrimEnd(mSeparators) & "\" & suffix.TrimStart(mSeparators)
        End Function
#End Region

    End Module

End Namespace
