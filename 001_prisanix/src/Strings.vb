''' <summary>
''' Helpers that pull tokens and substrings out of text by delimiter sets or by marker strings.
''' Three routines take delimiters as names such as "SPACE", "COMMA" or "LINEFEED" and map them to
''' characters themselves: Strings_StringWithoutJunk, Strings_GetNextString and
''' Strings_StringBeforeDelimiter. Strings_GetNextString trims the text with
''' Strings_StringWithoutJunk, cuts off the first token and leaves the rest in the caller's ByRef
''' string, so repeated calls walk through the text. Strings_SplitStringIntoArray and
''' Strings_FirstStringAfterString are built on that call. Strings_ReadNextString and
''' Strings_MoveIndexToNext do not shorten the string; they advance a caller-held zero-based index
''' instead.
''' </summary>
Public Module Strings

    ' LETTER CONVERSION

    Public Function LetterOfAlphabet(ByVal i As Integer) As String
        ' Folds any value above 26 back into 1 to 26 by repeated subtraction, so 27 and 53 both
        ' become 1; values of 26 or less are left as they are.
        Do While i > 26
            i = i - 26
        Loop
        ' Code 97 is "a", so i = 1 gives "a" and i = 26 gives "z"; the result is a lowercase
        ' letter only when i is at least 1.
        LetterOfAlphabet = Chr(i + 96)
    End Function


    ' STRING MANIPULATION ROUTINES

    Public Function CommaInString(ByVal strToSearch As String) As Boolean
        Dim lngcounter As Integer
        ' Mid is 1-based, so the loop runs 1 to Len; with no comma, or an empty string, the loop
        ' ends without assigning and the function returns its default, False.
        For lngcounter = 1 To Len(strToSearch)
            If Mid(strToSearch, lngcounter, 1) = "," Then
                CommaInString = True
                Exit Function
            End If
        Next lngcounter
    End Function
    ' GetNextString

    Public Sub Strings_GetNextString(ByRef CompleteString As String, ByRef FirstString As String, _
                           Optional ByVal Junk1 As String = "", _
                           Optional ByVal Junk2 As String = "", _
                           Optional ByVal Junk3 As String = "", _
                           Optional ByVal Junk4 As String = "", _
                           Optional ByVal Junk5 As String = "", _
                           Optional ByVal Junk6 As String = "")
        '*****************************************************************************************
        ' PURPOSE:      GET NEXT STRING TO BE OUTPUT AND DELETE IT FROM STRING 1
        'ROUTINES CALLED OR USED:  StringWithoutJunk
        '****************************************************************************************

        Dim lngdummy As Integer
        Dim strDummy As String
        Dim lngIndex As Integer
        Dim lngSpaceCount As Integer
        Dim strExtraChar As String

        ' The trim runs on the delimiter names before they are mapped below, because
        ' Strings_StringWithoutJunk does its own mapping. Example with "SPACE","COMMA" on "  ab,
        ' cd ": the trim gives "ab, cd", the scan stops at the comma with lngIndex = 2,
        ' FirstString becomes "ab", the remainder ", cd" loses its two leading delimiters and
        ' CompleteString is left as "cd" for the next call.
        CompleteString = Strings_StringWithoutJunk(CompleteString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        ' Known names become their character. Any other value is kept as given, so a literal
        ' single character such as "," also works as a delimiter, while a longer unknown word can
        ' never equal the one-character Mid result and so matches nothing. An empty argument stays
        ' "" and likewise matches nothing.
        Select Case Junk1
            Case "SPACE"
                Junk1 = " "
            Case "TAB"
                Junk1 = vbTab
            Case "FSLASH"
                Junk1 = "/"
            Case "BSLASH"
                Junk1 = "\"
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = ","
            Case "COLON"
                Junk1 = ":"
            Case "LINEFEED"
                Junk1 = vbLf
                strExtraChar = vbCr
        End Select


        Select Case Junk2
            Case "SPACE"
                Junk2 = " "
            Case "TAB"
                Junk2 = vbTab
            Case "FSLASH"
                Junk2 = "/"
            Case "BSLASH"
                Junk2 = "\"
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = ","
            Case "COLON"
                Junk2 = ":"
            Case "LINEFEED"
                Junk2 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk3
            Case "SPACE"
                Junk3 = " "
            Case "TAB"
                Junk3 = vbTab
            Case "FSLASH"
                Junk3 = "/"
            Case "BSLASH"
                Junk3 = "\"
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = ","
            Case "COLON"
                Junk3 = ":"
            Case "LINEFEED"
                Junk3 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk4
            Case "SPACE"
                Junk4 = " "
            Case "TAB"
                Junk4 = vbTab
            Case "FSLASH"
                Junk4 = "/"
            Case "BSLASH"
                Junk4 = "\"
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = ","
            Case "COLON"
                Junk4 = ":"
            Case "LINEFEED"
                Junk4 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk5
            Case "SPACE"
                Junk5 = " "
            Case "TAB"
                Junk5 = vbTab
            Case "FSLASH"
                Junk5 = "/"
            Case "BSLASH"
                Junk5 = "\"
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = ","
            Case "COLON"
                Junk5 = ":"
            Case "LINEFEED"
                Junk5 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk6
            Case "SPACE"
                Junk6 = " "
            Case "TAB"
                Junk6 = vbTab
            Case "FSLASH"
                Junk6 = "/"
            Case "BSLASH"
                Junk6 = "\"
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = ","
            Case "COLON"
                Junk6 = ":"
            Case "LINEFEED"
                Junk6 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        ' DETERMINE ITEM TO BE PLACE IN STRING
        For lngdummy = 1 To Len(CompleteString)

            ' lngIndex counts the characters before the first delimiter; if the string has no
            ' delimiter, it reaches Len and the whole string becomes the token.
            strDummy = Mid(CompleteString, lngdummy, 1)
            '
            Select Case strDummy
                Case Junk1
                    Exit For

                Case Junk2
                    Exit For

                Case Junk3
                    Exit For

                Case Junk4
                    Exit For

                Case Junk5
                    Exit For

                Case Junk6
                    Exit For

                ' strExtraChar is set only when LINEFEED is named, so a carriage return also ends
                ' the token and CR LF line endings split like a bare LF. Otherwise it is Nothing,
                ' which equals only an empty string and so matches no character.
                Case strExtraChar
                    Exit For

            End Select
            ' Reached only for non-delimiters, because every delimiter case leaves the loop first,
            ' so lngIndex equals the token length.
            lngIndex = lngIndex + 1
        Next lngdummy

        ' RETURN USEFUL STRING

        FirstString = Left(CompleteString, lngIndex)

        ' REMOVE USEFUL STRING, JUST RETRIEVED, FROM COMPLETE STRING
        CompleteString = Right(CompleteString, Len(CompleteString) - lngIndex)

        ' REMOVE EXTRA CHARACTERS FROM BEGINNING OF STRING SO NEXT NON-EXTRA CHARACTER WILL BE NEXT STRING

        lngSpaceCount = 0
        ' Counts the run of delimiters at the head of the remainder, including a carriage return
        ' when LINEFEED was named, so the next call starts on a token character and not on an
        ' empty token.
        For lngdummy = 1 To Len(CompleteString)
            strDummy = Mid(CompleteString, lngdummy, 1)
            Select Case strDummy
                Case Junk1
                    lngSpaceCount = lngSpaceCount + 1
                Case Junk2
                    lngSpaceCount = lngSpaceCount + 1
                Case Junk3
                    lngSpaceCount = lngSpaceCount + 1
                Case Junk4
                    lngSpaceCount = lngSpaceCount + 1
                Case Junk5
                    lngSpaceCount = lngSpaceCount + 1
                Case Junk6
                    lngSpaceCount = lngSpaceCount + 1
                Case strExtraChar
                    lngSpaceCount = lngSpaceCount + 1
                Case Else
                    Exit For
            End Select
        Next lngdummy
        ' Right keeps everything after the counted run; when the remainder is all delimiters, the
        ' count equals its length and CompleteString becomes empty.
        CompleteString = Right(CompleteString, Len(CompleteString) - lngSpaceCount)

    End Sub

    Function Strings_SplitStringIntoArray( _
                               ByRef CompleteString As String, _
                               Optional ByVal Delimiter1 As Char = Nothing, _
                               Optional ByVal Delimiter2 As Char = Nothing, _
                               Optional ByVal Delimiter3 As Char = Nothing, _
                               Optional ByVal Delimiter4 As Char = Nothing, _
                               Optional ByVal Delimiter5 As Char = Nothing, _
                               Optional ByVal Delimiter6 As Char = Nothing) _
                               As String()

        Dim x, counter As Integer
        Dim charTest As Char
        Dim blnPrevChar, blnNextChar As Boolean

        ' First counts the tokens, sizes the array from that count, then fills it with one
        ' Strings_GetNextString call per slot. The caller's CompleteString is passed ByRef and is
        ' consumed, normally ending empty.
        Dim LenLongString As Integer = CompleteString.Length()
        blnPrevChar = False    ' Initial value to be changed

        ' Count number of substrings
        For x = 0 To LenLongString - 1
            ' Delimiters not passed keep the Char default ChrW(0), so only NUL characters in the
            ' input match those unused cases.
            charTest = CType(CompleteString.Substring(x, 1), Char)

            Select Case charTest
                Case Delimiter1
                    blnNextChar = False
                Case Delimiter2
                    blnNextChar = False
                Case Delimiter3
                    blnNextChar = False
                Case Delimiter4
                    blnNextChar = False
                Case Delimiter5
                    blnNextChar = False
                Case Delimiter6
                    blnNextChar = False
                Case Else
                    blnNextChar = True
            End Select

            ' A token starts wherever a non-delimiter follows a delimiter or the start of the
            ' string. Example with ",": "a,,bc,d" gives starts at a, b and d, so counter = 3;
            ' doubled delimiters add no empty entries.
            If blnNextChar And Not blnPrevChar Then
                counter += 1
            End If
            blnPrevChar = blnNextChar
        Next

        ' With no tokens (empty input or only delimiters) counter is 0 and the bounds 0 To -1 give
        ' an empty array, so the fill loop below does not run.
        Dim arr(0 To counter - 1) As String

        ' Parse to array
        For x = 0 To counter - 1
            ' Each Char becomes a one-character string, which Strings_GetNextString keeps as is
            ' because no delimiter name is one character long. Each call trims and then skips a
            ' whole delimiter run, so it returns exactly one of the runs counted above.
            Strings_GetNextString(CompleteString, arr(x), CType(Delimiter1, String), CType(Delimiter2, String), CType(Delimiter3, String), CType(Delimiter4, String), CType(Delimiter5, String), CType(Delimiter6, String))
        Next

        Strings_SplitStringIntoArray = arr
    End Function

    Public Function Strings_ReadNextString( _
                      ByRef longstring As String, _
                      ByRef index As Integer, _
                      ByRef delimiter1 As String, _
                      Optional ByRef delimiter2 As String = "", _
                      Optional ByRef delimiter3 As String = "", _
                      Optional ByRef delimiter4 As String = "", _
                      Optional ByRef delimiter5 As String = "", _
                      Optional ByRef delimiter6 As String = "" _
                      ) As String
        '*****************************************************************************************
        ' PURPOSE:      READ NEXT STRING STARTING AT INDEX AND MOVE INDEX PAST IT
        'ROUTINES CALLED OR USED:  None
        '****************************************************************************************

        Dim lngCount As Integer
        Dim lngStart As Integer
        Dim boolNextCharNotDelim As Boolean

        ' Starting at the zero-based index, skips delimiters and records where the token begins.
        ' Substring throws once index reaches the string length, so the caller must ensure a token
        ' lies at or after index. Empty optional delimiters never equal a one-character substring,
        ' so they are inert.
        Do    ' Look for first non-delimiter
            boolNextCharNotDelim = True
            If longstring.Substring(index, 1) = delimiter1 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter2 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter3 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter4 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter5 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter6 Then boolNextCharNotDelim = False

            If boolNextCharNotDelim Then
                lngStart = index
                Exit Do
            End If

            index = index + 1
        Loop

        ' Counts token characters until the next delimiter and stops with index on that delimiter,
        ' not past it; the next call's first loop steps over it. A token running to the very end
        ' of the string, with no delimiter after it, makes Substring throw here.
        Do    ' Look for first delimiter
            boolNextCharNotDelim = True
            If longstring.Substring(index, 1) = delimiter1 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter2 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter3 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter4 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter5 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter6 Then boolNextCharNotDelim = False

            If boolNextCharNotDelim Then lngCount = lngCount + 1

            If boolNextCharNotDelim = False Then Exit Do

            index = index + 1
        Loop

        ' Example with " " and ",": on "  ab,cd," from index 0, lngStart = 2, lngCount = 2, index
        ' ends at 4 and "ab" is returned; a second call skips to 5, returns "cd" and leaves index
        ' at 7.
        Strings_ReadNextString = longstring.Substring(lngStart, lngCount)

    End Function

    Public Function Strings_MoveIndexToNext( _
                  ByRef longstring As String, _
                  ByRef index As Integer, _
                  ByRef delimiter1 As String, _
                  Optional ByRef delimiter2 As String = "", _
                  Optional ByRef delimiter3 As String = "", _
                  Optional ByRef delimiter4 As String = "", _
                  Optional ByRef delimiter5 As String = "", _
                  Optional ByRef delimiter6 As String = "" _
                  ) As String
        '*****************************************************************************************
        ' PURPOSE:      MOVE INDEX TO NEXT NON-DELIMITER CHARACTER
        'ROUTINES CALLED OR USED:  None
        '****************************************************************************************

        Dim boolNextCharNotDelim As Boolean

        ' Leaves index on the first non-delimiter at or after its start value, with the same need
        ' for one to exist before the end of the string. The return value is never assigned, so
        ' callers get Nothing and use only the updated index.
        Do    ' Look for first non-delimiter
            boolNextCharNotDelim = True
            If longstring.Substring(index, 1) = delimiter1 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter2 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter3 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter4 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter5 Then boolNextCharNotDelim = False
            If longstring.Substring(index, 1) = delimiter6 Then boolNextCharNotDelim = False

            If boolNextCharNotDelim Then
                Exit Do
            End If

            index = index + 1
        Loop
    End Function

    Public Function Strings_StringBetween( _
                             ByRef strToSearch As String, _
                             ByRef str1 As String, _
                             ByRef str2 As String, _
                             Optional ByRef blnIncludeBeginningString As Boolean = False, _
                             Optional ByRef blnIncludeEndString As Boolean = False) _
                             As String
        ' RETURNS STRING BETWEEN str1 & str2
        ' str1 & str2 must be exact and the entire string between will be returned

        Dim lng1, lng2 As Integer

        ' Only the first occurrence of str1 is used; later occurrences are ignored.
        lng1 = strToSearch.IndexOf(str1)
        ' The end marker is searched after the whole of str1, so one inside str1 is not found.
        ' When str1 is missing this searches from 0, and the check below discards the result.
        lng2 = strToSearch.IndexOf(str2, If(lng1 = -1, 0, lng1 + Len(str1)))

        If lng1 = -1 Then Return ""
        If lng2 = -1 Then Return ""

        ' The four branches cover every flag combination, so one always returns. Example:
        ' "<a>x</a>" with "<a>" and "</a>" gives lng1 = 0 and lng2 = 4; with neither flag
        ' Substring(3, 1) is "x", and with both flags Substring(0, 8) is the whole text.
        If Not blnIncludeBeginningString And Not blnIncludeEndString Then
            Return strToSearch.Substring(lng1 + Len(str1), lng2 - lng1 - Len(str1))
        ElseIf Not blnIncludeBeginningString And blnIncludeEndString Then
            Return strToSearch.Substring(lng1 + Len(str1), lng2 - lng1 - Len(str1) + Len(str2))
        ElseIf blnIncludeBeginningString And Not blnIncludeEndString Then
            Return strToSearch.Substring(lng1, lng2 - lng1)
        ElseIf blnIncludeBeginningString And blnIncludeEndString Then
            Return strToSearch.Substring(lng1, lng2 - lng1 + Len(str2))
        End If

    End Function

    Public Function Strings_StringBeforeDelimiter( _
                                           ByVal CompleteString As String, _
                                           Optional ByVal Junk1 As String = "", _
                                           Optional ByVal Junk2 As String = "", _
                                           Optional ByVal Junk3 As String = "", _
                                           Optional ByVal Junk4 As String = "", _
                                           Optional ByVal Junk5 As String = "", _
                                           Optional ByVal Junk6 As String = "" _
                                           ) As String
        '*****************************************************************************************
        ' PURPOSE:      RETURN STRING BEFORE FIRST DELIMITER
        'ROUTINES CALLED OR USED:  StringWithoutJunk
        '****************************************************************************************

        Dim lngdummy As Integer
        Dim strDummy As String
        Dim lngIndex As Integer

        ' Same trim-then-scan as Strings_GetNextString, but on a ByVal copy: the caller's string
        ' is not changed and only the first token is returned.
        CompleteString = Strings_StringWithoutJunk(CompleteString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        ' Junk1 has no empty case, so leaving it out raises error 9999. Here any value that is not
        ' a listed name raises as well, including a literal character such as ",".
        Select Case Junk1
            Case "SPACE"
                Junk1 = " "
            Case "TAB"
                Junk1 = vbTab
            Case "FSLASH"
                Junk1 = "/"
            Case "BSLASH"
                Junk1 = "\"
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = ","
            Case "COLON"
                Junk1 = ":"
            Case "LINEFEED"
                Junk1 = vbLf
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select


        ' Junk2 to Junk6 may be empty, which leaves them as "" so they match no character; any
        ' other unlisted value raises error 9999.
        Select Case Junk2
            Case "SPACE"
                Junk2 = " "
            Case "TAB"
                Junk2 = vbTab
            Case "FSLASH"
                Junk2 = "/"
            Case "BSLASH"
                Junk2 = "\"
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = ","
            Case "COLON"
                Junk2 = ":"
            Case "LINEFEED"
                Junk2 = vbLf
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk3
            Case "SPACE"
                Junk3 = " "
            Case "TAB"
                Junk3 = vbTab
            Case "FSLASH"
                Junk3 = "/"
            Case "BSLASH"
                Junk3 = "\"
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = ","
            Case "COLON"
                Junk3 = ":"
            Case "LINEFEED"
                Junk3 = vbLf
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk4
            Case "SPACE"
                Junk4 = " "
            Case "TAB"
                Junk4 = vbTab
            Case "FSLASH"
                Junk4 = "/"
            Case "BSLASH"
                Junk4 = "\"
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = ","
            Case "COLON"
                Junk4 = ":"
            Case "LINEFEED"
                Junk4 = vbLf
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk5
            Case "SPACE"
                Junk5 = " "
            Case "TAB"
                Junk5 = vbTab
            Case "FSLASH"
                Junk5 = "/"
            Case "BSLASH"
                Junk5 = "\"
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = ","
            Case "COLON"
                Junk5 = ":"
            Case "LINEFEED"
                Junk5 = vbLf
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk6
            Case "SPACE"
                Junk6 = " "
            Case "TAB"
                Junk6 = vbTab
            Case "FSLASH"
                Junk6 = "/"
            Case "BSLASH"
                Junk6 = "\"
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = ","
            Case "COLON"
                Junk6 = ":"
            Case "LINEFEED"
                Junk6 = vbLf
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        ' DETERMINE ITEM TO BE PLACE IN STRING
        For lngdummy = 1 To Len(CompleteString)
            ' This scan has no carriage-return case, so with LINEFEED named a token ending in CR
            ' LF keeps the CR.
            strDummy = Mid(CompleteString, lngdummy, 1)
            Select Case strDummy
                Case Junk1
                    Exit For
                Case Junk2
                    Exit For
                Case Junk3
                    Exit For
                Case Junk4
                    Exit For
                Case Junk5
                    Exit For
                Case Junk6
                    Exit For
            End Select
            lngIndex = lngIndex + 1
        Next lngdummy
        ' lngIndex is the count of characters before the first delimiter, or the whole length if
        ' none is found.
        Return Left(CompleteString, lngIndex)
    End Function

    '''''  FUNCTION TO RETURN STRING AFTER FirstString     ''''

    Public Function Strings_StringAfterString( _
                               ByVal CompleteString As String, _
                               ByVal FirstString As String, _
                               Optional ByVal blnIgnoreCase As Boolean = False _
                               ) As String
        '*****************************************************************************************
        ' PURPOSE:      RETURNS THE TEXT AFTER A FIRST STRING
        '*****************************************************************************************

        Dim themarker As Integer

        ' Uppercased copies are used only to find the position; the text returned is cut from the
        ' original, so its case is kept.
        If blnIgnoreCase Then

            Dim strCompleteCaps As String = UCase(CompleteString)
            Dim strSearchCaps As String = UCase(FirstString)

            themarker = strCompleteCaps.IndexOf(strSearchCaps)

        Else
            themarker = CompleteString.IndexOf(FirstString)
        End If

        If themarker = -1 Then Return ""
        ' Example: "Key=Value" after "key=" with blnIgnoreCase gives marker 0 and returns "Value";
        ' if the search text is not found, the result is "".
        Return CompleteString.Substring(themarker + Len(FirstString))

    End Function

    Public Function Strings_StringContainsString(ByVal strLong As String, ByVal strShort As String) As Boolean
        Dim lngcounter As Integer
        Dim lngLenShortString As Integer
        lngLenShortString = Len(strShort)
        ' The window slides from 0 to Len(strLong) - Len(strShort). A strShort longer than strLong
        ' gives no iterations and the default False, and an empty strShort matches at position 0
        ' and returns True.
        For lngcounter = 0 To Len(strLong) - lngLenShortString
            If strLong.Substring(lngcounter, lngLenShortString) = strShort Then
                Return True
            End If
        Next lngcounter
    End Function

    '''''''''''' FUNCTION FirstStringAfterString      ''''''''''''

    Public Function Strings_FirstStringAfterString _
                (ByVal CompleteString As String, _
                 ByVal FirstString As String, _
                 ByVal blnIgnoreCase As Boolean, _
                 Optional ByVal Junk1 As String = "", _
                 Optional ByVal Junk2 As String = "", _
                 Optional ByVal Junk3 As String = "", _
                 Optional ByVal Junk4 As String = "", _
                 Optional ByVal Junk5 As String = "", _
                 Optional ByVal Junk6 As String = "") As String
        '*****************************************************************************************
        ' PURPOSE:      FINDS FIRST STRING AFTER A GIVEN STRING.  FIRST STRING AFTER THE
        '               GIVEN STRING CAN BE SEPARATED BY DELIMINTERS
        'ROUTINES CALLED OR USED:   Strings_GetNextString
        '*****************************************************************************************

        Dim strCompleteCaps As String
        Dim strFirstStringCaps As String
        Dim themarker As Integer

        Dim strReturnString As String
        Dim strIntermediateString As String

        ' Example: "Name: Bob Smith" with "Name:", False and "SPACE" leaves " Bob Smith" after the
        ' marker; Strings_GetNextString trims it and returns "Bob".
        If blnIgnoreCase Then
            strCompleteCaps = UCase(CompleteString)
            strFirstStringCaps = UCase(FirstString)
            themarker = strCompleteCaps.IndexOf(strFirstStringCaps)
        Else
            themarker = CompleteString.IndexOf(FirstString)
        End If

        If themarker = -1 Then Return ""

        strIntermediateString = CompleteString.Substring(themarker + Len(FirstString))
        ' The delimiter names are passed on unmapped because Strings_GetNextString maps them
        ' itself; a local copy is consumed, so CompleteString is not changed.
        Strings_GetNextString(strIntermediateString, strReturnString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        Return strReturnString
    End Function

    Public Function Strings_StringBeforeString(ByVal CompleteString As String, _
                                                      ByVal FirstString As String, _
                                                      ByVal blnIgnoreCase As Boolean) As String
        '*****************************************************************************************
        ' PURPOSE:      RETURNS THE TEXT BEFORE A FIRST STRING
        'ROUTINES CALLED OR USED:   None
        '*****************************************************************************************

        Dim strCompleteCaps As String
        Dim strFirstStringCaps As String
        Dim themarker As Integer

        If blnIgnoreCase Then
            strCompleteCaps = UCase(CompleteString)
            strFirstStringCaps = UCase(FirstString)
            themarker = strCompleteCaps.IndexOf(strFirstStringCaps)

        Else

            themarker = CompleteString.IndexOf(FirstString)
        End If

        ' An empty result means either the marker is missing or it sits at position 0; callers
        ' cannot tell which from the return value alone.
        If themarker = -1 Then Return ""

        Return Left(CompleteString, themarker)

    End Function

    '''''''''''''''''' Strings_StringWithoutJunk  ''''''''''''''''

    Public Function Strings_StringWithoutJunk(ByVal strInput As String, _
                                   Optional ByVal Junk1 As String = "", _
                                   Optional ByVal Junk2 As String = "", _
                                   Optional ByVal Junk3 As String = "", _
                                   Optional ByVal Junk4 As String = "", _
                                   Optional ByVal Junk5 As String = "", _
                                   Optional ByVal Junk6 As String = "" _
                                   ) As String
        '*****************************************************************************************
        ' PURPOSE:      RETURNS USEFUL DATA WITHOUT EXTRA JUNK AT END OR BEGINNING
        'ROUTINES CALLED OR USED:  None
        '****************************************************************************************

        Dim strText As String
        Dim lngText, lngCount As Integer
        Dim strExtraChar As String

        ' Maps the names exactly as Strings_GetNextString does, and LINEFEED also sets
        ' strExtraChar to the carriage return.
        Select Case Junk1
            Case "SPACE"
                Junk1 = " "
            Case "TAB"
                Junk1 = vbTab
            Case "FSLASH"
                Junk1 = "/"
            Case "BSLASH"
                Junk1 = "\"
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = ","
            Case "COLON"
                Junk1 = ":"

            Case "LINEFEED"
                Junk1 = vbLf
                strExtraChar = vbCr
        End Select

        Select Case Junk2
            Case "SPACE"
                Junk2 = " "
            Case "TAB"
                Junk2 = vbTab
            Case "FSLASH"
                Junk2 = "/"
            Case "BSLASH"
                Junk2 = "\"
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = ","
            Case "COLON"
                Junk2 = ":"
            Case "LINEFEED"
                Junk2 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk3
            Case "SPACE"
                Junk3 = " "
            Case "TAB"
                Junk3 = vbTab
            Case "FSLASH"
                Junk3 = "/"
            Case "BSLASH"
                Junk3 = "\"
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = ","
            Case "COLON"
                Junk3 = ":"
            Case "LINEFEED"
                Junk3 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk4
            Case "SPACE"
                Junk4 = " "
            Case "TAB"
                Junk4 = vbTab
            Case "FSLASH"
                Junk4 = "/"
            Case "BSLASH"
                Junk4 = "\"
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = ","
            Case "COLON"
                Junk4 = ":"
            Case "LINEFEED"
                Junk4 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk5
            Case "SPACE"
                Junk5 = " "
            Case "TAB"
                Junk5 = vbTab
            Case "FSLASH"
                Junk5 = "/"
            Case "BSLASH"
                Junk5 = "\"
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = ","
            Case "COLON"
                Junk5 = ":"
            Case "LINEFEED"
                Junk5 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        Select Case Junk6
            Case "SPACE"
                Junk6 = " "
            Case "TAB"
                Junk6 = vbTab
            Case "FSLASH"
                Junk6 = "/"
            Case "BSLASH"
                Junk6 = "\"
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = ","
            Case "COLON"
                Junk6 = ":"
            Case "LINEFEED"
                Junk6 = vbLf
                strExtraChar = vbCr
            Case ""
        End Select

        ' Counts leading junk (the six characters plus strExtraChar) until the first other
        ' character, then drops that many from the front; input made only of junk becomes empty.
        If Len(strInput) > 0 Then
            For lngText = 1 To Len(strInput)
                strText = Mid(strInput, lngText, 1)
                Select Case strText
                    Case Junk1
                        lngCount = lngCount + 1
                    Case Junk2
                        lngCount = lngCount + 1
                    Case Junk3
                        lngCount = lngCount + 1
                    Case Junk4
                        lngCount = lngCount + 1
                    Case Junk5
                        lngCount = lngCount + 1
                    Case Junk6
                        lngCount = lngCount + 1
                    Case strExtraChar
                        lngCount = lngCount + 1
                    Case Else
                        Exit For
                End Select
            Next lngText
            strInput = Right(strInput, Len(strInput) - lngCount)
        End If

        lngCount = 0
        If Len(strInput) > 0 Then
            ' Counts junk back from the end and matches only the six characters, so a carriage
            ' return is stripped only at the front. Because the leading pass stopped on a
            ' character outside a larger set, the first character is never junk here, so the loop
            ' exits before Mid is called with 0.
            For lngText = Len(strInput) To 0 Step -1
                strText = Mid(strInput, lngText, 1)
                Select Case strText
                    Case Junk1
                        lngCount = lngCount + 1
                    Case Junk2
                        lngCount = lngCount + 1
                    Case Junk3
                        lngCount = lngCount + 1
                    Case Junk4
                        lngCount = lngCount + 1
                    Case Junk5
                        lngCount = lngCount + 1
                    Case Junk6
                        lngCount = lngCount + 1
                    Case Else
                        Exit For
                End Select
            Next lngText
            ' Example with "SPACE": "  hi  " becomes "hi  " after the leading pass and "hi" here.
            strInput = Left(strInput, Len(strInput) - lngCount)
        End If

        Return strInput

    End Function

    Public Function Strings_Line(ByVal N As Integer) As String
        Dim lngCounter As Integer
        For lngCounter = 1 To N
            ' The result starts as Nothing, which concatenates as empty, so N = 3 gives "---"; N
            ' of 0 or less skips the loop and returns Nothing.
            Strings_Line = Strings_Line + "-"
        Next
    End Function

    Function Strings_FileNameFromPath(ByVal strPath As String) As String

        Dim LastBackslash As Integer

        ' With no backslash or forward slash the result is Nothing.
        If strPath.IndexOfAny("\/") > -1 Then
            ' The string converts to a character array, so the last backslash or forward slash is
            ' found. Example: "C:\dir/file.txt" has its last separator at 6 of 15 characters, so
            ' Right keeps 8 and returns "file.txt"; a path ending in a separator gives "".
            LastBackslash = strPath.LastIndexOfAny("\/")
            Strings_FileNameFromPath = Right(strPath, strPath.Length - LastBackslash - 1)
        End If

    End Function

End Module
