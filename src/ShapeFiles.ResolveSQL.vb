Partial Public Class ShapeFiles
    Implements IDisposable

    '''******************************************************************************
    '''
    ''' Name: ResolveSQLFromText
    '''
    ''' In String > vString - SQL to resolve to a result
    '''
    ''' Out String > vData - Record results from the SHAPE or dBASE file
    '''
    '''
    '''
    ''' Returns Boolean > FALSE if Field record does not satisfy the select criteria
    '''
    ''' String Description Resolve the a SQL request provided from earlier process
    '''
    '''
    ''' Date: 17-Jan-2018
    ''' Changed:
    ''' *****************************************************************************

    Private Function ResolveSQLFromText(ByRef vString As String, ByRef vData As String) As Boolean

        ' vData holds one record as fixed-width text, with the fields laid end to end in the order
        ' of mvarShapeFields. Throughout, bfound = False means the record passes. It is inverted
        ' once at proc_exit, so each test below clears bfound on a match, and the NOT forms start
        ' from False.
        Dim wsfield As String = Nothing
        Dim wbfield As Object = DBNull.Value
        Dim wbvalue As Object = DBNull.Value
        Dim wsWord As String = Nothing
        Dim wnfieldstart As Short = 0
        Dim wnExponent As Short = 0
        Dim wsDay As String = Nothing
        Dim wnMonth As Short = 0
        Dim wsYear As String = Nothing
        Dim wsFind As String = Nothing
        Dim wnFindAt As Integer = 0
        Dim bfound As Boolean = False
        Dim wstest As String = Nothing
        Dim wstestPC As String = Nothing
        Dim wbCounter As Short = 0

        'PARSE THE STRING>
        'Get the left most position marker.

        'Parse for the required condition
        bfound = True
        ' Order matters. The two-character operators are tested before "=", "<" and ">" because
        ' they contain them. The symbols are tested before the keywords, so any "=", "<" or ">" in
        ' the line, even inside a quoted value, selects a comparison. " NOT IN ", " NOT LIKE " and
        ' " NOT IS NULL" come before their plain forms, which they contain.
        If InStr(vString, "!=") > 0 Then
            wsFind = "!="
        ElseIf InStr(vString, "<>") > 0 Then
            wsFind = "<>"
        ElseIf InStr(vString, "<=") > 0 Then
            wsFind = "<="
        ElseIf InStr(vString, ">=") > 0 Then
            wsFind = ">="
        ElseIf InStr(vString, "=") > 0 Then
            wsFind = "="
        ElseIf InStr(vString, "<") > 0 Then
            wsFind = "<"
        ElseIf InStr(vString, ">") > 0 Then
            wsFind = ">"
        ElseIf InStr(vString, " NOT IN ") > 0 Then
            wsFind = "NOT IN"
        ElseIf InStr(vString, " NOT LIKE ") > 0 Then
            wsFind = "NOT LIKE"
        ElseIf InStr(vString, " NOT IS NULL") > 0 Then
            wsFind = "NOT IS NULL"
        ElseIf InStr(vString, " IN ") > 0 Then
            wsFind = "IN"
        ElseIf InStr(vString, " LIKE ") > 0 Then
            wsFind = "LIKE"
        ElseIf InStr(vString, " IS NULL") > 0 Then
            wsFind = "IS NULL"
        Else
            wsfield = Nothing
        End If


        ' A keyword is found with the spaces around it, as it was detected, so the IN of "MINING IN
        ' (1, 2)" is the operator and not the letters inside the field name.
        If wsFind Like "[A-Z]*" Then
            wnFindAt = InStr(vString & " ", " " & wsFind & " ") + 1
        Else
            wnFindAt = InStr(vString, wsFind)
        End If

        ' The field name is everything left of the operator, trimmed, so "[Land Use] = 'Park'"
        ' gives "[Land Use]".
        wsfield = Trim(Left$(vString, wnFindAt - 1)) 'Take remaining string
        'wsfield is the remaining string upto the instructions wsfind

        'Enforce square brackets as field delimiters to accommodate for Spaces in Names
        If Left(wsfield, 1) = "[" And Right(wsfield, 1) = "]" Then
            ' The brackets are dropped so "[Land Use]" is matched against the field list as "Land
            ' Use".
            wsfield = Mid(wsfield, 2, Len(wsfield) - 2)
        End If

        'CHECK FIELD NAMES(s):
        'Find the left most position of remaining string
        For wbCounter = 1 To mvarShapeFields.Count

            ' The loop exits before this field's size is added, so wnfieldstart is the sum of the
            ' sizes of the preceding fields only.
            If mvarShapeFields(wbCounter).FieldName = wsfield Then
                Exit For
            End If

            ' For example, sizes 10, 4 and 8 with the third field wanted give wnfieldstart = 14.
            wnfieldstart = wnfieldstart + mvarShapeFields(wbCounter).FieldSize

        Next

        ' Mid is 1-based, hence the +1, so the example above reads 8 characters from position 15.
        ' The slice is trimmed, so an all-blank field becomes an empty string.
        wsWord = Trim(Mid(vData, wnfieldstart + 1, mvarShapeFields(wbCounter).FieldSize))

        'RESOLVE THE WSWORD STRING VALUE INTO A RUN TIME ARRAY VALUE.
        Select Case mvarShapeFields(wsfield).FieldType

            ' This case keeps both sides as text: the filter value with one pair of quotes
            ' removed, and the record text right-trimmed. The record value is never DBNull here.
            Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCChar

                'Seperate off the string part
                wbfield = Trim(Right(vString, Len(vString) - (wnFindAt + (Len(wsFind) - 1))))

                'Enforce apostrophe as text field delimters to accommodate for embedded blanks
                If (Left(CStr(wbfield), 1) = "'" Or Left(CStr(wbfield), 1) = Chr(34)) Then
                    ' Only the first character is checked. The last one is dropped as if it were
                    ' the closing quote.
                    wbfield = Mid(CStr(wbfield), 2, Len(wbfield) - 2)
                End If

                wbvalue = RTrim(wsWord)

            Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCNumber

                ' IN and LIKE, and their NOT forms, keep the text so the list or pattern survives.
                ' Val would stop at the opening parenthesis or wildcard and give 0.
                If (wsFind <> "IN") And (wsFind <> "LIKE") And (wsFind <> "NOT IN") And (wsFind <> "NOT LIKE") Then 'Seperate off the number part
                    ' The filter value is the text after the operator. In "AREA >= 12.5", InStr
                    ' finds ">=" at 6, so Right takes 12 - (6 + 1) = 5 characters, " 12.5".
                    wbfield = Val(Trim(Microsoft.VisualBasic.Right(vString, Len(vString) - (wnFindAt + (Len(wsFind) - 1)))))
                Else
                    wbfield = Trim(Microsoft.VisualBasic.Right(vString, Len(vString) - (wnFindAt + (Len(wsFind) - 1))))
                End If


                ' Comparing with Nothing treats it as "", so a blank field yields DBNull rather
                ' than 0.
                If wsWord <> Nothing Then

                    'ENFORCE NUMBER DELIMTERS TO ACCOMMODATE FOR EG THE , IN 4,500 OR THE . IN 4.50 IN?
                    If InStr(wsWord, mvardbfDelimiter) > 0 Then
                        ' Val only accepts "." as the decimal point, so the whole and fractional
                        ' parts are parsed separately. The sign comes from a leading minus, and
                        ' the fraction is scaled by its digit count. With "," as
                        ' the delimiter, "-4,50" gives -4 + (-1 × 50 × 10^-2) = -4.5.
                        wbvalue = Val(Microsoft.VisualBasic.Left(wsWord, InStr(wsWord, mvardbfDelimiter) - 1)) + (IIf(Microsoft.VisualBasic.Left(wsWord, 1) = "-", -1, 1) _
                                  * Val(Microsoft.VisualBasic.Right(wsWord, Microsoft.VisualBasic.Len(wsWord) - InStr(wsWord, mvardbfDelimiter))) _
                                  * 10 ^ -(Microsoft.VisualBasic.Len(wsWord) - InStr(wsWord, mvardbfDelimiter)))

                    Else
                        wbvalue = Val(wsWord)
                    End If

                Else
                    wbvalue = DBNull.Value
                End If

            Case ArcShapeFileDLL.ShapeFields.eSFFieldType.sfBoolean

                ' The match is case-insensitive. TRUE, T, YES and Y set True. Any other text,
                ' including FALSE, sets False.
                Select Case UCase(Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Right(vString, Microsoft.VisualBasic.Len(vString) - (wnFindAt + (Microsoft.VisualBasic.Len(wsFind) - 1)))))

                    Case "TRUE"
                        wbfield = True
                    Case "T"
                        wbfield = True
                    Case "YES"
                        wbfield = True
                    Case "Y"
                        wbfield = True
                    Case Else
                        wbfield = False
                End Select

                ' The stored flag is looked up inside "YyTt", so a single Y, y, T or t reads True,
                ' and a blank flag reads False.
                If wsWord <> Nothing AndAlso InStr("YyTt", wsWord) > 0 Then
                    wbvalue = True
                Else
                    wbvalue = False
                End If


            Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCDateTime 'CONVERT WSDATE TO DDMMYY, REMOVE THE SEVERAL DATE FORMATS, ALL TO THE SAME NONE ONLY THE YEAR NEEDED

                ' The filter date is parsed by CDate from the text after the operator, so the
                ' forms it accepts follow the current culture.
                wbfield = CDate(Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Right(vString, Microsoft.VisualBasic.Len(vString) - (wnFindAt + (Microsoft.VisualBasic.Len(wsFind) - 1)))))

                If wsWord <> Nothing Then

                    ' A stored date that Val reads as 0, such as all zeros, counts as empty and
                    ' yields DBNull.
                    If Val(wsWord) = 0 Then 'Empty date?
                        wbvalue = DBNull.Value
                        Exit Select
                    End If

                    'Break the string to its components and reform to leading day, month and year
                    If mvarInternationalData = True Then   'International "ddmmyyyy'
                        ' International records are read by position as ddmmyyyy, all others as
                        ' yyyymmdd, with no separators expected.
                        wsDay = Microsoft.VisualBasic.Left(wsWord, 2) & " "
                        wnMonth = Val(Microsoft.VisualBasic.Mid(wsWord, 3, 2))
                        wsYear = Microsoft.VisualBasic.Right(wsWord, 4)
                    Else
                        wsDay = Microsoft.VisualBasic.Right(wsWord, 2) & " "
                        wnMonth = Val(Microsoft.VisualBasic.Mid(wsWord, 5, 2))
                        wsYear = Microsoft.VisualBasic.Left(wsWord, 4)
                    End If

                    ' The month is spelled out so CDate receives day, month name and year, for
                    ' example month 03 as "March", instead of digits whose day and month order
                    ' could be read either way.
                    Select Case wnMonth

                        Case 1 : wsWord = wsDay & "January " & wsYear
                        Case 2 : wsWord = wsDay & "February " & wsYear
                        Case 3 : wsWord = wsDay & "March " & wsYear
                        Case 4 : wsWord = wsDay & "April " & wsYear
                        Case 5 : wsWord = wsDay & "May " & wsYear
                        Case 6 : wsWord = wsDay & "June " & wsYear
                        Case 7 : wsWord = wsDay & "July " & wsYear
                        Case 8 : wsWord = wsDay & "August " & wsYear
                        Case 9 : wsWord = wsDay & "September " & wsYear
                        Case 10 : wsWord = wsDay & "October " & wsYear
                        Case 11 : wsWord = wsDay & "November " & wsYear
                        Case 12 : wsWord = wsDay & "December " & wsYear

                    End Select

                    wbvalue = CDate(wsWord)

                Else
                    wbvalue = DBNull.Value
                End If

            ' This case also reads exponent notation. The mantissa gets the same delimiter
            ' handling as above and is multiplied by 10 to the exponent. With "," as the
            ' delimiter, "1,5E3" gives 1.5 × 10^3 = 1500, and "1,5E-3" gives 0.0015.
            Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCDoubleFloat

                'Seperate off the number part
                wbfield = Trim(Microsoft.VisualBasic.Right(vString, Len(vString) - (wnFindAt + (Len(wsFind) - 1))))

                If wsWord <> Nothing Then

                    If InStr(UCase(wbfield), "E") > 0 Then 'AN EXPONENTIAL
                        wnExponent = Val(Microsoft.VisualBasic.Right(wbfield, Microsoft.VisualBasic.Len(wbfield) - InStr(UCase(wbfield), "E")))
                        wbfield = Microsoft.VisualBasic.Left(wbfield, InStr(UCase(wbfield), "E") - 1)
                        If InStr(wbfield, mvardbfDelimiter) > 0 Then 'ENFORCE THE , . DELIMITER
                            wbfield = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(wbfield, InStr(wbfield, mvardbfDelimiter) - 1)) + (IIf(Microsoft.VisualBasic.Left(wbfield, 1) = "-", -1, 1) _
                                    * Val(Microsoft.VisualBasic.Right(wbfield, Microsoft.VisualBasic.Len(wbfield) - InStr(wbfield, mvardbfDelimiter))) _
                                    * 10 ^ -(Microsoft.VisualBasic.Len(wbfield) - InStr(wbfield, mvardbfDelimiter)))
                        Else
                            wbfield = Val(wbfield)
                        End If
                        If wnExponent <> 0 Then wbfield = wbfield * 10 ^ wnExponent
                    Else
                        If InStr(wbfield, mvardbfDelimiter) > 0 Then 'ENFORCE THE , . DELIMITER
                            wbfield = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(wbfield, InStr(wbfield, mvardbfDelimiter) - 1)) + (IIf(Microsoft.VisualBasic.Left(wbfield, 1) = "-", -1, 1) _
                                      * Val(Microsoft.VisualBasic.Right(wbfield, Microsoft.VisualBasic.Len(wbfield) - InStr(wbfield, mvardbfDelimiter))) _
                                      * 10 ^ -(Microsoft.VisualBasic.Len(wbfield) - InStr(wbfield, mvardbfDelimiter)))
                        Else
                            wbfield = Val(wbfield)
                        End If
                    End If

                    If InStr(UCase(wsWord), "E") > 0 Then 'AN EXPONENTIAL
                        wnExponent = Val(Microsoft.VisualBasic.Right(wsWord, Microsoft.VisualBasic.Len(wsWord) - (InStr(UCase(wsWord), "E"))))
                        wsWord = Microsoft.VisualBasic.Left(wsWord, InStr(UCase(wsWord), "E") - 1)
                        If InStr(wsWord, mvardbfDelimiter) > 0 Then 'ENFORCE THE , . DELIMITER
                            wbvalue = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(wsWord, InStr(wsWord, mvardbfDelimiter) - 1)) + (IIf(Microsoft.VisualBasic.Left(wsWord, 1) = "-", -1, 1) _
                                        * Val(Microsoft.VisualBasic.Right(wsWord, Microsoft.VisualBasic.Len(wsWord) - InStr(wsWord, mvardbfDelimiter))) _
                                        * 10 ^ -(Microsoft.VisualBasic.Len(wsWord) - InStr(wsWord, mvardbfDelimiter)))
                        Else
                            wbvalue = Val(wsWord)
                        End If
                        If wnExponent <> 0 Then wbvalue = wbvalue * 10 ^ wnExponent
                    Else
                        If InStr(wsWord, mvardbfDelimiter) > 0 Then 'ENFORCE THE , . DELIMITER
                            wbvalue = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(wsWord, InStr(wsWord, mvardbfDelimiter) - 1)) + (IIf(Microsoft.VisualBasic.Left(wsWord, 1) = "-", -1, 1) _
                                      * Val(Microsoft.VisualBasic.Right(wsWord, Microsoft.VisualBasic.Len(wsWord) - InStr(wsWord, mvardbfDelimiter))) _
                                      * 10 ^ -(Microsoft.VisualBasic.Len(wsWord) - InStr(wsWord, mvardbfDelimiter)))
                        Else
                            wbvalue = Microsoft.VisualBasic.Val(wsWord)
                        End If
                    End If
                Else
                    wbvalue = DBNull.Value
                End If

        End Select

        ' A record with no value passes no comparison; only IS NULL and NOT IS NULL test for it.
        If IsDBNull(wbvalue) And InStr(wsFind, "IS NULL") = 0 Then GoTo proc_exit

        ' Each comparison puts the record value on the left, so "AREA < 10" passes a record whose
        ' AREA is below 10.
        Select Case UCase(wsFind)
            Case "="
                If wbvalue = wbfield Then
                    bfound = False : GoTo proc_exit
                End If

            Case "<"
                If wbvalue < wbfield Then
                    bfound = False : GoTo proc_exit
                End If

            Case "<="
                If wbvalue <= wbfield Then
                    bfound = False : GoTo proc_exit
                End If

            Case ">"
                If wbvalue > wbfield Then
                    bfound = False : GoTo proc_exit
                End If

            Case ">="
                If wbvalue >= wbfield Then
                    bfound = False : GoTo proc_exit
                End If

            Case "<>", "!="
                If wbvalue <> wbfield Then
                    bfound = False : GoTo proc_exit
                End If

            ' Only a leading and/or trailing % or * acts as a wildcard. With both, the test is a
            ' substring search. With leading only, the record must end with the rest of the
            ' pattern; with trailing only, it must start with it; with neither, the match is
            ' exact. "%ville" compares the last 5 characters of the record value with "ville".
            Case "LIKE"
                'Condition: % or * covering first character not dealt with?
                If Microsoft.VisualBasic.Left(wbfield, 1) = "%" Or Microsoft.VisualBasic.Left(wbfield, 1) = "*" Then
                    'Condition: % or * covering last character?
                    If Microsoft.VisualBasic.Right(wbfield, 1) = "%" Or Microsoft.VisualBasic.Right(wbfield, 1) = "*" Then
                        ' No GoTo is needed here because control falls through End Select to
                        ' proc_exit.
                        If InStr(wbvalue, Mid(wbfield, 2, Len(wbfield) - 2)) > 0 Then bfound = False
                        'Condition: % or * in the middle covering last charcters
                    ElseIf Microsoft.VisualBasic.Right(wbvalue, Microsoft.VisualBasic.Len(wbfield) - 1) = Microsoft.VisualBasic.Right(wbfield, Microsoft.VisualBasic.Len(wbfield) - 1) Then
                        bfound = False : GoTo proc_exit
                    End If
                    'Condition: % or * covering last character
                ElseIf Microsoft.VisualBasic.Right(wbfield, 1) = "%" Or Microsoft.VisualBasic.Right(wbfield, 1) = "*" Then
                    'Condition: % or * covering first and last charcter not dealt with
                    If Microsoft.VisualBasic.Left(wbvalue, Microsoft.VisualBasic.Len(wbfield) - 1) = Microsoft.VisualBasic.Left(wbfield, Microsoft.VisualBasic.Len(wbfield) - 1) Then
                        bfound = False : GoTo proc_exit
                    End If
                Else
                    If wbvalue = wbfield Then
                        bfound = False : GoTo proc_exit
                    End If
                End If

            ' NOT LIKE starts as passing and fails the record on the same pattern tests LIKE uses.
            Case "NOT LIKE"
                bfound = False
                'Condition: % or * covering first character not dealt with?
                If Microsoft.VisualBasic.Left(wbfield, 1) = "%" Or Microsoft.VisualBasic.Left(wbfield, 1) = "*" Then
                    'Condition: % or * covering last character?
                    If Microsoft.VisualBasic.Right(wbfield, 1) = "%" Or Microsoft.VisualBasic.Right(wbfield, 1) = "*" Then
                        'Condition: % or * covering last charcters.
                        If InStr(wbvalue, Mid(wbfield, 2, Len(wbfield) - 2)) > 0 Then bfound = True
                        'Condition: % or * covering last character
                    ElseIf Microsoft.VisualBasic.Right(wbvalue, Microsoft.VisualBasic.Len(wbfield) - 1) = Microsoft.VisualBasic.Right(wbfield, Microsoft.VisualBasic.Len(wbfield) - 1) Then
                        bfound = True : GoTo proc_exit
                    End If
                Else
                    'Condition: % or * covering first character?
                    If Microsoft.VisualBasic.Right(wbfield, 1) = "%" Or Microsoft.VisualBasic.Right(wbfield, 1) = "*" Then
                        'Condition: % or * covering first and last charcter not dealt with
                        If Microsoft.VisualBasic.Left(wbvalue, Microsoft.VisualBasic.Len(wbfield) - 1) = Microsoft.VisualBasic.Left(wbfield, Microsoft.VisualBasic.Len(wbfield) - 1) Then
                            bfound = True : GoTo proc_exit
                        End If
                        'Condition: Exact Match
                    Else
                        If wbvalue = wbfield Then
                            bfound = True : GoTo proc_exit
                        End If
                    End If
                End If

            Case "IN"
                ' The outer two characters, normally the parentheses, are dropped, so "('A', 'B')"
                ' leaves "'A', 'B'".
                wstest = Mid(wbfield, 2, Len(wbfield) - 2)
                ' Items are split at every comma, so a quoted item cannot itself contain one. Each
                ' item is trimmed and loses one quote or double quote at each end before a text
                ' comparison.
                Do While InStr(wstest, ",") > 0
                    wstestPC = Trim(Microsoft.VisualBasic.Left(wstest, InStr(wstest, ",") - 1))
                    wstest = Microsoft.VisualBasic.Right(wstest, Len(wstest) - InStr(wstest, ","))
                    If Microsoft.VisualBasic.Left(wstestPC, 1) = "'" Then wstestPC = Microsoft.VisualBasic.Right(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If Microsoft.VisualBasic.Right(wstestPC, 1) = "'" Then wstestPC = Microsoft.VisualBasic.Left(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If Microsoft.VisualBasic.Left(wstestPC, 1) = Chr(34) Then wstestPC = Microsoft.VisualBasic.Right(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If Microsoft.VisualBasic.Right(wstestPC, 1) = Chr(34) Then wstestPC = Microsoft.VisualBasic.Left(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If wbvalue = wstestPC Then bfound = False : GoTo proc_exit
                Loop

                'CHECK THE LAST IN FIELD PASS THROUGH THE LOOP
                wstest = Trim(wstest)
                ' The last item has no trailing comma, so the loop never reaches it and it is
                ' checked here.
                If Microsoft.VisualBasic.Left(wstest, 1) = "'" Then wstest = Microsoft.VisualBasic.Right(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If Microsoft.VisualBasic.Right(wstest, 1) = "'" Then wstest = Microsoft.VisualBasic.Left(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If Microsoft.VisualBasic.Left(wstest, 1) = Chr(34) Then wstest = Microsoft.VisualBasic.Right(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If Microsoft.VisualBasic.Right(wstest, 1) = Chr(34) Then wstest = Microsoft.VisualBasic.Left(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If wbvalue = wstest Then bfound = False : GoTo proc_exit

            Case "NOT IN"
                ' NOT IN starts as passing and fails as soon as an item equals the record value.
                bfound = False
                wstest = Mid(wbfield, 2, Len(wbfield) - 2)
                Do While InStr(wstest, ",") > 0
                    wstestPC = Trim(Microsoft.VisualBasic.Left(wstest, InStr(wstest, ",") - 1))
                    wstest = Microsoft.VisualBasic.Right(wstest, Len(wstest) - InStr(wstest, ","))
                    If Microsoft.VisualBasic.Left(wstestPC, 1) = "'" Then wstestPC = Microsoft.VisualBasic.Right(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If Microsoft.VisualBasic.Right(wstestPC, 1) = "'" Then wstestPC = Microsoft.VisualBasic.Left(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If Microsoft.VisualBasic.Left(wstestPC, 1) = Chr(34) Then wstestPC = Microsoft.VisualBasic.Right(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If Microsoft.VisualBasic.Right(wstestPC, 1) = Chr(34) Then wstestPC = Microsoft.VisualBasic.Left(wstestPC, Microsoft.VisualBasic.Len(wstestPC) - 1)
                    If wbvalue = wstestPC Then bfound = True : GoTo proc_exit
                Loop

                'CHECK THE LAST IN FIELD PASS THROUGH THE LOOP
                wstest = Trim(wstest)
                If Microsoft.VisualBasic.Left(wstest, 1) = "'" Then wstest = Microsoft.VisualBasic.Right(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If Microsoft.VisualBasic.Right(wstest, 1) = "'" Then wstest = Microsoft.VisualBasic.Left(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If Microsoft.VisualBasic.Left(wstest, 1) = Chr(34) Then wstest = Microsoft.VisualBasic.Right(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If Microsoft.VisualBasic.Right(wstest, 1) = Chr(34) Then wstest = Microsoft.VisualBasic.Left(wstest, Microsoft.VisualBasic.Len(wstest) - 1)
                If wbvalue = wstest Then bfound = True : GoTo proc_exit

            ' Only the numeric and date branches ever set the record value to DBNull, so IS NULL
            ' can pass only for those field types.
            Case "IS NULL"
                If IsDBNull(wbvalue) Then bfound = False : GoTo proc_exit

            ' NOT IS NULL passes any record whose value is not DBNull, which includes every text
            ' and yes/no field.
            Case "NOT IS NULL"
                'Allow instructions to run through to the bottom

                If Not IsDBNull(wbvalue) Then bfound = False
                'Return a True record and allow for as many conditions to be tack together

        End Select

proc_exit:
        ' bfound is inverted here, so True means the record satisfies the condition.
        ResolveSQLFromText = Not (bfound)

    End Function


End Class
