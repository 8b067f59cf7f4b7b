''' <summary>
''' Turns a 20-character tag string into one line of space-separated decoded fields. Tag_Xlate maps
''' each character through ASCII6ToBin to six bits, building a 120-bit string. It then cuts fixed
''' bit ranges out of that string and converts each with Bin2Dec; letter fields are made by
''' offsetting values into the alphabet, and the owner letter also passes through AARS918ToOwner. An
''' input that is not 20 characters, has a character outside codes 32 to 95, or has a tag type other
''' than 5 or 19 while Param_Mode is 0 yields "". The class keeps no state between calls.
''' </summary>
Public Class TagTranslate


    ''' <summary>
    ''' On success the result is 14 fields in the order built at the end; because SCAC can contain
    ''' spaces and CarCharacteristic can be empty, splitting the result on spaces does not reliably
    ''' give 14 tokens.
    ''' </summary>
    Public Function Tag_Xlate(Param_In As String, Param_Mode As Integer, Param_AxleNumb As Integer) As String
        Dim Acode As String = ""
        Dim Bcode As String = ""
        Dim DecodedTag As String = ""

        'Results
        Dim TissueVersion As String = "0"
        ' These defaults reach the output whenever a field is not decoded; SubmarkCode,
        ' LoadStateCode and WheelRailCount are never reassigned, so they always appear as "0".
        Dim FRASequence As String = "0"
        Dim SCAC As String = "ZZZZ"
        Dim UID As String = "000000"
        Dim AssetCategory As String = "0"
        Dim AARCarClassCode As String = "4"
        Dim AARCarTypeCode As String = "0"
        Dim CarCharacteristic As String = "0"
        Dim Owner As String = "Z"
        Dim SubmarkCode As String = "0"
        Dim LoadStateCode As String = "0"
        Dim WheelRailCount As String = "0"

        'translated results
        Dim Tag_Typ As String = "99"


        Dim UT1 As String

        ' Twenty characters of six bits each give exactly the 120 bits that the fixed offsets
        ' below rely on.
        If Len(Param_In) <> 20 Then Return ""


        Dim index As Integer
        'UT-6 decode
        For index = 1 To Len(Param_In)
            ' Acode holds the character code as text, which converts back to Integer when passed
            ' to ASCII6ToBin; for example "A" is 65, giving 33 and "100001".
            Acode = Asc(Mid$(Param_In, index, 1))

            Bcode = ASCII6ToBin(Acode)
            If Len(Bcode) > 0 Then
                DecodedTag = DecodedTag + Bcode
            Else
                ' A character with no six-bit value rejects the whole tag.
                Return ""
            End If


        Next

        If index < Len(Param_In) - 1 And Len(Bcode) < 1 Then Return ""


        If Len(DecodedTag) <> 120 Then Return ""

        'find out the tag type
        Bcode = Mid(DecodedTag, 1, 5)
        ' Tag_Typ is the decimal text of the first five bits, so the tests below compare strings;
        ' for example "10011" gives "19".
        Tag_Typ = Bin2Dec(Bcode)
        ' With Param_Mode nonzero, other types carry on, but AssetCategory stays "0", Owner stays
        ' "Z" and CarCharacteristic becomes "".
        If Tag_Typ <> "5" And Tag_Typ <> "19" And Param_Mode = 0 Then Return ""

        'tissue version
        Bcode = Mid(DecodedTag, 6, 2)
        TissueVersion = Bin2Dec(Bcode)

        UT1 = ""
        'SCAC decode
        Bcode = Mid(DecodedTag, 8, 19)
        Dim ui As Long
        ui = Bin2Dec(Bcode)
        Dim v1 As Long
        Dim v2 As Long
        Dim v3 As Long
        Dim v4 As Long

        ' The 19 bits hold four base-27 digits (19683 is 27^3, 729 is 27^2). Each digit 1 to 26
        ' becomes A to Z via +64 and 0 becomes a space, with the first digit raised by one
        ' beforehand. Example: 40100 = 2*19683 + 1*729 + 0*27 + 5 gives "CA E".
        v1 = Int(ui / 19683)
        v2 = Int((ui - (v1 * 19683)) / 729)
        v3 = Int((ui - ((v1 * 19683) + (v2 * 729))) / 27)
        v4 = ui - ((v1 * 19683) + (v2 * 729) + (v3 * 27))

        Dim d1 As Integer
        d1 = CInt(v1 + 1)
        If d1 = 0 Then
            UT1 = UT1 + " "
        Else
            UT1 = UT1 + Chr(d1 + 64)
        End If
        d1 = CInt(v2)
        If d1 = 0 Then
            UT1 = UT1 + " "
        Else
            UT1 = UT1 + Chr(d1 + 64)
        End If
        d1 = CInt(v3)
        If d1 = 0 Then
            UT1 = UT1 + " "
        Else
            UT1 = UT1 + Chr(d1 + 64)
        End If
        d1 = CInt(v4)
        If d1 = 0 Then
            UT1 = UT1 + " "
        Else
            UT1 = UT1 + Chr(d1 + 64)
        End If

        SCAC = UT1


        'UID
        Bcode = Mid(DecodedTag, 27, 20)
        ' Pads to at least six digits; a 20-bit value can reach seven digits, and Format does not
        ' shorten it.
        UID = Format(Bin2Dec(Bcode), "000000")



        ' Kept as the raw bit, "0" or "1".
        FRASequence = Mid(DecodedTag, 47, 1)
        ' For type 19 a 12-bit value is formed by putting bits 91 to 93 ahead of bits 48 to 56.
        If Tag_Typ = "19" Then Bcode = Mid(DecodedTag, 91, 3) + Mid(DecodedTag, 48, 9)
        ' The division by 10 below is floating-point, so 123 gives "12.3" and 120 gives "12".
        If Tag_Typ = "5" Then Bcode = Mid(DecodedTag, 48, 9)

        'UT10
        If Tag_Typ = "19" Or Tag_Typ = "5" Then AssetCategory = CStr(Bin2Dec(Bcode) / 10)

        Bcode = Mid(DecodedTag, 57, 5)
        ' Stored one above the five-bit value, so 0 to 31 becomes 1 to 32.
        AARCarClassCode = CStr(Bin2Dec(Bcode) + 1)


        Bcode = Mid(DecodedTag, 62, 3)
        AARCarTypeCode = Bin2Dec(Bcode)

        If Tag_Typ = "19" Then
            Bcode = Mid(DecodedTag, 65, 4)
            ui = Bin2Dec(Bcode)
            If ui = 0 Then
                CarCharacteristic = "0"
            Else
                If ui > 15 Then
                    CarCharacteristic = "F"
                Else
                    ' Converts to text; values 10 to 15 have two digits and Left below keeps only
                    ' the first, so 12 becomes "1".
                    CarCharacteristic = ui
                End If
            End If
        Else
            ' For type 5 the field is empty, leaving two adjacent spaces in the output.
            CarCharacteristic = ""
        End If
        CarCharacteristic = Left(CarCharacteristic, 1)

        Dim intA As Integer
        UT1 = ""
        If Tag_Typ = "19" Then Bcode = Mid(DecodedTag, 69, 5)
        If Tag_Typ = "5" Then Bcode = Mid(DecodedTag, 65, 5)
        ' For types other than 5 and 19 Bcode still holds the car type bits here, but Owner is
        ' only replaced for those two types.
        ui = Bin2Dec(Bcode)
        ' Value plus one offset into letters: 0 gives "A" and 25 gives "Z", while 26 to 31 give
        ' characters past "Z" that AARS918ToOwner turns into "?".
        d1 = CInt(ui + 1)
        If d1 = 0 Then
            UT1 = UT1 + " "
        Else
            UT1 = UT1 + Chr(d1 + 64)
        End If


        If Tag_Typ = "19" Or Tag_Typ = "5" Then Owner = AARS918ToOwner(UT1)


        Acode = Tag_Typ + " "
        Acode += TissueVersion + " "
        Acode += SCAC + " "
        Acode += UID + " "
        Acode += FRASequence + " "
        Acode += AARCarTypeCode + " "
        Acode += AssetCategory + " "
        Acode += AARCarClassCode + " "
        Acode += CarCharacteristic + " "
        Acode += Owner + " "
        Acode += SubmarkCode + " "
        Acode += LoadStateCode + " "
        ' intA is never assigned, so this field is always "0".
        Acode += CStr(intA) + " "
        Acode += WheelRailCount


        Return Acode


    End Function


    ''' <summary>
    ''' Returns the same uppercase letter, except that "N" and "R" are swapped; any other input,
    ''' lowercase or longer, gives "?".
    ''' </summary>
    Private Function AARS918ToOwner(ByVal sS As String) As String
        Dim Owner As String
        Select Case sS
            Case "A"
                Owner = "A"
            Case "B"
                Owner = "B"
            Case "C"
                Owner = "C"
            Case "D"
                Owner = "D"
            Case "E"
                Owner = "E"
            Case "F"
                Owner = "F"
            Case "G"
                Owner = "G"
            Case "H"
                Owner = "H"
            Case "I"
                Owner = "I"
            Case "J"
                Owner = "J"
            Case "K"
                Owner = "K"
            Case "L"
                Owner = "L"
            Case "M"
                Owner = "M"
            Case "N"
                Owner = "R"
            Case "O"
                Owner = "O"
            Case "P"
                Owner = "P"
            Case "Q"
                Owner = "Q"
            Case "R"
                Owner = "N"
            Case "S"
                Owner = "S"
            Case "T"
                Owner = "T"
            Case "U"
                Owner = "U"
            Case "V"
                Owner = "V"
            Case "W"
                Owner = "W"
            Case "X"
                Owner = "X"
            Case "Y"
                Owner = "Y"
            Case "Z"
                Owner = "Z"
            Case Else : Owner = "?"
        End Select
        Return Owner

    End Function


    ''' <summary>
    ''' Reads right to left, doubling the place value each step; any character other than "1" counts
    ''' as 0 and an empty string gives 0. Example: "10011" is 1 + 2 + 16 = 19.
    ''' </summary>
    Private Function Bin2Dec(ByVal sS As String) As Integer

        Dim Position As Integer

        Position = Len(sS)
        Dim BaseCounter As Integer
        Dim DecimalS As Integer

        BaseCounter = 1
        DecimalS = 0

        Do While Position > 0
            'get next digit from right
            If Mid(sS, Position, 1) = "1" Then DecimalS = DecimalS + BaseCounter
            Position = Position - 1
            BaseCounter = BaseCounter * 2
        Loop

        Bin2Dec = DecimalS
    End Function


    ''' <summary>
    ''' For codes 32 to 95 returns the six-bit binary of the code minus 32, so a space gives
    ''' "000000" and 95 gives "111111"; other codes give "".
    ''' </summary>
    Private Function ASCII6ToBin(ByVal Param_In As Integer) As String

        If Param_In >= 32 And Param_In <= 95 Then
            Select Case Param_In - 32
                Case 0
                    ASCII6ToBin = "000000"
                Case 1
                    ASCII6ToBin = "000001"
                Case 2
                    ASCII6ToBin = "000010"
                Case 3
                    ASCII6ToBin = "000011"
                Case 4
                    ASCII6ToBin = "000100"
                Case 5
                    ASCII6ToBin = "000101"
                Case 6
                    ASCII6ToBin = "000110"
                Case 7
                    ASCII6ToBin = "000111"
                Case 8
                    ASCII6ToBin = "001000"
                Case 9
                    ASCII6ToBin = "001001"
                Case 10
                    ASCII6ToBin = "001010"
                Case 11
                    ASCII6ToBin = "001011"
                Case 12
                    ASCII6ToBin = "001100"
                Case 13
                    ASCII6ToBin = "001101"
                Case 14
                    ASCII6ToBin = "001110"
                Case 15
                    ASCII6ToBin = "001111"
                Case 16
                    ASCII6ToBin = "010000"
                Case 17
                    ASCII6ToBin = "010001"
                Case 18
                    ASCII6ToBin = "010010"
                Case 19
                    ASCII6ToBin = "010011"
                Case 20
                    ASCII6ToBin = "010100"
                Case 21
                    ASCII6ToBin = "010101"
                Case 22
                    ASCII6ToBin = "010110"
                Case 23
                    ASCII6ToBin = "010111"
                Case 24
                    ASCII6ToBin = "011000"
                Case 25
                    ASCII6ToBin = "011001"
                Case 26
                    ASCII6ToBin = "011010"
                Case 27
                    ASCII6ToBin = "011011"
                Case 28
                    ASCII6ToBin = "011100"
                Case 29
                    ASCII6ToBin = "011101"
                Case 30
                    ASCII6ToBin = "011110"
                Case 31
                    ASCII6ToBin = "011111"
                Case 32
                    ASCII6ToBin = "100000"
                Case 33
                    ASCII6ToBin = "100001"
                Case 34
                    ASCII6ToBin = "100010"
                Case 35
                    ASCII6ToBin = "100011"
                Case 36
                    ASCII6ToBin = "100100"
                Case 37
                    ASCII6ToBin = "100101"
                Case 38
                    ASCII6ToBin = "100110"
                Case 39
                    ASCII6ToBin = "100111"
                Case 40
                    ASCII6ToBin = "101000"
                Case 41
                    ASCII6ToBin = "101001"
                Case 42
                    ASCII6ToBin = "101010"
                Case 43
                    ASCII6ToBin = "101011"
                Case 44
                    ASCII6ToBin = "101100"
                Case 45
                    ASCII6ToBin = "101101"
                Case 46
                    ASCII6ToBin = "101110"
                Case 47
                    ASCII6ToBin = "101111"
                Case 48
                    ASCII6ToBin = "110000"
                Case 49
                    ASCII6ToBin = "110001"
                Case 50
                    ASCII6ToBin = "110010"
                Case 51
                    ASCII6ToBin = "110011"
                Case 52
                    ASCII6ToBin = "110100"
                Case 53
                    ASCII6ToBin = "110101"
                Case 54
                    ASCII6ToBin = "110110"
                Case 55
                    ASCII6ToBin = "110111"
                Case 56
                    ASCII6ToBin = "111000"
                Case 57
                    ASCII6ToBin = "111001"
                Case 58
                    ASCII6ToBin = "111010"
                Case 59
                    ASCII6ToBin = "111011"
                Case 60
                    ASCII6ToBin = "111100"
                Case 61
                    ASCII6ToBin = "111101"
                Case 62
                    ASCII6ToBin = "111110"
                Case 63
                    ASCII6ToBin = "111111"
                Case Else
                    ASCII6ToBin = ""


            End Select
        Else
            ASCII6ToBin = ""
        End If

    End Function

End Class
