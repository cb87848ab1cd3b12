Imports System
Imports System.Text
Imports System.Text.RegularExpressions

Namespace TB.String
    ''' <summary>
    ''' Only the first character of SplitCharacter is used as separator. An Index past the last
    ''' field returns "", e.g. SplitString(",", "a,b", 2). Only the upper bound of Index is checked.
    ''' </summary>
    Friend Module modString

        ''' <summary>
        '''     Zerlegt einen String am angegebenen Trennzeichen und liefert den Teilstring mit dem angegebenen Index
        ''' </summary>
        ''' <param name="SplitCharacter">Zeichen, an welchem der String zerlegt werden soll</param>
        ''' <param name="BaseString">Quellstring</param>
        ''' <param name="Index">Index des Strings, welcher innerhalb des BaseStringes befindet</param>
        ''' <returns></returns>
        ''' <remarks>SplitString(",","Id,name,Size",1) --> "name"</remarks>
        Public Function SplitString(SplitCharacter As String, BaseString As String, Index As Integer) As String

            If BaseString.Split(CChar(SplitCharacter)).Length - 1 < Index Then Return ""

            Return BaseString.Split(CChar(SplitCharacter))(Index)

        End Function

        ''' <summary>
        '''     Zerlegt einen String am Semikolon und liefert den Teilstring mit dem angegebenen Index
        ''' </summary>
        ''' <param name="BaseString">Quellstring</param>
        ''' <param name="Index">Index des Strings, welcher innerhalb des BaseStringes befindet</param>
        ''' <returns></returns>
        ''' <remarks>SplitString("Id;name;Size",1) --> "name"</remarks>
        Public Function SplitString(BaseString As String, Index As Integer) As String

            ' Same bounds rule as the overload above, with ";" fixed as separator.
            If BaseString.Split(";"c).Length - 1 < Index Then Return ""

            Return BaseString.Split(";"c)(Index)

        End Function

        ''' <summary>
        '''     Sucht in einem String nach einem Unterstring und überspringt dabei die ersten IgnoreFoundCount Fundstellen
        ''' </summary>
        ''' <param name="MainString">Quellstring</param>
        ''' <param name="SearchForString">Gesuchter String</param>
        ''' <param name="IgnoreFoundCount">Anzahl der Fundstellen, welche übersprungen werden sollen</param>
        ''' <returns>Position der Fundstelle bzw. -1, wenn keine weitere Fundstelle vorhanden ist</returns>
        Public Function IndexOf(MainString As String, SearchForString As String, IgnoreFoundCount As Integer) As Integer
            ' Each new search starts one character after the previous hit, so overlapping matches
            ' count: IndexOf("aaa", "aa", 1) returns 1. With IgnoreFoundCount 0 or less the first
            ' hit is returned. The result -1 means there were fewer than IgnoreFoundCount + 1
            ' hits.
            Dim FoundCount As Integer
            Dim FoundPos As Integer = -1

            FoundCount = 0
            Dim SearchPos As Integer

            Do
                ' String.IndexOf(String, Int32) compares with the current culture, not ordinally.
                FoundPos = MainString.IndexOf(SearchForString, SearchPos)
                If FoundPos < 0 Then Exit Do

                FoundCount += 1
                If FoundCount > IgnoreFoundCount Then Exit Do

                SearchPos = FoundPos + 1
            Loop

            Return FoundPos
        End Function

        ''' <summary>
        '''     Funktion überprüft, ob ein übergebener String mit einem Alpha-Zeichen beginnt
        ''' </summary>
        ''' <param name="InString">Validierender String</param>
        ''' <returns></returns>
        Public Function IsAlpha(InString As String) As Boolean
            If InString Is Nothing Then Return False

            ' Only the first character is tested, and only against ASCII letters, so "Ärger" and
            ' "" both give False.
            Return (Regex.IsMatch(InString, "^[a-zA-Z]") = True)
        End Function

        ''' <summary>
        '''     Funktion überprüft, ob ein übergebener String numerische Zeichen beinhaltet
        ''' </summary>
        ''' <param name="InString">Validierender String</param>
        ''' <returns></returns>
        Public Function IsNumeric(InString As String) As Boolean
            If InString Is Nothing Then Return False
            ' True if a digit appears anywhere ("ab1" gives True). \d also matches non-ASCII
            ' Unicode digits.
            Return (Regex.IsMatch(InString, "\d+") = True)
        End Function

        ''' <summary>
        '''     Funktion extrahiert aus einem String einen Teilstring, welcher mit den angegeben Start- und Endstrings begrenzt wird
        '''     der Startindex wird ab StartIndex aus BaseString ermittelt
        '''     Der Return-Wert StartIndex liefert den Index, ab welchem im BaseString begonnen wurde nach dem ersten Vorkommen von
        '''     StartString zu suchen.
        ''' </summary>
        ''' <param name="BaseString">Strings in welchem nach den Strings StartString und EndString gesucht wird</param>
        ''' <param name="StartIndex">Startindex ab welchem im BaseString nach StartString gesucht wird</param>
        ''' <param name="StartString">Anfangsstringd er Teilstrings des BaseStrings</param>
        ''' <param name="EndString">Endstring des Teilstrings des BaseStrings</param>
        ''' <returns>extrahierter Teilstring in welchem sich die gesuchten EndStrings befinden bzw. im Fehlerfall ein String.Empty</returns>
        ''' <remarks>
        ''' Kann kein Teilstring ermittelt werden, welcher mit den angegebenen Parametern gesucht werden soll, dann wird ein Leerstring
        ''' zurückgeliefert und StartIndex ggf. auf einen negativen Wert gesetzt.
        ''' </remarks>
        Public Function ExtractStringFromString(BaseString As String, ByRef StartIndex As Integer,
                                                StartString As String, EndString As String) As String
            ' StartIndex is read and written. If it is below 0 or past the end on entry, the
            ' result is "" and StartIndex is unchanged. If the start marker is not found, the
            ' result is "" and StartIndex becomes -1. On success the text between the markers is
            ' returned without them, and StartIndex points at its first character.
            Dim StartPos As Integer
            Dim EndPos As Integer
            Dim Returnstr As String

            Returnstr = ""

            If StartIndex < 0 Then Return Returnstr
            If StartIndex > BaseString.Length Then Return Returnstr

            StartPos = BaseString.IndexOf(StartString, StartIndex)

            If StartPos < StartIndex Then
                StartIndex = StartPos
                Return Returnstr
            End If


            'nun die Endstelle des Eingabestrings ermitteln

            EndPos = (StartPos + StartString.Length)

            ' The end search starts right after the start marker, so adjacent markers give "":
            ' "()x)" with "(" and ")" gives "". The clamp keeps the search position inside the
            ' string when the start marker sits at its end.
            If EndPos > BaseString.Length - 1 Then EndPos = BaseString.Length - 1

            EndPos = BaseString.IndexOf(EndString, EndPos)

            ' Without an end marker the result runs to the end of BaseString: "a(bc" with "(" and
            ' ")" gives "bc".
            If EndPos < StartPos Then
                EndPos = BaseString.Length
                If EndPos <= StartPos Then
                    Return Returnstr
                End If
            End If

            StartPos = StartPos + StartString.Length

            ' An end marker found inside the start marker region, which the clamp makes possible,
            ' yields "" and StartIndex -1.
            If EndPos < StartPos Then
                StartIndex = -1
                Return Returnstr
            End If
            'Als Wert für Startindex den Beginn der Zeichenkette an Startindex übergeben
            Returnstr = BaseString.Substring(StartPos, (EndPos - StartPos))
            ' A caller that loops by passing StartIndex back resumes at the start of this content,
            ' not after its end marker.
            StartIndex = StartPos

            Return Returnstr
        End Function

        ''' <summary>
        '''     Funktion gibt einen String, welcher Count-fach aus dem Wort BaseString zurück
        ''' </summary>
        ''' <param name="Count">Anzahl an wiederholungen des BaseStrings</param>
        ''' <param name="BaseString"></param>
        ''' <returns></returns>
        Public Function StringDub(Count As Integer, BaseString As String) As String
            Dim LCount As Integer
            ' A Count of 0 or less gives "".
            StringDub = ""

            For LCount = 1 To Count
                StringDub = StringDub & BaseString
            Next LCount

        End Function

        ''' <summary>
        '''     Einfache Funktion, welche das erste Zeichen eines Wortes in Großschrift umandelt
        ''' </summary>
        ''' <param name="Word">Umzuandelndes Wort</param>
        ''' <returns></returns>
        Public Function FirstLetterUpperCase(Word As String) As String
            ' "abc" becomes "Abc". ToUpper uses the current culture.
            Return If(String.IsNullOrEmpty(Word), "", String.Format("{0}{1}", Word(0).ToString().ToUpper(), Word.Substring(1)))
        End Function

        ''' <summary>
        '''     Stringfunktion kodiert einen String in einen reinen ASCII-Codierten Base64-String um.
        ''' </summary>
        ''' <param name="ReadableWord">Kodierender String</param>
        ''' <returns></returns>
        Public Function ToBase64String(ReadableWord As String) As String
            ' ASCII encoding turns every non-ASCII character into "?", so "ä" does not survive a
            ' round trip through FromBase64String.
            Return Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(ReadableWord))
        End Function

        ''' <summary>
        '''     Funktion dekodiert einen Base64-String in einen ASCII-String
        ''' </summary>
        ''' <param name="Base64Word">umzuwandelnder kodierter String</param>
        ''' <returns></returns>
        Public Function FromBase64String(Base64Word As String) As String
            ' Invalid Base64 throws FormatException. Decoded bytes above 127 come back as "?".
            Return System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(Base64Word))
        End Function

        ''' <summary>
        '''     Stringfunktion dekodiert einen mit TB_Encode kodierten String.
        ''' </summary>
        ''' <param name="Wort">Das zu dekodierende Wort</param>
        ''' <param name="OptionFlag">Flag für die Kodierungsart (1 = Zeichenverschiebung, 2 = Verschlüsselung, 0 = beide)</param>
        ''' <returns></returns>
        Public Function TB_Decode(Wort As String, Optional OptionFlag As Integer = 0) As String
            ' Flag 1 reverses the +15 shift of TB_Encode and flag 2 reverses its encryption. Flag 0
            ' decrypts first and then reverses the shift, the reverse of TB_Encode. Any flag other
            ' than 0, 1 or 2 returns "".
            Dim l As Short
            Dim a As String
            Dim I As Integer
            Dim c As Char

            a = ""
            If OptionFlag = 0 Then Wort = DecryptWithMD5Key(Wort)
            If OptionFlag = 0 Or OptionFlag = 1 Then
                For I = 1 To Wort.Length
                    c = CChar(Mid(Wort, I, 1))
                    l = CShort(Asc(c))

                    ' This is the inverse of the wrap in TB_Encode: code 80 gives 65, code 10
                    ' gives -5 + 255 = 250, and code 15 gives 255.
                    l -= 15

                    If l < 1 Then l += 255

                    c = CChar(Chr(l))
                    a &= c
                Next I
            End If

            If OptionFlag = 2 Then

                ' Flag 2 skipped the shift loop, so the input itself is decrypted.
                ' Input that is not Base64 throws FormatException. A wrong key or altered data
                ' usually throws CryptographicException from the padding check.
                a = DecryptWithMD5Key(Wort)

            End If

            Return a

        End Function

        ''' <summary>
        ''' Encrypts with RijndaelManaged at its defaults (128-bit block, CBC, PKCS7) and returns
        ''' Base64 of the IV followed by the ciphertext. A fresh IV on every call makes equal inputs
        ''' encrypt differently. A 5-byte message gives 16 + 16 = 32 bytes, which is 44 Base64
        ''' characters.
        ''' </summary>
        Private Function EncryptWithMD5Key(Wort As String) As String


            ' The key text and its derivation must match DecryptWithMD5Key exactly, or decryption
            ' fails.
            Dim key As String = "YOUR_ENCRYPTION_KEY"
            Dim rijndael As New System.Security.Cryptography.RijndaelManaged()

            ' Schlüssel aus dem MD5-Hash des Kennworts erzeugen
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            ' The 16-byte MD5 digest serves as a 128-bit key.
            Dim keyBytes As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
            md5.Clear()


            rijndael.Key = keyBytes
            ' The IV must be generated before it is read, so the stored IV is the one the
            ' encryptor uses.
            rijndael.GenerateIV()

            ' Set the initialization vector.
            Dim ivBytes As Byte() = rijndael.IV

            ' Create a memory stream to write the initialization vector.
            ' Due to the the fact that it is the first 16 bytes in the
            ' encrypted text.
            Dim memoryStream As New System.IO.MemoryStream()
            ' The IV is written first. DecryptWithMD5Key reads exactly these 16 bytes back before
            ' decrypting.
            memoryStream.Write(ivBytes, 0, ivBytes.Length)

            ' Create a CryptoStream, pass it the MemoryStream and the encryptor and
            ' set it to write.
            Dim cryptStream As New System.Security.Cryptography.CryptoStream(memoryStream, rijndael.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
            ' Put cleartext Message into an array so it can be sent to the
            ' CryptoStream.

            Dim message As Byte() = System.Text.Encoding.UTF8.GetBytes(Wort)

            ' Write the message to the CryptoStream which encrypts it.
            cryptStream.Write(message, 0, message.Length)
            ' FlushFinalBlock writes the padded last block, and ToArray before it would miss that
            ' block. A 16-byte message still gains a full padding block: 16 + 32 = 48 bytes.
            cryptStream.FlushFinalBlock()

            ' Read the encrypted information into a Byte array.
            Dim encrypted As Byte() = memoryStream.ToArray()

            Dim EncryptedString = Convert.ToBase64String(encrypted)

            ' Close the CryptStream and the MemoryStream.
            cryptStream.Close()
            ' Clear releases the key material held by the provider.
            rijndael.Clear()

            ' Convert the encrypted Byte array into string
            Return EncryptedString

        End Function

        ''' <summary>
        ''' Expects the Base64 layout produced by EncryptWithMD5Key: 16 IV bytes, then the ciphertext.
        ''' </summary>
        Private Function DecryptWithMD5Key(Wort As String) As String


            Dim key As String = "YOUR_ENCRYPTION_KEY"
            Dim rijndael As New System.Security.Cryptography.RijndaelManaged()


            ' This must equal the IV length written by EncryptWithMD5Key, which is the 128-bit block
            ' size.
            Dim ivBytesLength As Integer = 16

            ' Create a new MD5CryptoServiceProvider object to generate hashes.
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            ' This is the same derivation as in EncryptWithMD5Key, so any change must be made in both.
            Dim keyBytes As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))

            ' Release any resources held by the MD5CryptoServiceProvider
            md5.Clear()


            ' Get the Byte array of the encrypted data.
            Dim encryptedBytes As Byte() = Convert.FromBase64String(Wort)

            ' Create a MemoryStream that is filled with the encrypted data array.
            Dim memoryStream As New System.IO.MemoryStream(encryptedBytes)

            ' Create an array to hold the initialization vector that is written to
            ' the start of the encrypted data stream.
            Dim ivBytes As Byte() = New Byte(ivBytesLength - 1) {}

            ' Read the initialization vector from the encrypted stream.
            memoryStream.Read(ivBytes, 0, ivBytesLength)

            ' Set the initialization vector.
            rijndael.IV = ivBytes

            ' Set the secret key.
            rijndael.Key = keyBytes

            ' Create the CryptoStream used to decrypt the data.
            Dim cryptStream As New System.Security.Cryptography.CryptoStream(memoryStream, rijndael.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)

            ' Create an Byte array to temporarily hold the decrypted data.
            Dim tempBytes As Byte() = New Byte(CInt(memoryStream.Length - ivBytesLength)) {}

            ' Read in the decrypted data from the CryptoStream.
            Dim decryptedLength As Integer = cryptStream.Read(tempBytes, 0, tempBytes.Length)

            ' Convert the Byte array into a string.

            Dim Result As String = System.Text.Encoding.UTF8.GetString(tempBytes, 0, decryptedLength)

            ' Close the CryptStream and MemoryStream.
            cryptStream.Close()
            rijndael.Clear()


            Return Result
        End Function

        ''' <summary>
        '''     Stringfunktion kürzt einen String um alle nicht angegebenen Zeichen
        ''' </summary>
        ''' <param name="OriginalText"></param>
        ''' <param name="GoodChars"></param>
        ''' <returns></returns>
        Public Function TrimToChars(OriginalText As String, GoodChars() As Char) As String
            ' Keeps only characters listed in GoodChars, in their original order: "a1b2" with
            ' {"1"c, "2"c} gives "12". If no listed character occurs, the result is "".
            Dim LCount As Integer

            TrimToChars = ""

            For LCount = 1 To OriginalText.Length
                If InStr(New String(GoodChars), Mid(OriginalText, LCount, 1)) > 0 Then
                    TrimToChars = TrimToChars & Mid(OriginalText, LCount, 1)
                End If
            Next LCount

        End Function

        ''' <summary>
        '''     Stringfunktion kodiert einen String um eine Zeichenbasierte Sicherung der Daten gegen Textbasierte Suche
        '''     ungültig zu machen.
        ''' </summary>
        ''' <param name="Wort">Das zu kodierende Wort</param>
        ''' <param name="OptionFlag">
        '''     Flag für die Kodierungsart:
        '''     1 = Kodierung mittels Zeichenverschiebung,
        '''     2 = Verschlüsselung mit einem aus einem MD5-Hash erzeugten Schlüssel.
        '''     Wird der Wert 0 übergeben, so erfolgt die Kodierung mit beiden Methoden
        ''' </param>
        ''' <returns></returns>
        Public Function TB_Encode(Wort As String, Optional OptionFlag As Integer = 0) As String
            ' Flag 0 shifts first and then encrypts the shifted text. Encrypted output (flags 0
            ' and 2) is Base64 and differs on each call, so compare values by decoding them, not
            ' by their encoded text. Any other flag returns "".
            Dim l As Short
            Dim a As String
            Dim I As Integer
            Dim c As Char

            a = ""

            If OptionFlag = 0 Or OptionFlag = 1 Then
                For I = 1 To Wort.Length
                    c = CChar(Mid(Wort, I, 1))
                    ' Asc and Chr go through the system ANSI code page. Only characters with Asc
                    ' values from 1 to 255 map back unchanged in TB_Decode.
                    l = CShort(Asc(c))

                    ' "A" (65) becomes 80. Values over 255 wrap, so 250 becomes 265 - 255 = 10.
                    l = CShort(l + 15)

                    If l > 255 Then l -= 255

                    c = CChar(Chr(l))
                    a &= c
                Next I
            End If

            If OptionFlag = 0 Or OptionFlag = 2 Then

                ' Flag 2 skips the shift, so the original text is encrypted.
                If OptionFlag = 2 Then a = Wort

                a = EncryptWithMD5Key(a)

            End If

            Return a
        End Function

    End Module
End Namespace
