''' <summary>
''' Decodes Ascii85 text into bytes, reading each five characters from '!' to 'u' as base-85 digits
''' (most significant first) into a 32-bit value and writing it as four big-endian bytes; 'z' at a
''' group boundary gives four zero bytes, and any other character throws.
''' </summary>
Friend Module Ascii85Decoder

    ''' <summary>
    ''' Place weights for the five digits of a group, highest first.
    ''' </summary>
    Private ReadOnly pow85() As UInteger = {85 ^ 4, 85 ^ 3, 85 ^ 2, 85, 1}

    ''' <summary>
    ''' Decode the specified string.
    ''' </summary>
    Public Function Decode(s As String) As Byte()

        If s Is Nothing Then Throw New Exception()

        Dim i As Integer
        Dim c As UInteger
        Using output As New System.IO.MemoryStream(s.Length * 4 \ 5)

            i = 0
            c = 0
            For Each p In s

                If p = "z"c AndAlso i = 0 Then

                    ' c is zero whenever i is zero, so this writes four zero bytes.
                    WriteGroup(output, c, 0)

                ElseIf "!"c <= p AndAlso p <= "u"c Then

                    c += pow85(i) * (AscW(p) - AscW("!"c))
                    i += 1
                    If i = pow85.Length Then

                        WriteGroup(output, c, 0)
                        i = 0
                        c = 0
                    End If
                Else
                    Throw New Exception()
                End If
            Next

            ' A single trailing digit cannot encode any byte, so it is rejected.
            If i = 1 Then Throw New Exception()
            If i > 1 Then

                For j = i To pow85.Length - 1
                    ' Missing digits are padded with 84 ('u'), so a tail of i digits yields i-1
                    ' bytes; for example, four digits give three bytes.
                    c += CUInt(AscW("u"c) - AscW("!"c)) * pow85(j)
                Next
                WriteGroup(output, c, pow85.Length - i)
            End If
            Return output.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Writes value big-endian and drops its last omit bytes.
    ''' </summary>
    Private Sub WriteGroup(stream As System.IO.Stream, value As UInteger, omit As Integer)
        stream.WriteByte(CByte(value >> 24))
        If omit = 3 Then Return
        stream.WriteByte(CByte((value >> 16) And &HFFUI))
        If omit = 2 Then Return
        stream.WriteByte(CByte((value >> 8) And &HFFUI))
        If omit = 1 Then Return
        stream.WriteByte(CByte(value And &HFFUI))
    End Sub
End Module
