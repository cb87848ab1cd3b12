' Returns the Windows Forms application's startup directory, always ending in a backslash, so
' callers can append a file name directly.
Option Strict Off
Option Explicit On

Namespace TB.System
    Public Module modSystem

#Region "Pfade"
        '-------------------------------------------------------------------------------------------
        '| Funktion:   AppPath
        '+-----------------------------------------------------------------------------------------
        '|
        '| Ermittelt den Pfad, aus dem die Anwendung ausgeführt wird.
        '|
        '| Erstellt:   25.01.2008
        '|
        '-------------------------------------------------------------------------------------------
        Public Function AppPath() As String
            Dim strAPPPath As String
            strAPPPath = Global.System.Windows.Forms.Application.StartupPath
            ' Appends a backslash only when one is missing: "C:\App" becomes "C:\App\", while
            ' "C:\App\" stays unchanged, so the result never ends in a doubled separator.
            If Right(strAPPPath, 1) <> "\" Then
                strAPPPath = strAPPPath & "\"
            End If
            Return strAPPPath
        End Function

#End Region

    End Module

End Namespace
