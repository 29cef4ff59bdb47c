' Converts chat text between ordinary Unicode strings and a form where each UTF-8 byte is held as
' one ANSI character, using the Windows code-page API. ConvertFromUTF8 encodes words to UTF-8 and
' reads those bytes back as ANSI characters. ConvertToUTF8 does the reverse. Both return the input
' unchanged when their flag is False. Both depend on the private pair WToA then AToW: WToA leaves
' code-page bytes packed two per character in a String, and AToW expects exactly that packing.
' Errors anywhere are swallowed by On Error Resume Next instead of being raised.
Option Strict Off
Option Explicit On
Namespace ChatRoom
Partial Module mUTF8

    ''' <summary>
    ''' Returns the active ANSI code page identifier, which AToW and WToA use when given the -1
    ''' default.
    ''' </summary>
    Private Declare Function GetACP Lib "kernel32" () As Integer
    ''' <summary>
    ''' Pointer parameters are IntPtr so callers can pass unmanaged HGlobal blocks; a zero output
    ''' pointer and zero length ask only for the required size.
    ''' </summary>
    Private Declare Function MultiByteToWideChar Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpMultiByteStr As IntPtr, ByVal cchMultiByte As Integer, ByVal lpWideCharStr As IntPtr, ByVal cchWideChar As Integer) As Integer
    ''' <summary>
    ''' lpDefaultChar and lpUsedDefaultChar are declared as Integer and both calls below pass 0,
    ''' meaning null pointers, so Windows picks its own replacement for unmappable characters.
    ''' </summary>
    Private Declare Function WideCharToMultiByte Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpWideCharStr As IntPtr, ByVal cchWideChar As Integer, ByVal lpMultiByteStr As IntPtr, ByVal cchMultiByte As Integer, ByVal lpDefaultChar As Integer, ByVal lpUsedDefaultChar As Integer) As Integer

    ' ACP     - Ansi code page (what the the SBCS version would used)
    Private Const CP_ACP As Integer = 0
    ''' <summary>
    ''' Shares the value 0 with CP_ACP.
    ''' </summary>
    Private Const CP_NONE As Integer = 0

    ' Code page definitions
    Private Const CP_OEMCP As Integer = 1
    Private Const CP_WINANSI As Integer = 1004
    Private Const CP_WINUNICODE As Integer = 1200
    Private Const CP_UTF8 As Integer = 65001
    Private Const CP_UTF7 As Integer = 65000
    Private Const CP_OEM_437 As Integer = 437
    Private Const CP_ARABICDOS As Integer = 708
    Private Const CP_DOS720 As Integer = 720
    Private Const CP_IBM850 As Integer = 850
    Private Const CP_IBM852 As Integer = 852
    Private Const CP_DOS862 As Integer = 862
    Private Const CP_IBM866 As Integer = 866
    Private Const CP_THAI As Integer = 874
    Private Const CP_JAPAN As Integer = 932
    Private Const CP_CHINA As Integer = 936
    Private Const CP_KOREA As Integer = 949
    Private Const CP_TAIWAN As Integer = 950
    Private Const CP_EASTEUROPE As Integer = 1250
    Private Const CP_RUSSIAN As Integer = 1251
    Private Const CP_WESTEUROPE As Integer = 1252
    Private Const CP_GREEK As Integer = 1253
    Private Const CP_TURKISH As Integer = 1254
    Private Const CP_HEBREW As Integer = 1255
    Private Const CP_ARABIC As Integer = 1256
    Private Const CP_BALTIC As Integer = 1257
    Private Const CP_VIETNAMESE As Integer = 1258
    Private Const CP_ASCII As Integer = 20127
    Private Const CP_RUSSIANKOI8R As Integer = 20866
    Private Const CP_RUSSIANKOI8U As Integer = 21866
    Private Const CP_ISOLATIN1 As Integer = 28591
    Private Const CP_ISOEASTEUROPE As Integer = 28592
    Private Const CP_ISOTURKISH As Integer = 28593
    Private Const CP_ISOBALTIC As Integer = 28594
    Private Const CP_ISORUSSIAN As Integer = 28595
    Private Const CP_ISOARABIC As Integer = 28596
    Private Const CP_ISOGREEK As Integer = 28597
    Private Const CP_ISOHEBREW As Integer = 28598
    Private Const CP_ISOTURKISH2 As Integer = 28599
    Private Const CP_ISOLATIN9 As Integer = 28605
    Private Const CP_HEBREWLOG As Integer = 38598
    Private Const CP_USER As Integer = 50000
    Private Const CP_AUTOALL As Integer = 50001
    Private Const CP_JAPANNHK As Integer = 50220
    Private Const CP_JAPANESC As Integer = 50221
    Private Const CP_JAPANSIO As Integer = 50222
    Private Const CP_KOREAISO As Integer = 50225
    Private Const CP_TAIWANISO As Integer = 50227
    Private Const CP_CHINAISO As Integer = 50229
    Private Const CP_AUTOJAPAN As Integer = 50932
    Private Const CP_AUTOCHINA As Integer = 50936
    Private Const CP_AUTOKOREA As Integer = 50949
    Private Const CP_AUTOTAIWAN As Integer = 50950
    Private Const CP_AUTORUSSIAN As Integer = 51251
    Private Const CP_AUTOGREEK As Integer = 51253
    Private Const CP_AUTOARABIC As Integer = 51256
    Private Const CP_JAPANEUC As Integer = 51932
    Private Const CP_CHINAEUC As Integer = 51936
    Private Const CP_KOREAEUC As Integer = 51949
    Private Const CP_TAIWANEUC As Integer = 51950
    Private Const CP_CHINAHZ As Integer = 52936
    Private Const CP_MAC_ROMAN As Integer = 10000
    Private Const CP_MAC_JAPAN As Integer = 10001
    Private Const CP_MAC_ARABIC As Integer = 10004
    Private Const CP_MAC_GREEK As Integer = 10006
    Private Const CP_MAC_CYRILLIC As Integer = 10007
    Private Const CP_MAC_LATIN2 As Integer = 10029
    Private Const CP_MAC_TURKISH As Integer = 10081
    Private Const CP_JOHAB As Integer = 1361
    Private Const CP_SYMBOL As Integer = 42
    Private Const CP_UNICODELITTLE As Integer = 1200
    Private Const CP_UNICODEBIG As Integer = 1201
    ''' <summary>
    ''' Same value that AToW and WToA treat as "use GetACP".
    ''' </summary>
    Private Const CP_UNKNOWN As Integer = -1
    Private Const ISUTF8_DEFAULT_READSIZE As Integer = 1024

    ''' <summary>
    ''' Encodes each word that IsUnicode accepts into the ANSI code page, then decodes those bytes
    ''' as UTF-8. With code page 1252, "Ã©" becomes bytes C3 A9, which decode to "é".
    ''' </summary>
    Public Function ConvertToUTF8(ByVal sText As String, ByVal bProcessUTF8 As Boolean) As String
        On Error Resume Next

        Dim sTemp() As String
        Dim sReturn As String
        Dim i As Integer


        If Not bProcessUTF8 Then
            ConvertToUTF8 = sText
            Exit Function
        End If

        ' InStr returns a position, so any nonzero result counts as True under Option Strict Off.
        ' Splitting lets IsUnicode judge each word separately. Words are rejoined with single
        ' spaces, and the empty entries from doubled spaces keep the spacing intact.
        If InStr(sText, " ") Then
            sTemp = Split(sText, " ")
            For i = 0 To sTemp.Length - 1
                If IsUnicode(sTemp(i)) Then
                    sTemp(i) = WToA(sTemp(i), CP_ACP)
                    sTemp(i) = AToW(sTemp(i), CP_UTF8)
                End If
                If i = 0 Then
                    sReturn = sTemp(i)
                Else
                    sReturn = sReturn & " " & sTemp(i)
                End If
            Next
        Else
            sReturn = sText
            If IsUnicode(sText) Then
                sReturn = WToA(sReturn, CP_ACP)
                sReturn = AToW(sReturn, CP_UTF8)
            End If
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Encodes each word that IsUnicode rejects to UTF-8, then reads the bytes back in the ANSI
    ''' code page, one character per byte for a single-byte page. With code page 1252, "é" gives C3
    ''' A9 and comes out as "Ã©".
    ''' </summary>
    Public Function ConvertFromUTF8(ByVal sText As String, ByVal bProcessUTF8 As Boolean) As String
        On Error Resume Next

        Dim sTemp() As String
        Dim sReturn As String
        Dim i As Integer


        If Not bProcessUTF8 Then
            ConvertFromUTF8 = sText
            Exit Function
        End If

        If InStr(sText, " ") Then
            ' Non-breaking spaces (U+00A0) are swapped for ChrW(4), which is ASCII and passes
            ' through both encodings unchanged, whereas U+00A0 would turn into two characters.
            ' Only this branch makes the swap.
            sTemp = Split(sText.Replace(ChrW(160), ChrW(4)), " ")
            For i = 0 To sTemp.Length - 1
                If Not IsUnicode(sTemp(i)) Then
                    sTemp(i) = WToA(sTemp(i), CP_UTF8)
                    sTemp(i) = AToW(sTemp(i), CP_ACP)
                End If
                If i = 0 Then
                    sReturn = sTemp(i)
                Else
                    sReturn = sReturn & " " & sTemp(i)
                End If
            Next
        Else
            sReturn = sText
            If Not IsUnicode(sText) Then
                sReturn = WToA(sReturn, CP_UTF8)
                sReturn = AToW(sReturn, CP_ACP)
            End If
        End If

        ' The swap back runs after both branches, so a ChrW(4) already in the input also comes out
        ' as U+00A0.
        Return sReturn.Replace(ChrW(4), ChrW(160))

    End Function

    ''' <summary>
    ''' Decodes a string produced by WToA. Its UTF-16 memory holds code-page bytes, which
    ''' MultiByteToWideChar reads up to the first zero byte and turns into Unicode using code page
    ''' cpg.
    ''' </summary>
    Private Function AToW(ByVal st As String, Optional ByVal cpg As Integer = -1, Optional ByVal lFlags As Integer = 0) As String
        On Error Resume Next
        If cpg = -1 Then
            cpg = GetACP()
        End If
        Dim bAnsi As IntPtr, sUnic As String
        Dim bUnic As IntPtr, lenw As Integer
        bAnsi = System.Runtime.InteropServices.Marshal.StringToHGlobalUni(st)
        ' Called first with no output buffer, this returns the needed character count including
        ' the terminator.
        lenw = MultiByteToWideChar(cpg, lFlags, bAnsi, -1, IntPtr.Zero, 0)
        ' The lenw+1 nulls are written out as lenw+2 UTF-16 units, so the buffer has room for the
        ' result plus a null that ends PtrToStringUni.
        sUnic = StrDup(lenw + 1, vbNullChar)
        bUnic = System.Runtime.InteropServices.Marshal.StringToHGlobalUni(sUnic)
        lenw = MultiByteToWideChar(cpg, lFlags, bAnsi, -1, bUnic, Len(sUnic))
        ' Resume Next lets execution reach these frees even if an earlier call failed.
        System.Runtime.InteropServices.Marshal.FreeHGlobal(bAnsi)
        AToW = System.Runtime.InteropServices.Marshal.PtrToStringUni(bUnic)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(bUnic)
    End Function

    ''' <summary>
    ''' Encodes st into code page cpg and returns the raw bytes packed two per character,
    ''' little-endian. For example, UTF-8 bytes C3 A9 00 come back as the single character U+A9C3.
    ''' AToW rebuilds the bytes from memory.
    ''' </summary>
    Private Function WToA(ByVal st As String, Optional ByVal cpg As Integer = -1, Optional ByVal lFlags As Integer = 0) As String
        On Error Resume Next
        If cpg = -1 Then
            cpg = GetACP()
        End If
        Dim bUnic As IntPtr, bAnsi As IntPtr, sAnsi As String
        Dim lenb As Integer
        bUnic = System.Runtime.InteropServices.Marshal.StringToHGlobalUni(st)
        ' With cchWideChar -1, the input is read up to its null terminator, and the returned byte
        ' count includes that terminator.
        lenb = WideCharToMultiByte(cpg, lFlags, bUnic, -1, IntPtr.Zero, 0, 0, 0)
        ' The lenb+1 nulls become 2*(lenb+2) bytes, more than the lenb+1 bytes offered to the
        ' second call, so the encoded bytes are always followed by zeros.
        sAnsi = StrDup(lenb + 1, vbNullChar)
        bAnsi = System.Runtime.InteropServices.Marshal.StringToHGlobalUni(sAnsi)
        lenb = WideCharToMultiByte(cpg, lFlags, bUnic, -1, bAnsi, Len(sAnsi), 0, 0)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(bUnic)
        WToA = System.Runtime.InteropServices.Marshal.PtrToStringUni(bAnsi)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(bAnsi)
    End Function


    ''' <summary>
    ''' Builds one byte per character from Asc, the character's code in the active ANSI page. An
    ''' empty string gives ReDim bTemp(-1), an empty array. A code too large for a Byte raises an
    ''' overflow that Resume Next skips, leaving that element 0.
    ''' </summary>
    Private Function StringToByteArray(ByVal strString As String) As Byte()
        On Error Resume Next

        Dim bTemp() As Byte
        Dim i As Integer

        ReDim bTemp(Len(strString) - 1)
        For i = 0 To bTemp.Length - 1
            bTemp(i) = CByte(Asc(Mid(strString, i + 1, 1)))
        Next

        Return bTemp

    End Function


End Module
End Namespace
