Namespace ChatRoom
Partial Module mUTF8

    ''' <summary>
    ''' True when the word's characters, taken as ANSI bytes, are UTF-8 with at least one
    ''' multi-byte sequence: text that was UTF-8 and has been read as ANSI. Plain ASCII is False.
    ''' Only the first ISUTF8_DEFAULT_READSIZE bytes are looked at.
    ''' </summary>
    Private Function IsUnicode(ByVal word As String) As Boolean
        Dim bytes() As Byte = StringToByteArray(word)
        Dim count As Integer = Math.Min(bytes.Length, ISUTF8_DEFAULT_READSIZE)
        Dim multiByte As Boolean = False
        Dim i As Integer = 0
        Do While i < count
            ' The lead byte gives how many continuation bytes (10xxxxxx) follow it.
            Dim follow As Integer
            If bytes(i) < &H80 Then
                follow = 0
            ElseIf (bytes(i) And &HE0) = &HC0 Then
                follow = 1
            ElseIf (bytes(i) And &HF0) = &HE0 Then
                follow = 2
            ElseIf (bytes(i) And &HF8) = &HF0 Then
                follow = 3
            Else
                Return False
            End If
            For j As Integer = 1 To follow
                If i + j >= count OrElse (bytes(i + j) And &HC0) <> &H80 Then Return False
            Next
            If follow > 0 Then multiByte = True
            i += follow + 1
        Loop
        Return multiByte
    End Function

End Module
End Namespace
