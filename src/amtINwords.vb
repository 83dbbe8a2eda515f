''' <summary>
''' Spells a numeric amount as rupee and paisa words in Indian grouping, so 1234567 becomes "Ruppees
''' Twelve Lakhs Thirty Four Thousand Five Hundred Sixty Seven Only". SpellNumber first splits off
''' the sign and the first two decimal digits. It then reads digit groups off the right end of the
''' integer part: three digits first, then two each for thousand, lakh and crore. Each group goes to
''' GetHundreds, GetTens or GetDigit by its size, and GetHundreds calls GetTens, which calls
''' GetDigit. Each group's words are put in front of the text built so far, so the result reads from
''' the highest group down.
''' </summary>
Module amtINwords
    Public Function SpellNumber(ByVal MyNumber) As String

        Dim Temp As Integer
        Dim Rupees As String, Paisa As String, Sign As String = ""
        Dim DecimalPlace, iCount, HundredCount
        Dim Hundreds
        Dim Words() As String
        Rupees = ""
        Paisa = ""
        ' Words holds the scale suffix for each loop pass, indexed by iCount: index 1 stays empty
        ' for the lowest group, and 2 to 4 are thousand, lakh and crore.
        ReDim Words(8)
        Words(2) = " Thousand "
        Words(3) = " Lakhs "
        Words(4) = " Crores "
        Words(5) = " Trillion "
        ' A blank or whitespace-only input leaves the function without assigning a result.
        If Trim(MyNumber) = "" Then
            Exit Function
        End If

        ' Str gives culture-invariant text with a "." decimal point and a leading space for
        ' non-negative values, which Trim removes, so the Left, Mid and InStr calls below see the
        ' digits directly.
        MyNumber = Trim(Str(MyNumber))
        ' A negative amount is spelled as its size, after "Minus".
        If Left(MyNumber, 1) = "-" Then
            Sign = "Minus "
            MyNumber = Mid(MyNumber, 2)
        End If
        ' The text is compared as a number here; nine integer digits is the most the four groups
        ' below can spell (3 + 2 + 2 + 2).
        If MyNumber > 999999999.99 Then
            SpellNumber = "Digit excced Maximum limit"
            Exit Function
        End If
        DecimalPlace = InStr(MyNumber, ".")
        ' CONVERT DECIMAL PART OF NUMBER.
        If DecimalPlace > 0 Then
            ' Only two decimal digits are kept, padded with zeros: "12.5" reads "5" & "00" and
            ' sends "50" to GetTens, giving "Fifty "; 0.05 arrives as ".05" and gives "Five".
            Paisa = GetTens(Left(Mid(MyNumber, DecimalPlace + 1) & "00", 2))
            ' For ".05" the integer part becomes empty, the loop is skipped and the amount reads
            ' as no rupees.
            MyNumber = Trim(Left(MyNumber, DecimalPlace - 1))
        End If
        iCount = 1
        ' Each pass reads one group from the right end of MyNumber, puts its words and scale in
        ' front of Rupees, then shortens MyNumber; iCount counts the passes and selects the scale.
        While MyNumber <> ""

            ' The first pass reads up to three digits and later passes at most two, so Temp can
            ' exceed 99 only on the first pass.
            If iCount >= 2 Then
                Temp = CInt(Right(MyNumber, 2))
            Else
                If Len(MyNumber) = 2 Then
                    Temp = CInt(Right(MyNumber, 2))
                Else
                    If Len(MyNumber) = 1 Then
                        Temp = CInt(Right(MyNumber, 1))
                    Else
                        Temp = CInt(Right(MyNumber, 3))
                    End If
                End If


            End If

            ' Below 100 the group is re-read as its last two digits, so a first group "045"
            ' becomes 45 for GetTens and "005" becomes 5 for GetDigit.
            If Temp > 99 Then
                Temp = CInt(Right(MyNumber, 3))
                Hundreds = GetHundreds(Temp)
            ElseIf Temp < 100 And Temp > 9 Then
                Temp = CInt(Right(MyNumber, 2))
                Hundreds = GetTens(Temp)
            ElseIf Temp < 10 Then
                Temp = CInt(Right(MyNumber, 2))
                Hundreds = GetDigit(Temp)
            End If
            ' A group that spells to nothing, such as "000", adds neither words nor its scale, so
            ' 1000 reads "One Thousand" with no hundreds part.
            If Hundreds <> "" Then Rupees = Hundreds & Words(iCount) & Rupees

            If iCount = 2 Then 'Remove 1st 2 digits from MyNumber
                ' Left with a length of -1 throws, so a single remaining digit is cleared
                ' directly; for 1000 only "1" is left at this point.
                If Len(MyNumber) = 1 Then ' To Solve problem in 4th digit number (EX:1000)
                    MyNumber = ""
                Else
                    MyNumber = Left(MyNumber, Len(MyNumber) - 2)
                End If
            ElseIf iCount = 3 Then
                If Len(MyNumber) >= 3 Then
                    MyNumber = Left(MyNumber, Len(MyNumber) - 2)
                Else
                    MyNumber = ""
                End If

            ElseIf iCount = 4 Then
                ' The crore pass is the last one: clearing MyNumber ends the loop.
                MyNumber = ""
            Else
                ' On the first pass, two or fewer digits means everything was read; otherwise the
                ' three digits just spelled are dropped.
                If Len(MyNumber) <= 2 Then

                    MyNumber = ""
                Else
                    MyNumber = Left(MyNumber, Len(MyNumber) - 3)
                End If
            End If

            iCount = iCount + 1

        End While

        ' Exactly "One" takes the singular, and an empty Rupees, as for ".05", becomes "No
        ' Ruppees".
        Select Case Rupees
            Case ""
                Rupees = "No Ruppees"
            Case "One"
                Rupees = "One Ruppee"
            Case Else
                Rupees = "Ruppees " & Rupees
        End Select

        Select Case Paisa
            Case ""
                Paisa = ""
            Case "One"
                Paisa = " and One Paisa"
            Case Else
                Paisa = " and " & Paisa & " Paisa"
        End Select

        ' Rupees is never empty after the Select above, so the result is always built here, with
        ' Sign in front, for example "Minus One Ruppee Only" for -1.
        If Rupees <> "" Or Paisa <> "" Then SpellNumber = Sign & Rupees & Paisa & " Only"
        SpellNumber = Trim(SpellNumber)
        
        HundredCount = 0
         
    End Function

    ''' <summary>
    ''' Spells a two-character value from 00 to 99: a leading 1 picks a teen word, otherwise a tens
    ''' word with a trailing space is joined to GetDigit of the last character, so "07" gives
    ''' "Seven" and "40" gives "Forty ".
    ''' </summary>
    Function GetTens(ByVal TensText)

        Dim Result As String
        Result = ""           ' Null out the temporary function value.
        If Val(Left(TensText, 1)) = 1 Then   ' If value between 10-19...
            Select Case Val(TensText)
                Case 10 : Result = "Ten"
                Case 11 : Result = "Eleven"
                Case 12 : Result = "Twelve"
                Case 13 : Result = "Thirteen"
                Case 14 : Result = "Fourteen"
                Case 15 : Result = "Fifteen"
                Case 16 : Result = "Sixteen"
                Case 17 : Result = "Seventeen"
                Case 18 : Result = "Eighteen"
                Case 19 : Result = "Nineteen"
                Case Else
            End Select
        Else                                 ' If value between 20-99...
            Select Case Val(Left(TensText, 1))
                Case 2 : Result = "Twenty "
                Case 3 : Result = "Thirty "
                Case 4 : Result = "Forty "
                Case 5 : Result = "Fifty "
                Case 6 : Result = "Sixty "
                Case 7 : Result = "Seventy "
                Case 8 : Result = "Eighty "
                Case 9 : Result = "Ninety "
                Case Else
            End Select
            Result = Result & GetDigit _
                    (Right(TensText, 1))  ' Retrieve ones place.
        End If
        GetTens = Result

    End Function

    Function GetHundreds(ByVal MyNumber)
        ' HundredCount is a new local on every call and starts as Nothing, which compares as zero,
        ' so the " Lac " branch below is not taken and a hundreds digit reads " Hundred ".
        Dim HundredCount
        Dim Result As String
        Result = ""                            ' Null out the temporary function value.
        If Val(MyNumber) = 0 Then Exit Function ' If 0, exit the function.
        ' Shorter input is padded to three digits, so 7 becomes "007" and reads just "Seven".
        MyNumber = Right("000" & MyNumber, 3)  ' Append leading zeros to number.
        ' Do we have a hundreds place digit to process?
        If Mid(MyNumber, 1, 1) <> "0" Then
            ' Yes.  Process it.
            If HundredCount > 0 Then
                Result = GetDigit(Mid(MyNumber, 1, 1)) & " Lac "
                HundredCount = 0
            Else
                Result = GetDigit(Mid(MyNumber, 1, 1)) & " Hundred "
                HundredCount = HundredCount + 1
            End If
        End If
        ' Do we have a tens place digit to process?
        If Mid(MyNumber, 2, 1) <> "0" Then
            ' Yes, but is it a teen?
            Result = Result & GetTens(Mid(MyNumber, 2))
        Else
            ' No, it's not a teen.  Pick up ones place.

            Result = Result & GetDigit(Mid(MyNumber, 3))

        End If
        ' For 567 the result is "Five Hundred " plus GetTens("67"), giving "Five Hundred Sixty
        ' Seven"; for 507 the zero tens digit sends "7" to GetDigit instead.
        GetHundreds = Result

    End Function


    ''' <summary>
    ''' Values 1 to 9 map to words; zero, or text that Val reads as zero, gives an empty string,
    ''' which is how callers leave zero digits unspoken.
    ''' </summary>
    Function GetDigit(ByVal Digit)

        Select Case Val(Digit)
            Case 1 : GetDigit = "One"
            Case 2 : GetDigit = "Two"
            Case 3 : GetDigit = "Three"
            Case 4 : GetDigit = "Four"
            Case 5 : GetDigit = "Five"
            Case 6 : GetDigit = "Six"
            Case 7 : GetDigit = "Seven"
            Case 8 : GetDigit = "Eight"
            Case 9 : GetDigit = "Nine"
            Case Else : GetDigit = ""
        End Select
    End Function
End Module
