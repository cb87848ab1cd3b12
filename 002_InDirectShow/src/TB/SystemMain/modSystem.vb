Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Namespace TB.SystemMain
    Public Module modSystem


        ''' <summary>
        '''     Gibt das normale Dokumenten-Verzeichnis des Benutzers + den Produktnamen der Anwendung als Pfad zurück
        ''' </summary>
        ''' <returns>Benutzer-Dokumentenpfad+Produktname</returns>
        Public Function DocumentPath() As String
            Dim sValue As String
            ' The folder is only named here, not created. The result always ends with a backslash.
            sValue = My.Computer.FileSystem.SpecialDirectories.MyDocuments

            If Right(sValue, 1) <> "\" Then
                sValue = sValue & "\"
            End If

            sValue = sValue & Application.ProductName

            If Right(sValue, 1) <> "\" Then
                sValue = sValue & "\"
            End If

            Return sValue
        End Function

        ''' <summary>
        '''     Gibt den Pfad der ausführenden Datei an.
        ''' </summary>
        ''' <returns>Applikationspfad</returns>
        Public Function AppPath() As String
            Dim rInfo As FileInfo
            Dim sValue As String

            ' This is the folder of the running executable, with a trailing backslash so file
            ' names can be appended directly.
            rInfo = New FileInfo(Application.ExecutablePath)
            sValue = rInfo.DirectoryName()

            If Right(sValue, 1) <> "\" Then
                sValue = sValue & "\"
            End If

            Return sValue
        End Function


    End Module
End Namespace
