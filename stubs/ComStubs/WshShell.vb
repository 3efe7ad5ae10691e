' Stand-in for the COM object "WScript.Shell" (Windows Script Host), which does not exist outside
' Windows. The plug-ins (AY5xACC, AY6xSQL, AY7xSQL, AY8xSQL) only call CreateShortcut(lnkPath) on it
' and read TargetPath, so this reads the target from the .lnk file with Core's
' Extend.FileOperator.GetShortcutPath and offers nothing else (no Save, no other members).
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")> _
Public Class WshShell

    ''' <summary>Loads the shortcut at LnkPath; TargetPath is "" when the file is missing or not a .lnk.</summary>
    Public Function CreateShortcut(ByVal LnkPath As String) As WshShortcut
        Return New WshShortcut(LnkPath)
    End Function

End Class

''' <summary>What CreateShortcut returns: the target read from the .lnk file.</summary>
Public Class WshShortcut

#Region "Common"
    Private mTargetPath As String
#End Region

    Friend Sub New(ByVal LnkPath As String)
        mTargetPath = Extend.FileOperator.GetShortcutPath(LnkPath)
    End Sub

    Public ReadOnly Property TargetPath() As String
        Get
            Return mTargetPath
        End Get
    End Property

End Class
