' Collects general helpers: frequency formatting and parsing, character filtering, ordinal string
' comparison, sorting one array by the keys of another, clamping, a reversible text encoding, file
' load and save routines, opacity fades for forms and struct-to-byte marshalling. Most functions
' stand alone. TB_Encode and TB_Decode combine a character shift with the private
' EncryptWithMD5Key and DecryptWithMD5Key, and text only comes back intact when TB_Decode gets the
' same option flag that TB_Encode used. The string BubbleSort orders keys through IsLarger, and
' StructToString and StringToStruct go through StructToByte and ByteToStruct.
Option Explicit On

Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Security.Cryptography

Friend Module modTB


  ''' <summary>
  ''' Picks the unit from the first threshold the value is below, divides by it and rounds to Digits
  ''' decimals; e.g. 1234567 is below 1e9, becomes 1.234567 and returns "1.2MHz". Negative values
  ''' fall into the first case and stay in Hz, and values of 1e12 or more are returned unscaled in
  ''' Hz.
  ''' </summary>
  Friend Function HzToKhzMhz(Hertz As Single, Optional Digits As Integer = 1) As String
    Dim Value As Single = 0
    Dim Einheit As String = ""
    Select Case Hertz
      Case Is < 1000
        Value = Hertz
        Einheit = "Hz"
      Case Is < 1000 * 1000
        Value = Hertz / 1000
        Einheit = "kHz"
      Case Is < 1000 * 1000 * 1000
        Value = Hertz / 1000000
        Einheit = "MHz"
      ' The 1000.0F literal makes the product Single, since 1e12 does not fit in an Integer
      ' constant.
      Case Is < 1000.0F * 1000 * 1000 * 1000
        Value = Hertz / 1000000000
        Einheit = "GHz"
      Case Else
        Value = Hertz
        Einheit = "Hz"
    End Select
    ' The number and unit are joined without a space, which is the form kHzMhzToHz splits apart.
    ' CStr formats with the current culture's decimal separator.
    Einheit = CStr(Math.Round(Value, Digits)) & Einheit
    Return Einheit
  End Function

  ''' <summary>
  ''' Scans backwards for the last numeric character, takes what follows it as the unit and what
  ''' precedes it, through Val, as the number; e.g. "2.5MHz" gives unit "MHz" and 2500000. Val reads
  ''' only '.' as a decimal point. Unit matching is exact, so "2.5 MHz" yields unit " MHz" and
  ''' returns 2.5 unscaled. A string with no digit returns 0.
  ''' </summary>
  Friend Function kHzMhzToHz(ValueString As String) As Single
    Dim i As Int16
    Dim Value As Single = 0
    Dim Lenght As Integer = 0
    Dim Einheit As String = ""

    For i = CShort(ValueString.Length) To 1 Step -1
      If IsNumeric(Mid(ValueString, i, 1)) Then
        Einheit = Mid(ValueString, i + 1)
        Value = Val(Left(ValueString, i))
        Exit For
      End If
    Next

    Select Case Einheit
      Case "Hz"
        kHzMhzToHz = Value
      Case "kHz"
        kHzMhzToHz = Value * 1000
      Case "MHz"
        kHzMhzToHz = Value * 1000000
      Case "GHz"
        kHzMhzToHz = Value * 1000000000
      Case Else
        kHzMhzToHz = Value
    End Select
  End Function

  ''' <summary>
  ''' Builds the result from the characters of OriginalText that occur in GoodChars, keeping their
  ''' order and repeats; e.g. "12a-3" with the digits as GoodChars gives "123".
  ''' </summary>
  Friend Function TrimToChars(OriginalText As String, GoodChars() As Char) As String
    Dim i As Int32
    TrimToChars = ""
    For i = 1 To OriginalText.Length
      If InStr(New String(GoodChars), Mid(OriginalText, i, 1)) > 0 Then TrimToChars += Mid(OriginalText, i, 1)
    Next
  End Function

  ''' <summary>
  ''' Returns a new bitmap filled with a vertical gradient from Col1 at the top to Col2 at the
  ''' bottom. The caller owns and must dispose it. A zero width or height makes the Bitmap
  ''' constructor throw.
  ''' </summary>
  Friend Function FarbVerlauf(ObjSize As Drawing.Size, Optional Col1 As Integer = -1, Optional Col2 As Integer = -1) As Drawing.Bitmap
    If Col1 = -1 Then Col1 = Drawing.Color.White.ToArgb
    If Col2 = -1 Then Col2 = Drawing.Color.Gray.ToArgb
    Dim bmp As New Drawing.Bitmap(ObjSize.Width, ObjSize.Height)
    Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
    Dim rect As New Drawing.Rectangle(0, 0, ObjSize.Width, ObjSize.Height)
    Dim lgb As New Drawing.Drawing2D.LinearGradientBrush(rect, Drawing.Color.FromArgb(Col1), Drawing.Color.FromArgb(Col2), Drawing.Drawing2D.LinearGradientMode.Vertical)
    g.FillRectangle(lgb, rect)
    lgb.Dispose()
    g.Dispose()
    Return bmp
  End Function

  ''' <summary>
  ''' Adds a trailing backslash when missing, so callers can append a file name directly.
  ''' </summary>
  Friend Function AppPath() As String
    AppPath = Application.StartupPath
    If Right(AppPath, 1) <> "\" Then AppPath &= "\"
  End Function

  ''' <summary>
  ''' Compares character codes over the shorter length. Returns True where V1 has the first higher
  ''' code, or where V2 is a prefix of V1, for example "abc" against "ab".
  ''' </summary>
  Friend Function IsLarger(V1 As String, V2 As String) As Boolean
    Dim Lenght As Int32 = V1.Length
    If V2.Length < Lenght Then Lenght = V2.Length
    For a As Int32 = 1 To Lenght
      If Asc(Mid(V1, a, 1)) > Asc(Mid(V2, a, 1)) Then Return True
      If Asc(Mid(V1, a, 1)) < Asc(Mid(V2, a, 1)) Then Return False
    Next
    Return V1.Length > V2.Length
  End Function

  ''' <summary>
  ''' VB passes typed array elements through a temporary Object and writes them back after the call,
  ''' so the exchanged values end up in the callers' arrays.
  ''' </summary>
  Friend Sub Swap(ByRef V1 As Object, ByRef V2 As Object)
    Dim t As Object = V1
    V1 = V2
    V2 = t
  End Sub

  ''' <summary>
  ''' Sorts SortKeyArray in place by comparing each position with every later one, and applies each
  ''' exchange to myArray too, so myArray follows its keys. E.g. keys {3,1,2} with myArray {0,1,2}
  ''' ascending end as keys {1,2,3} and myArray {1,2,0}. The caller's key array is reordered as
  ''' well.
  ''' </summary>
  Friend Sub BubbleSort(ByRef myArray() As Int32, SortKeyArray() As Double, Optional ASC As Boolean = True)
    ' Resizes myArray to the key count, padding with zeros or dropping surplus elements, so both
    ' arrays can be indexed alike.
    ReDim Preserve myArray(UBound(SortKeyArray))
    For a = 0 To UBound(SortKeyArray)
      For b = a + 1 To UBound(SortKeyArray)
        If ASC = True Then
          If SortKeyArray(a) > SortKeyArray(b) Then
            Swap(myArray(a), myArray(b))
            Swap(SortKeyArray(a), SortKeyArray(b))
          End If
        Else
          If SortKeyArray(a) < SortKeyArray(b) Then
            Swap(myArray(a), myArray(b))
            Swap(SortKeyArray(a), SortKeyArray(b))
          End If
        End If
      Next b
    Next a
  End Sub

  ''' <summary>
  ''' IsLarger compares character codes, so this order is ordinal: every uppercase letter sorts
  ''' before any lowercase one.
  ''' </summary>
  Friend Sub BubbleSort(ByRef myArray() As Int32, SortKeyArray() As String, Optional ASC As Boolean = True)
    ReDim Preserve myArray(UBound(SortKeyArray))
    For a = 0 To UBound(SortKeyArray)
      For b = a + 1 To UBound(SortKeyArray)
        If ASC = True Then
          If IsLarger(SortKeyArray(a), SortKeyArray(b)) Then
            Swap(myArray(a), myArray(b))
            Swap(SortKeyArray(a), SortKeyArray(b))
          End If
        Else
          ' A Boolean compared with 0 is True when IsLarger is False, so the descending branch
          ' exchanges whenever the earlier key is not larger, equal keys included.
          If IsLarger(SortKeyArray(a), SortKeyArray(b)) = 0 Then
            Swap(myArray(a), myArray(b))
            Swap(SortKeyArray(a), SortKeyArray(b))
          End If
        End If
      Next b
    Next a
  End Sub

  ''' <summary>
  ''' Same exchange scheme as the Double overload, ordered by Date comparison.
  ''' </summary>
  Friend Sub BubbleSort(ByRef myArray() As Int32, SortKeyArray() As Date, Optional ASC As Boolean = True)
    ReDim Preserve myArray(UBound(SortKeyArray))
    For a = 0 To UBound(SortKeyArray)
      For b = a + 1 To UBound(SortKeyArray)
        If ASC = True Then
          If SortKeyArray(a) > SortKeyArray(b) Then
            Swap(myArray(a), myArray(b))
            Swap(SortKeyArray(a), SortKeyArray(b))
          End If
        Else
          If SortKeyArray(a) < SortKeyArray(b) Then
            Swap(myArray(a), myArray(b))
            Swap(SortKeyArray(a), SortKeyArray(b))
          End If
        End If
      Next b
    Next a
  End Sub

  ''' <summary>
  ''' Clamps Value into Min..Max. If Min exceeds Max the upper check wins: myTrim(5, 10, 3) sets 10,
  ''' then returns 3.
  ''' </summary>
  Friend Function myTrim(Value As Integer, Min As Integer, Max As Integer) As Integer
    If Value < Min Then Value = Min
    If Value > Max Then Value = Max
    Return Value
  End Function

  Friend Function myTrim(Value As Single, Min As Single, Max As Single) As Single
    If Value < Min Then Value = Min
    If Value > Max Then Value = Max
    Return Value
  End Function

#Region "TB_Encode & TB_Decode"

  ''' <summary>
  ''' Any flag other than 0, 1 or 2 returns an empty string.
  ''' </summary>
  Friend Function TB_Encode(Wort As String, Optional OptionFlag As Integer = 0) As String
    '0: normal Codieren (Buchstaben verschieben, dann MD5-Encode) 
    '1: nur Buchstaben verschieben, kein MD5_Encode
    '2: nur MD5-Encode, keine Buchstaben verschieben 
    '(Bei 0 und 1 müssen beide entweder mit 0 oder mit 1 decodiert werden, Bei MD5-Encode ist es bei jeder Option das Gleiche)
    Dim Buchstabe As Char
    Dim Code As Int16
    Dim i As Int32
    TB_Encode = ""
    If OptionFlag = 0 Or OptionFlag = 1 Then
      For i = 1 To Wort.Length
        Buchstabe = CChar(Mid(Wort, i, 1))
        Code = Asc(Buchstabe)
        Code += 15
        ' The wrap subtracts 255, so codes 241 to 255 map to 1 to 15; e.g. 250 + 15 = 265 becomes
        ' 10. TB_Decode reverses this by adding 255 when the result drops below 1.
        If Code > 255 Then Code -= 255
        Buchstabe = Chr(Code)
        TB_Encode &= Buchstabe
      Next
    End If
    If OptionFlag = 0 Or OptionFlag = 2 Then
      ' Flag 2 skips the shift loop, so the original word is taken here instead of the empty
      ' result.
      If OptionFlag = 2 Then TB_Encode = Wort
      TB_Encode = EncryptWithMD5Key(TB_Encode)
    End If
  End Function

  ''' <summary>
  ''' Flag 1 only reverses the shift and flag 2 only decrypts. Any other flag returns an empty
  ''' string.
  ''' </summary>
  Friend Function TB_Decode(Wort As String, Optional OptionFlag As Integer = 0) As String
    Dim Buchstabe As Char
    Dim Code As Int16
    Dim i As Int32
    TB_Decode = ""
    ' Flag 0 decrypts first and then reverses the shift, the reverse of TB_Encode.
    If OptionFlag = 0 Then Wort = DecryptWithMD5Key(Wort)
    If OptionFlag = 0 Or OptionFlag = 1 Then
      For i = 1 To Wort.Length
        Buchstabe = CChar(Mid(Wort, i, 1))
        Code = Asc(Buchstabe)
        Code -= 15
        If Code < 1 Then Code += 255
        Buchstabe = Chr(Code)
        TB_Decode &= Buchstabe
      Next
    End If
    If OptionFlag = 2 Then
      TB_Decode = DecryptWithMD5Key(Wort)
    End If
  End Function

  ''' <summary>
  ''' Derives a 16-byte AES key from the MD5 hash of the key word and draws a fresh random IV on
  ''' each call, so the same text encrypts differently every time. Output is Base64 of the IV
  ''' followed by the ciphertext. With the default CBC mode and PKCS7 padding, 5 bytes of text pad
  ''' to one 16-byte block, giving 32 bytes and 44 Base64 characters.
  ''' </summary>
  Private Function EncryptWithMD5Key(Wort As String) As String
    Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
    Dim SchlüsselWort As String = "PLACEHOLDER_SECRET_KEY"
    Dim rijndael As New System.Security.Cryptography.RijndaelManaged
    Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim btKey() As Byte = md5.ComputeHash(encoding.GetBytes(SchlüsselWort))
    md5.Clear()
    rijndael.Key = btKey
    rijndael.GenerateIV()
    Dim btIV() As Byte = rijndael.IV
    Dim msEncrypt As New System.IO.MemoryStream
    ' Writing the IV to the stream before the ciphertext lets DecryptWithMD5Key read it back from
    ' the first 16 bytes.
    msEncrypt.Write(btIV, 0, btIV.Length)
    Dim csStream As New System.Security.Cryptography.CryptoStream(msEncrypt, _
                        rijndael.CreateEncryptor(), _
                        Security.Cryptography.CryptoStreamMode.Write)
    Dim btUnEncrypt() As Byte = encoding.GetBytes(Wort)
    csStream.Write(btUnEncrypt, 0, btUnEncrypt.Length)
    ' FlushFinalBlock emits the padded last block; ToArray must come after it or the output would
    ' lack that block.
    csStream.FlushFinalBlock()
    Dim btEncrypt() As Byte = msEncrypt.ToArray
    Dim strEncrypt As String = Convert.ToBase64String(btEncrypt)
    csStream.Close()
    rijndael.Clear()
    Return strEncrypt
  End Function

  Private Function DecryptWithMD5Key(Wort As String) As String
    Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
    Dim SchlüsselWort As String = "PLACEHOLDER_SECRET_KEY"
    Dim rijndael As New System.Security.Cryptography.RijndaelManaged
    Dim ergebnis As String
    Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim btKey() As Byte = md5.ComputeHash(encoding.GetBytes(SchlüsselWort))
    md5.Clear()
    ' Input that is not valid Base64 throws FormatException here. A wrong key or damaged data
    ' fails at the padding check while reading.
    Dim btMerk() As Byte = Convert.FromBase64String(Wort)
    Dim msEncrypt As New System.IO.MemoryStream(btMerk)
    Dim btIV(15) As Byte
    ' The first 16 bytes of the decoded data are the IV that EncryptWithMD5Key wrote ahead of the
    ' ciphertext. The key is the MD5 hash of the same key word, so both sides derive the same
    ' 16-byte key.
    msEncrypt.Read(btIV, 0, btIV.Length)
    rijndael.IV = btIV
    rijndael.Key = btKey
    Dim csStream As New System.Security.Cryptography.CryptoStream(msEncrypt, rijndael.CreateDecryptor(), Security.Cryptography.CryptoStreamMode.Read)
    ' The buffer holds at least the ciphertext length, which is never smaller than the plaintext,
    ' because decryption strips padding.
    Dim btEncrypt(CInt(msEncrypt.Length) - btIV.Length) As Byte
    Dim len As Int32 = csStream.Read(btEncrypt, 0, btEncrypt.Length)
    ' Only the len bytes actually read are decoded, so the unused tail of the buffer is ignored.
    ergebnis = encoding.GetString(btEncrypt, 0, len)
    csStream.Close()
    rijndael.Clear()
    Return ergebnis
  End Function
#End Region

#Region "Save/Load File"
  ''' <summary>
  ''' Returns an empty string when the file does not exist. The reader uses UTF-8 but honours a byte
  ''' order mark if one is present.
  ''' </summary>
  Friend Function LoadStringFromFile(DateiName As String) As String
    LoadStringFromFile = ""
    If Not File.Exists(DateiName) Then Return LoadStringFromFile
    Dim SR As New System.IO.StreamReader(DateiName, System.Text.Encoding.UTF8)
    LoadStringFromFile = SR.ReadToEnd
    SR.Close()
  End Function

  ''' <summary>
  ''' Returns False for an empty name or a declined overwrite. Dir returns an empty string when the
  ''' file is absent. StreamWriter writes UTF-8 without a byte order mark, which LoadStringFromFile
  ''' reads back.
  ''' </summary>
  Friend Function SaveFile(Dateiname As String, NewData As String, Optional OverWrite As Boolean = True) As Boolean
    If Dateiname = "" Then Return False 'Kein Dateiname angegeben
    If Not OverWrite Then
      If Dir(Dateiname) <> "" Then 'Datei existiert bereits
        If MsgBox("File already exists. Overwrite file?" & vbCrLf & Dateiname, MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
      End If
    End If
    Dim FileWriter As New IO.StreamWriter(Dateiname, False) 'Neue Datei erstellen
    FileWriter.Write(NewData)
    FileWriter.Close()
    Return True
  End Function

  ''' <summary>
  ''' Passing Nothing deletes the file and returns False. The size probes run under On Error Resume
  ''' Next, and each one runs only while DataSize is still -1, so the first probe that succeeds
  ''' decides. If none succeeds, nothing is written and the function returns False.
  ''' </summary>
  Friend Function SaveFile(DateiName As String, ByRef NewData As Object, Optional OverWrite As Boolean = True) As Boolean
    'Alle Daten in eine Binarie-Datei schreiben (UnmanagedMemoryStream)
    Dim i As Int32
    Dim DataSize As Int32 = -1
    Dim ErrorMsg As String = ""
    Dim Pointer As IntPtr
    If DateiName = "" Then Return False 'Kein Dateiname angegeben
    If Not OverWrite Then
      If Dir(DateiName) <> "" Then 'Datei existiert bereits
        If MsgBox("File already exists. Overwrite file?" & vbCrLf & DateiName, MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
      End If
    End If
    If NewData Is Nothing Then 'Datei löschen
      File.Delete(DateiName)
      Return False
    End If
    On Error Resume Next
    If DataSize = -1 Then DataSize = Len(NewData) 'Total Length
    If DataSize = -1 Then DataSize = Marshal.SizeOf(NewData) 'Structure
    If DataSize = -1 Then DataSize = Marshal.SizeOf(NewData(0)) * (UBound(NewData) + 1) 'Array
    If DataSize = -1 Then DataSize = UBound(NewData) 'Byte-Array
    ' An UnmanagedMemoryStream is read into a byte array that replaces NewData. Because the
    ' parameter is ByRef, the caller's variable is replaced too.
    If DataSize = -1 AndAlso TypeOf NewData Is UnmanagedMemoryStream Then 'UnmanagedMemoryStream
      Dim umem As UnmanagedMemoryStream = CType(NewData, UnmanagedMemoryStream)
      DataSize = CInt(umem.Length)
      Dim DataArray(DataSize - 1) As Byte
      umem.Read(DataArray, 0, DataSize)
      NewData = DataArray
    End If
    On Error GoTo 0

    If DataSize > -1 Then
      Dim Source(DataSize - 1) As Byte
      Pointer = Marshal.AllocCoTaskMem(DataSize) 'Get Pointer of unmanaged memory
      Marshal.Copy(NewData, 0, Pointer, NewData.Length) 'Structure to IntPtr, counted in elements

      Marshal.Copy(Pointer, Source, 0, DataSize) 'Copy Bytes to byteArray
      Marshal.FreeCoTaskMem(Pointer)
      ' FileMode.Create truncates an existing file before the bytes are written.
      Dim fs As FileStream = New FileStream(DateiName, FileMode.Create)
      Dim bw As BinaryWriter = New BinaryWriter(fs)
      bw.Write(Source)
      bw.Close()
      fs.Close()
      Return True
    End If
  End Function

  ''' <summary>
  ''' BinaryFormatter writes the whole object graph, so every type in it must be serializable.
  ''' Unlike SaveFile, passing Nothing deletes the file and still returns True. Kill throws if that
  ''' file is missing.
  ''' </summary>
  Friend Function SaveFile2(DateiName As String, ByRef Data As Object, Optional OverWrite As Boolean = True) As Boolean
    'Daten in eine Binarie-Datei schreiben (umständlich, nur für kleine Datenmengen)
    If DateiName = "" Then Return False 'Kein Dateiname angegeben
    If Not OverWrite Then
      If Dir(DateiName) <> "" Then 'Datei existiert bereits
        If MsgBox("File already exists. Overwrite file?" & vbCrLf & DateiName, MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False
      End If
    End If
    If Data Is Nothing Then
      Kill(DateiName) 'Datei löschen
    Else
      Dim fileToSave As System.IO.FileStream = New System.IO.FileStream(DateiName, IO.FileMode.Create, IO.FileAccess.Write)
      Try
        Dim binaryFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        binaryFormatter.Serialize(fileToSave, Data)
      Finally
        fileToSave.Close()
      End Try
    End If
    Return True
  End Function

  ''' <summary>
  ''' Opens the file with exclusive read/write access. Any failure counts as in use, so a missing
  ''' file or a denied permission also returns True.
  ''' </summary>
  Friend Function FileInUse(sFilename As String) As Boolean
    Try
      Dim f As New IO.FileStream(sFilename, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
      f.Close()
      Return False
    Catch ex As Exception
      Return True
    End Try
  End Function

  ''' <summary>
  ''' Appends the extension only when the name does not already end with it, ignoring case, and
  ''' strips a leading dot from Extension first. E.g. "Setup" in folder "Data" becomes the full path
  ''' ending "Data\Setup.ini", while "setup.INI" keeps its name. A Nothing folder means the current
  ''' directory.
  ''' </summary>
  Friend Function ConvertToFileName(SettingName_or_SettingFileName As String, Folder As String, Optional Extension As String = ".ini") As String
    If Folder Is Nothing Then Folder = Environment.CurrentDirectory
    If Left(Extension, 1) = "." Then Extension = Mid(Extension, 2)
    ConvertToFileName = SettingName_or_SettingFileName
    If Right(LCase(ConvertToFileName), 1 + Extension.Length) <> "." & LCase(Extension) Then ConvertToFileName &= "." & Extension
    Dim Info As New FileInfo(Path.Combine(Folder, ConvertToFileName))
    ConvertToFileName = Info.FullName
  End Function
#End Region

#Region "Form öffnen/schliessen"
  ''' <summary>
  ''' Busy-waits on the calling thread, raising opacity by 0.1 whenever at least 20 ms have passed.
  ''' That is about nine steps, or roughly 180 ms. No messages are processed during the loop.
  ''' </summary>
  Friend Sub ShowForm(Form As Form)
    With Form
      .Opacity = 0.1
      Dim step1 As Single = 0.1
      Dim interval As Int32 = 20
      Dim time1 As Date = Now
      Do While .Opacity < 1
        If Now.Subtract(time1).Milliseconds >= interval Then
          time1 = Now
          .Opacity = .Opacity + step1
        End If
      Loop
      ' Pins the end value to fully opaque, since the repeated 0.1 steps can stop just past 1.
      .Opacity = 1
    End With
  End Sub

  ''' <summary>
  ''' Lowers opacity by 0.05 every 200 ms from its current value, so a fully opaque form takes about
  ''' 20 steps, or 4 seconds. The form is left invisible but is neither hidden nor closed.
  ''' </summary>
  Friend Sub HideForm(Form As Form)
    Dim step1 As Single = 0.05
    Dim interval As Int32 = 200
    Dim time1 As date = Now
    With Form
      Do While .Opacity > 0
        If Now.Subtract(time1).Milliseconds >= interval Then
          time1 = Now
          .Opacity = .Opacity - step1
        End If
      Loop
    End With
  End Sub

#End Region

#Region "Struktur <-> String"

  ''' <summary>
  ''' Characters outside ASCII become '?' bytes. A string shorter than the struct's marshalled size
  ''' yields Nothing from ByteToStruct.
  ''' </summary>
  Private Function StringToStruct(ByVal InString As String, ByVal InType As Type) As Object
    Dim encoding As New ASCIIEncoding()
    Dim array As Byte() = encoding.GetBytes(InString)
    Return ByteToStruct(array, InType)
  End Function

  Private Function StructToString(ByVal Struct As Object) As String
    Dim btArray() As Byte = StructToByte(Struct)
    Dim encoding As New ASCIIEncoding() 'gibt Chr (0) zurück, welches in " " umgewandelt wird!
    StructToString = encoding.GetString(btArray)
    ' Zero bytes come back from StringToStruct as spaces (code 32), not as zeros.
    StructToString = StructToString.Replace(Chr(0), " "c)
  End Function

  Private Function StructToByte(Struct As Object) As Byte()
    ' Marshal.SizeOf gives the unmanaged size, which follows the struct's layout attributes rather
    ' than its managed size.
    Dim iLen As Int32 = Marshal.SizeOf(Struct)
    Dim PtrBuffer As IntPtr = Marshal.AllocHGlobal(iLen)
    Marshal.StructureToPtr(Struct, PtrBuffer, False)
    Dim result As Byte() = New Byte(iLen - 1) {}
    Marshal.Copy(PtrBuffer, result, 0, iLen)
    Marshal.FreeHGlobal(PtrBuffer)
    Return result
  End Function

  ''' <summary>
  ''' Returns Nothing when btData is shorter than the marshalled size. Otherwise it copies iLen
  ''' bytes from ibyteIndex into unmanaged memory and builds the struct from them.
  ''' </summary>
  Private Function ByteToStruct(btData As Byte(), StructureType As Type, Optional ibyteIndex As Int32 = 0) As Object
    Dim iLen As Int32 = Marshal.SizeOf(StructureType)
    If iLen > btData.Length Then Return Nothing
    Dim PtrBuffer As IntPtr = Marshal.AllocHGlobal(iLen)
    Marshal.Copy(btData, ibyteIndex, PtrBuffer, iLen)
    Dim result As Object = Marshal.PtrToStructure(PtrBuffer, StructureType)
    Marshal.FreeHGlobal(PtrBuffer)
    Return result
  End Function

#End Region
End Module
