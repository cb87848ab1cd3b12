Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Namespace TB.CopyMemory
    Public Module modCopyMemory

        ''' <summary>
        '''     Funktion wandelt einen String in eine Struktur.
        '''     Die Bytes des (ASCII-kodierten) Strings werden 1:1 in die Struktur übernommen.
        ''' </summary>
        ''' <param name="InString">Quellstring</param>
        ''' <param name="InType">Typ der Basisstruktur, in welchen der String eingebettet werden soll</param>
        ''' <returns>Struktur, in welcher der String eingebettet wurde.</returns>
        ''' <remarks></remarks>
        Private Function StringToStruct(InString As String, InType As Type) As [Object]
            ' Non-ASCII characters become "?". A string shorter than the structure gives Nothing,
            ' and extra characters are ignored: for an 8-byte structure, "abc" gives Nothing and
            ' "abcdefghij" uses "abcdefgh".
            Dim encoding As Encoding = New ASCIIEncoding()
            Dim bArr As Byte() = encoding.GetBytes(InString)

            Return ByteToStruct(bArr, InType)
        End Function

        ''' <summary>
        '''     Funktion wandelt eine Binärstruktur in einen (ASCII-)lesbaren String um.
        '''     Null-Zeichen werden dabei durch Leerzeichen ersetzt.
        '''     Wird die Struktur per StringToStruct aus einem String erzeugt,
        '''     dann liefert die Funktion den ursprünglichen Quellstring.
        ''' </summary>
        ''' <param name="Struct">Struktur, in welcher der String eingebettet ist</param>
        ''' <returns>Der String, welcher in der Struktur eingebettet ist.
        ''' </returns>
        ''' <remarks></remarks>
        Private Function StructToString(Struct As Object) As String

            ' Null bytes become spaces, so padding shows up as trailing spaces. Bytes above 127
            ' decode as "?".
            Dim bArr As Byte()
            bArr = StructToByte(Struct)

            Dim encoding As Encoding = New ASCIIEncoding()
            Dim FinalStr As String = encoding.GetString(bArr)

            ' Null-Zeichen durch Leerzeichen ersetzen
            FinalStr = FinalStr.Replace(ChrW(0), " "c)

            Return FinalStr
        End Function


        ''' <summary>
        '''     Funktion wandelt einen Byte-Array ab dem angegebenen Index in eine Struktur des angegebenen Typs um.
        ''' </summary>
        ''' <param name="btData"></param>
        ''' <param name="StructureType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ByteToStruct(btData As Byte(), StructureType As Type, Optional ibyteIndex As Integer = 0) As [Object]
            Dim ipbuff As IntPtr
            Dim ibytlen As Integer
            Dim outobj As [Object]

            ibytlen = Marshal.SizeOf(StructureType)
            ' An array that is too short gives Nothing instead of throwing.
            If ibytlen > btData.Length Then Return Nothing

            ' PtrToStructure reads from a pointer, so the bytes are staged in unmanaged memory and
            ' freed right after.
            ipbuff = Marshal.AllocHGlobal(ibytlen)
            Marshal.Copy(btData, ibyteIndex, ipbuff, ibytlen)

            outobj = Marshal.PtrToStructure(ipbuff, StructureType)
            Marshal.FreeHGlobal(ipbuff)
            Return outobj
        End Function

        ''' <summary>
        '''     Methode wandelt jede Struktur in ein Byte-Array um und gibt eine Referenz auf dieses zurück
        ''' </summary>
        ''' <param name="Struct"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function StructToByte(Struct As [Object]) As Byte()
            Dim ByteLength As Integer
            Dim PtrBuffer As IntPtr
            Dim bArr As Byte()

            ' Marshal.SizeOf gives the marshalled size, which can differ from the managed size.
            ByteLength = Marshal.SizeOf(Struct)
            PtrBuffer = Marshal.AllocHGlobal(ByteLength)
            ' False because the fresh buffer holds no previous structure whose fields would need
            ' freeing.
            Marshal.StructureToPtr(Struct, PtrBuffer, False)

            bArr = New Byte(ByteLength - 1) {}
            Marshal.Copy(PtrBuffer, bArr, 0, ByteLength)

            Marshal.FreeHGlobal(PtrBuffer)

            Return bArr
        End Function

    End Module
End Namespace
