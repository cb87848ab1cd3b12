' Stand-in for the Windows shell's WScript.Shell: CreateObject("Wscript.Shell") finds this class by
' its ProgId. Its shortcut file holds the full path of its target.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace IWshRuntimeLibrary

    <ComVisible(True), ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
            Return New WshShortcut With {.FullName = PathLink}
        End Function
    End Class

    Public Class WshShortcut
        Public FullName As String
        Public TargetPath As String

        Public Sub Save()
            File.WriteAllText(FullName, Path.GetFullPath(TargetPath))
        End Sub
    End Class

End Namespace
