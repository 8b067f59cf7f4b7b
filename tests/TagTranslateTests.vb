Public Class TagTranslateTests

    ' Places each (first bit, width, value) field into the 120 bits that Tag_Xlate reads, and codes
    ' each six bits as the character Chr(32 + value).
    Private Shared Function TagRead(ParamArray fields As Integer()) As String
        Dim bits As Char() = New String("0"c, 120).ToCharArray()
        For f As Integer = 0 To fields.Length - 1 Step 3
            Convert.ToString(fields(f + 2), 2).PadLeft(fields(f + 1), "0"c).CopyTo(0, bits, fields(f) - 1, fields(f + 1))
        Next
        Dim read As String = ""
        For i As Integer = 0 To 119 Step 6
            read &= Chr(32 + Convert.ToInt32(New String(bits, i, 6), 2))
        Next
        Return read
    End Function

    <Fact>
    Public Sub DecodesType19AndType5ReadsFieldByField()
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim tags As New TagTranslate()
        ' Type 19: initials 1, 18, 0, 3; length 5 * 512 + 5; class 7; car type 6; characteristic 9;
        ' owner 13, which is N and comes out as R.
        Assert.Equal("19 2 BR C 001234 1 6 256.5 8 9 R 0 0 0 0", tags.Tag_Xlate(TagRead(1, 5, 19, 6, 2, 2,
            8, 19, 19683 + 18 * 729 + 3, 27, 20, 1234, 47, 1, 1, 48, 9, 5, 91, 3, 5, 57, 5, 7, 62, 3, 6,
            65, 4, 9, 69, 5, 13), 0, 0))
        ' Type 5 ignores the high length bits at 91 and has no characteristic; owner 17 is R, shown as N.
        Assert.Equal("5 1 BBCD 000042 0 3 30 1  N 0 0 0 0", tags.Tag_Xlate(TagRead(1, 5, 5, 6, 2, 1,
            8, 19, 21226, 27, 20, 42, 48, 9, 300, 91, 3, 7, 57, 5, 0, 62, 3, 3, 65, 5, 17), 0, 0))
    End Sub

    <Fact>
    Public Sub RejectsABadReadWithAnEmptyRecord()
        Dim tags As New TagTranslate()
        Dim read As String = TagRead(1, 5, 19)
        Assert.NotEqual("", tags.Tag_Xlate(read, 0, 0))
        Assert.Equal("", tags.Tag_Xlate(read.Substring(1), 0, 0))
        Assert.Equal("", tags.Tag_Xlate(read & " ", 0, 0))
        Assert.Equal("", tags.Tag_Xlate(read.Substring(1) & Chr(31), 0, 0))
        Assert.Equal("", tags.Tag_Xlate(read.Substring(1) & "`", 0, 0))
        Dim type3 As String = TagRead(1, 5, 3)
        Assert.Equal("", tags.Tag_Xlate(type3, 0, 0))
        Assert.StartsWith("3 0 A    000000 ", tags.Tag_Xlate(type3, 1, 0))
    End Sub

End Class
