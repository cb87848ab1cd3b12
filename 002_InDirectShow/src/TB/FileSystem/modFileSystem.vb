Imports System
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary

Namespace TB.FileSystem
    Public Module modFileSystem

        ''' <summary>
        ''' Any value other than SameDirectory places the shortcut on the desktop.
        ''' </summary>
        Public Enum ShortCutEnum As Byte
            Desktop = 0
            SameDirectory = 1
        End Enum


        ''' <summary>
        '''     Funktion erstellt eine Verknüpfung (Shortcut.lnk) zur angegebenen Dateiinfo-File
        ''' </summary>
        ''' <param name="fiSrcFile">Vollständige Quelldatei</param>
        ''' <param name="Title">Titel der neuen Verknüpfung (ohne Extension. Wird in der Zieldestination ebenfalls verwendet.</param>
        ''' <param name="Destination">Beschreibt, in welchem Ordner die Verknüpfungsdatei (fiSrcFile.fullname+.lnk) erstellt werden soll</param>
        ''' <returns></returns>
        Public Function CreateShortCutFile(fiSrcFile As IO.FileInfo, Title As String,
                                           Destination As ShortCutEnum) As Boolean
            ' SameDirectory ignores Title and names the link after the full source name, so
            ' "clip.avi" gives "clip.avi.lnk". Every failure, including a missing COM class,
            ' returns False.
            Dim fiDestFile As IO.FileInfo
            Dim diDeskTopDir As IO.DirectoryInfo
            Dim oSh As Object
            Dim oSc As Object

            If fiSrcFile Is Nothing Then Return False

            ' Only Nothing triggers the default, which is the name without extension ("clip.avi"
            ' gives "clip"). An empty Title is used as given.
            If Title Is Nothing Then _
                Title = fiSrcFile.Name.Substring(0, fiSrcFile.Name.Length - fiSrcFile.Extension.Length)

            Try
                ' Late-bound COM calls on Object need Option Strict Off in this file.
                oSh = CreateObject("Wscript.Shell")

                'Bestimmen der Zieldestination
                If Destination = ShortCutEnum.SameDirectory Then
                    fiDestFile = New IO.FileInfo(fiSrcFile.FullName & ".lnk")
                Else
                    diDeskTopDir = New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
                    fiDestFile = New IO.FileInfo(Path.Combine(diDeskTopDir.FullName, Title & ".lnk"))
                End If


                'Erstellen des Shortlinkes
                oSc = oSh.CreateShortcut(fiDestFile.FullName)
                ' Only the target path is set. Working directory, icon and arguments keep the
                ' shell defaults.
                oSc.TargetPath = fiSrcFile.FullName
                oSc.Save()

                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Funktion prüft, ob ein Verzeichnis erzeugt werden kann. (Nur bis Festplattenpartitions-Ebene)
        ''' </summary>
        ''' <param name="Directory">Zu prüfendes Verzeichnis</param>
        ''' <returns>True = Verzeichnis existiert, False = Verzeichnis existiert nicht und kann nicht erzeugt werden</returns>
        ''' <remarks></remarks>
        Public Function CreateDirectories(Directory As DirectoryInfo) As Boolean

            'Wir versuchen, die Verzeichnisse zu erzeugen, indem wir die Verzeichnishierrarchie bis zur nächsten
            'Ebene auflösen, dort testen, ob das Verzeichnis bereits vorhanden ist und dieselbe Funktion rekursiv aufrufen.


            'Prüfen, ob das Verzeichnis bereits vorhanden ist und ggf. anlegen
            Try
                ' Parents are created first by recursion. A drive root has no Parent, so passing
                ' one throws and returns False even though it exists. Nothing also returns False.
                If Directory.Parent.Exists = False Then CreateDirectories(Directory.Parent)
                If Directory.Exists = False Then Directory.Create()

            Catch ex As Exception
                Return False
            End Try

            Return True

        End Function

        ''' <summary>
        '''     Funktion gibt einen MD5-Hash als ISO-8859-1-Kodierten String zurück.
        ''' </summary>
        ''' <param name="Wort">zu kryptierendes Wort</param>
        ''' <returns>Kryptierten MD5-Hash als ISO-8859-1-String (16 Zeichen lang)</returns>
        ''' <remarks></remarks>
        Public Function GetMD5Hash(Wort As String) As String
            ' The 16 hash bytes are mapped one-to-one onto ISO-8859-1 characters, not hex, so the
            ' result is always 16 characters and may contain control characters.
            Return GetMD5Hash(Wort, System.Text.Encoding.GetEncoding("iso-8859-1"))
        End Function

        Public Function GetMD5Hash(fInfo As FileInfo) As String
            ' Reads the whole file into memory at once.
            Return GetMD5Hash(My.Computer.FileSystem.ReadAllBytes(fInfo.FullName))
        End Function

        Public Function GetMD5Hash(Data As Byte()) As String
            Dim encoding As Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
            Dim md5 As New MD5CryptoServiceProvider()
            Dim result As Byte() = md5.ComputeHash(Data)

            Return encoding.GetString(result)
        End Function

        ''' <summary>
        '''     Funktion gibt einen MD5-Hash als einkodierten String über die angegebene Kodierung
        ''' </summary>
        ''' <param name="Wort">Zugrundeliegendes Wort, von welchem ein Hash erzeugt werden soll</param>
        ''' <param name="Encoding">Kodierung, welche zum erzeugen des Hashs verwendet werden soll.(z.B System.Text.Encoding.UTF7)</param>
        ''' <returns>Kryptierten MD5-Hash als en-kodierten String (max 16 + x Zeichen lang)</returns>
        ''' <remarks></remarks>
        Public Function GetMD5Hash(Wort As String, Encoding As Encoding) As String
            ' The same encoding converts both the input and the hash bytes. Only encodings that
            ' map every byte to one character keep all 16 bytes: Encoding.Unicode gives 8
            ' characters, and UTF-8 replaces invalid byte sequences.
            Dim bEingabe As Byte()
            Dim bResult As Byte()

            bEingabe = Encoding.GetBytes(Wort)
            Dim MD5 As New MD5CryptoServiceProvider()
            bResult = MD5.ComputeHash(bEingabe)

            Return Encoding.GetString(bResult)
        End Function

        ''' <summary>
        '''     Methode lädt eine Datei als ByteArray in den Speicher.
        ''' </summary>
        ''' <param name="FileName">Zu ladende Datei</param>
        ''' <returns>Byte-Array, welches die Datei beinhaltet</returns>
        Public Function LoadFileAsByteArray(FileName As String) As Byte()
            Dim fs As FileStream
            Dim reader As BinaryReader


            ' The stream opens for reading only, so a read-only file loads too. A missing one throws.
            fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
            reader = New BinaryReader(fs)
            ' The length goes through CInt, so a file of 2 GiB or more throws OverflowException.
            LoadFileAsByteArray = reader.ReadBytes(CInt(fs.Length))
            reader.Close()
            fs.Close()
        End Function

        ''' <summary>
        '''     Einfache Funktion, welche den Inhalt einer als Parameter übergebenen Datei zurückgibt.
        ''' </summary>
        ''' <param name="DateiName">Zu ladende Datei (Textdatei</param>
        ''' <returns>Dateiinhalt als String. Ist der Dateiinhalt = Leerstring, kann die angegebene Datei nicht geöffnet bzw. 
        ''' nicht gefunden werden.
        ''' </returns>
        ''' <remarks>
        '''     Funktion arbeitet mit Unicode-UTF8
        ''' </remarks>
        Public Function LoadStringFromFile(DateiName As String) As String
            Dim sValue As String
            Dim sR As StreamReader

            sValue = ""

            ' A missing file gives "", the same as an empty file. Other open errors still throw.
            If File.Exists(DateiName) = False Then Return sValue

            ' The reader honours a byte order mark, so UTF-16 files with a BOM are read correctly
            ' too.
            sR = New StreamReader(DateiName, System.Text.Encoding.UTF8)
            sValue = sR.ReadToEnd
            sR.Close()

            Return sValue
        End Function

        ''' <summary>
        '''     Funktion speichert einen übergebenen String zeichenbasierend in eine als Paramter angegebene Datei.
        ''' </summary>
        ''' <param name="Dateiname">Zu speichernde Datei</param>
        ''' <param name="NewData">Zu schreibende Daten</param>
        ''' <param name="OverWrite">True = Datei mit (gleichnamigen) String überschreiben, ohne Nachfrage,
        ''' False = Bei einer bereits vorahnden Datei Nachfrage an Benutzer richten</param>
        ''' <returns>Funktion liefert False bei Nicht-Erfolg zurück (wenn zB. die Datei bereits vorhanden ist und nicht
        ''' überschrieben werden soll oder kein Schreibrecht besteht)
        ''' </returns>
        ''' <remarks></remarks>
        Public Function SaveFile(Dateiname As String, NewData As String, Optional OverWrite As Boolean = True) As Boolean
            Dim SR As StreamWriter

            ' In VB a Nothing string also compares equal to "", so both return False.
            If Dateiname = "" Then Return False

            If Not OverWrite Then
                ' With OverWrite False, the user is asked before an existing file is replaced, and
                ' answering No returns False.
                If Dir(Dateiname) <> "" Then
                    If MsgBox("File already exists. Overwrite file?" & vbNewLine & Dateiname, MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
                End If
            End If

            Try
                ' Append False replaces the content. StreamWriter writes UTF-8 without a BOM,
                ' which LoadStringFromFile reads back.
                SR = New StreamWriter(Dateiname, False)
                SR.Write(NewData)
                SR.Close()
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        '''     Datei-Control-Funktion speichert Daten in beliebigem Format zeichenbasierend in eine Datei.
        ''' </summary>
        ''' <param name="DateiName">Zieldatei</param>
        ''' <param name="NewData">Zu schreibende Daten</param>
        ''' <param name="OverWrite">True = Datei ohne Nachfrage Überschreiben, False=Nachfrage an Benutzer stellen, wenn Datei bereits vorhanden ist</param>
        ''' <returns>Funktion liefert false zurück, wenn kein Schreibrecht besteht</returns>
        ''' <remarks></remarks>
        Public Function SaveFile(DateiName As String, ByRef NewData As Object, Optional OverWrite As Boolean = True) As Boolean
            ' NewData is ByRef, so a stream passed in is replaced by a byte array holding its
            ' content.
            Dim NewDataLen As Integer
            Dim pArray() As Byte
            Dim pMem As IntPtr
            Dim fs As FileStream
            Dim bw As BinaryWriter
            Dim MemStream As UnmanagedMemoryStream
            Dim tempData() As Byte
            Dim OutPar As Boolean
            Dim Error_Hinweis As String = ""

            NewDataLen = -1

            If DateiName = "" Then Return False

            If Not OverWrite Then
                If Dir(DateiName) <> "" Then
                    If (MsgBox("File already exists. Overwrite file?" & vbNewLine & DateiName,
                               MsgBoxStyle.YesNo) =
                        MsgBoxResult.No) Then Return False
                End If
            End If

            ' Nothing deletes the target and returns False. File.Delete does nothing if the file
            ' is absent.
            If NewData Is Nothing Then
                File.Delete(DateiName)
                Return OutPar
            End If

            ' Each length probe below may fail silently. NewDataLen then stays -1 and the next
            ' probe runs. Only the stream branch replaces NewData, and only for a stream.
            On Error Resume Next
            If NewDataLen = -1 Then NewDataLen = Len(NewData)
            If NewDataLen = -1 Then NewDataLen = Marshal.SizeOf(NewData)
            If NewDataLen = -1 Then NewDataLen = Marshal.SizeOf(NewData(0)) * (UBound(NewData) + 1)
            If NewDataLen = -1 Then NewDataLen = UBound(NewData)
            If NewDataLen = -1 AndAlso TypeOf NewData Is UnmanagedMemoryStream Then
                MemStream = CType(NewData, UnmanagedMemoryStream)
                NewDataLen = CInt(MemStream.Length)
                ReDim tempData(NewDataLen - 1)
                MemStream.Read(tempData, 0, NewDataLen)
                NewData = tempData
            End If
            ' From here on, errors propagate as exceptions instead of returning False.
            On Error GoTo 0

            If NewDataLen > -1 Then
                ReDim pArray(NewDataLen - 1)
                ' The data passes through an unmanaged buffer to end up in a Byte array of exactly
                ' NewDataLen bytes. The copy into it counts the elements of NewData.
                pMem = Marshal.AllocCoTaskMem(NewDataLen)
                Marshal.Copy(NewData, 0, pMem, NewData.Length)
                Marshal.Copy(pMem, pArray, 0, NewDataLen)
                Marshal.FreeCoTaskMem(pMem)

                ' FileMode.Create truncates an existing file before writing.
                fs = New FileStream(DateiName, FileMode.Create)
                bw = New BinaryWriter(fs)
                bw.Write(pArray)
                bw.Close()
                fs.Close()
                OutPar = True
            End If

            Return OutPar
        End Function

        ''' <summary>
        '''     Datei-Control-Funktion, welche einfache Datenstrukturen in eine Binärdatei schreibt
        ''' </summary>
        ''' <param name="DateiName">Zieldatei</param>
        ''' <param name="Data">Zu schreibende Daten</param>
        ''' <param name="OverWrite">True = Datei ohne Nachfrage Überschreiben, False=Nachfrage an Benutzer stellen, wenn Datei bereits vorhanden ist</param>
        ''' <returns>Funktion liefert false zurück, wenn kein Schreibrecht besteht</returns>
        ''' <remarks></remarks>
        Public Function SaveFile2(DateiName As String, ByRef Data As [Object], Optional OverWrite As Boolean = True) As Boolean
            ' BinaryFormatter requires the runtime type of Data to be serializable, otherwise
            ' Serialize throws SerializationException.
            Dim fs As FileStream
            Dim bf As BinaryFormatter

            If DateiName = "" Then Return False

            If Not OverWrite Then
                If Dir(DateiName) <> "" Then
                    If MsgBox("File already exists. Overwrite file?" & vbNewLine & DateiName,
                              MsgBoxStyle.YesNo) =
                       MsgBoxResult.No Then Return False
                End If
            End If

            ' Nothing deletes the target and returns True. Kill throws when no file matches.
            If Data Is Nothing Then
                Kill(DateiName)
                Return True
            End If

            ' FileMode.Create truncates an existing file, and the file is closed even when
            ' Serialize throws.
            fs = New FileStream(DateiName, FileMode.Create, FileAccess.Write)
            Try
                bf = New BinaryFormatter()
                bf.Serialize(fs, Data)
            Finally
                fs.Close()
            End Try

            Return True
        End Function

        ''' <summary>
        '''     Funktion prüft, ob eine Datei von einem anderen Prozess benutzt wird und verhindert so, daß die Ausführung einer Order erfolgt,
        '''     welche kein Zugriff auf die Datei hat.
        ''' </summary>
        ''' <param name="sFilename">Dateiname inkl. Pfad</param>
        ''' <returns>True = Datei wird bereits verwendet, False=Datei kann verwendet werden.</returns>
        Public Function FileInUse(sFilename As String) As Boolean

            Try
                ' The file is opened with FileShare.None. Any failure counts as in use, including
                ' a missing file or missing rights. The answer can change right after the call
                ' returns.
                Dim fs As FileStream = New FileStream(sFilename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                fs.Close()
                Return False
            Catch ex As Exception
                Return True
            End Try

        End Function

        ''' <summary>
        ''' Appends Extension unless the name already ends with it, ignoring case, and adds a
        ''' missing leading dot. ("cam", "cfg", "txt") gives the full path of cfg\cam.txt under the
        ''' current directory. Nothing as Folder means the current directory. A rooted name makes
        ''' Path.Combine ignore Folder.
        ''' </summary>
        Public Function ConvertToFileName(SettingName_or_SettingFileName As String, Folder As String, Optional Extension As String = ".ini") As String
            Dim strTarget As String
            Dim fiSetting As FileInfo

            If Folder Is Nothing Then Folder = System.Environment.CurrentDirectory

            strTarget = SettingName_or_SettingFileName

            If Not Extension.StartsWith(".") Then Extension = "." & Extension

            If Right(LCase(strTarget), Extension.Length) <> LCase(Extension) Then _
                strTarget &= Extension

            fiSetting = New FileInfo(Path.Combine(Folder, strTarget))

            Return fiSetting.FullName

        End Function

    End Module
End Namespace
