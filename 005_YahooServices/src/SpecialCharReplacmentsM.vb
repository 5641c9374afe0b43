''' <summary>
''' Keeps a table of entity and character pairs in ReplaceCharsM.SpecCharRepAR and applies it in
''' either direction, alongside a numeric reference decoder and a character substitution pass.
''' </summary>
Module SpecialCharReplacmentsM
    ''' <summary>
    ''' L takes each character code during the over-127 scan in SpecCharConvert; being a public
    ''' module field, every caller shares it.
    ''' </summary>
    Public L, L1, L2, L3 As Long
    ''' <summary>
    ''' Even indexes hold the entity and the next odd index holds its character. The "X" loops step
    ''' k = 0, 2, 4 up to SpecCharNdx and the "A" loops step back from SpecCharNdx - 1 to 0, both
    ''' reading k + 1, so SpecCharNdx must be the last index, which is odd. '&amp;' is first, so it is
    ''' escaped first and unescaped last.
    ''' </summary>
    Public Sub SpecCharHouseKeeping()
        ReplaceCharsM.LoadReplaceCharsDat()
        ReplaceCharsM.SpecCharNdx = 0
        ReDim ReplaceCharsM.SpecCharRepAR(SpecCharNdx + 100)
        Dim k As Int16 = 0
        ReplaceCharsM.SpecCharRepAR(k) = "&amp;" : ReplaceCharsM.SpecCharRepAR(k + 1) = "&"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&copy;" : ReplaceCharsM.SpecCharRepAR(k + 1) = "©"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&reg;" : ReplaceCharsM.SpecCharRepAR(k + 1) = "®"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&acute;" : ReplaceCharsM.SpecCharRepAR(k + 1) = "´"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&lt;" : ReplaceCharsM.SpecCharRepAR(k + 1) = "<"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&gt;" : ReplaceCharsM.SpecCharRepAR(k + 1) = ">"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&quot;" : ReplaceCharsM.SpecCharRepAR(k + 1) = """"
        k += 2
        ReplaceCharsM.SpecCharRepAR(k) = "&#8482;" : ReplaceCharsM.SpecCharRepAR(k + 1) = "™"
        k += 2
        ' characters from intuit partners guide
        k -= 1
        ' Eight pairs leave k at 16, and one less gives 15, so the loops visit k = 0 to 14 and
        ' read up to index 15.
        ReplaceCharsM.SpecCharNdx = k
        ReDim Preserve ReplaceCharsM.SpecCharRepAR(k)
    End Sub
    ''' <summary>
    ''' "A" turns entities into characters and "X" turns characters into entities. Any other value
    ''' returns the text after only the optional hex pass. S is a copy and pS is never reassigned,
    ''' so the caller's string stays as it was despite ByRef.
    ''' </summary>
    Public Function SpecCharConvert(ByRef pS As String, ByRef pConverTo As String, _
    Optional ByRef pConvertASCIAcc As Boolean = False, Optional ByRef pConvertQ2 As String = "™", _
    Optional pHexRemove As Boolean = False, Optional pRemoveOver127 As Boolean = False, _
    Optional pRemoveOver127Char As String = "_") As String

        ' convert all the Yahoo special characters to their html tags.
        ' flag any non ascii character as the "impossible question mark"
        Dim S0 As String = pS : Dim S As String = S0 : Dim SS, x As String
        Dim k, SSL As Integer
        ' This runs before the table. ReplaceHexCtls leaves the four-digit '&#8482;' alone, so the
        ' table still converts it.
        If pHexRemove Then S = ReplaceHexCtls(S)
        ' The table is built on the first call, while SpecCharNdx is still 0. In this single-line
        ' If the -3 assignment runs only after a build, and a negative SpecCharNdx makes the pair
        ' loops run zero times.
        If ReplaceCharsM.SpecCharNdx <= 0 Then
            If ReplaceCharsM.SpecCharNdx = 0 Then SpecCharHouseKeeping() : If ReplaceCharsM.SpecCharNdx < 0 Then ReplaceCharsM.SpecCharNdx = -3
        End If
        If pConverTo = "A" Then
            ' ReplaceSpecChars runs before the pairs, so a literal '®' becomes 'TM ', while an
            ' '&reg;' entity becomes '®' afterwards and keeps that form.
            If pConvertASCIAcc Then S = ReplaceSpecChars(S, , "!")
            For k = ReplaceCharsM.SpecCharNdx - 1 To 0 Step -2
                S = Replace(S, ReplaceCharsM.SpecCharRepAR(k), ReplaceCharsM.SpecCharRepAR(k + 1))
            Next k
            ' With the default, 'Is it?' comes back as 'Is it™'. An empty pConvertQ2 keeps
            ' question marks.
            If pConvertQ2 <> "" Then S = Replace(S, "?", pConvertQ2)
            If pRemoveOver127 Then
                ' The Mid statement overwrites a character in place, so the length stays SSL. Asc
                ' uses the ANSI code page, and because this runs after the '?' step, a '™'
                ' substitute is replaced too if its code there is above 127.
                SSL = Len(S)
                For k = 1 To SSL
                    L = Asc(Mid(S, k, 1))
                    If L > 127 Then
                        Mid(S, k, 1) = pRemoveOver127Char
                    End If
                Next k
            End If
        ElseIf pConverTo = "X" Then
            For k = 0 To ReplaceCharsM.SpecCharNdx Step 2
                S = Replace(S, ReplaceCharsM.SpecCharRepAR(k + 1), ReplaceCharsM.SpecCharRepAR(k))
            Next k
        Else
        End If
        Return S
    End Function
    ''' <summary>
    ''' Gives the same "A" and "X" conversions as SpecCharConvert without the hex and over-127
    ''' options. pConvertQ2 is an Object, so the test and Replace below depend on late-bound
    ''' conversion to String.
    ''' </summary>
    Public Function MakeCleanXML(ByRef pS As String, ByRef pConverTo As String, _
    Optional ByRef pConvertASCIAcc As Boolean = False, Optional ByRef pConvertQ2 As Object = "™") As String

        ' convert all the Yahoo special characters to their html tags.
        ' flag any non ascii character as the "impossible question mark"
        Dim S0 As String = pS
        Dim S As String = S0
        Dim k As Int16
        If ReplaceCharsM.SpecCharNdx <= 0 Then
            If ReplaceCharsM.SpecCharNdx = 0 Then SpecCharHouseKeeping()
            If ReplaceCharsM.SpecCharNdx < 0 Then ReplaceCharsM.SpecCharNdx = -3
        End If
        If pConverTo = "A" Then
            If pConvertASCIAcc Then S = ReplaceSpecChars(S, , "!")
            For k = ReplaceCharsM.SpecCharNdx - 1 To 0 Step -2
                S = Replace(S, ReplaceCharsM.SpecCharRepAR(k), ReplaceCharsM.SpecCharRepAR(k + 1))
            Next k
            If pConvertQ2 <> "" Then S = Replace(S, "?", pConvertQ2)
        ElseIf pConverTo = "X" Then
            For k = 0 To ReplaceCharsM.SpecCharNdx Step 2
                S = Replace(S, ReplaceCharsM.SpecCharRepAR(k + 1), ReplaceCharsM.SpecCharRepAR(k))
            Next k
        Else
        End If
        Return S
ER0:
        Ern = Err.Number : Erd = Err.Description : Msg = "Make Clean XML Err=" & Ern & " " & Erd
        FnDebug(Msg) : If MyTesting Then Stop : Resume Next
        FnDebug(Msg & vbCrLf & S)
        Return S0
    End Function
    ''' <summary>
    ''' Decodes &amp;#NNN; and &amp;#xHH; references into single characters. When an error occurs
    ''' and MyTesting is off, the input comes back unchanged.
    ''' </summary>
    Public Function ReplaceHexCtls(ByVal pS As Object) As String

        ' converts hex coded controls to their ascii code in a string
        On Error GoTo ER0
        Dim Ls As Int16 = Asc("a")
        Dim Us As Int16 = Asc("A")
        Dim Zs As Int16 = Asc("0")
        Dim xhx, Hx1, hvx, iHxO, k2, k, Ec, Ecx, xSt As Int32
        Dim k5, k6, m As Int16, itxt As Boolean, S1, S0, Hx, xHx1 As String, Ect As String
        Dim Stes As String = "123&#39;" : Stes = "123" & "&#x4b;" & "456" & Stes & "9876" 'is OK <b>
        S0 = pS : If pS = "" Then Return S0

        S1 = Stes : k5 = Len("&#") : Stes = pS : Hx = Stes

        xhx = 1 : k6 = 4 : itxt = False : m = 0 : xSt = 1
        ' At most six passes run, so no more than six references are decoded per call. Each pass
        ' searches after the previous '&#', so a reference left undecoded is passed over on the
        ' remaining passes.
        While Not (xhx = 0 Or m > 5)
            m += 1 : hvx = 0
            k5 = Len("&#") : k = 0 : itxt = False
            xhx = InStr(xSt, Hx, "&#")
            If xhx > 0 Then ' then look for &#0;
                xSt = xhx + 1
                xhx += Len("&#")
                iHxO = InStr(xhx, Hx, ";") ' get first ";" after "&#"
                If iHxO > 0 Then
                    Hx1 = iHxO - xhx ' get length of String to convert
                    If Mid(Hx, xhx, 1) = "x" Then
                        k6 = k6 + 1
                        itxt = True : xhx += 1 : Hx1 -= 1 : k5 += 1 ' is hex text
                    End If
                    ' k6 starts at 4, so a decimal reference needs three digits or fewer. k6 grows
                    ' by one for each hex reference and never resets within the call.
                    If Hx1 < k6 Then
                        iHxO += 1
                        Stes = Mid(Hx, xhx, Hx1) : If itxt Then
                            Stes = LCase(Stes)
                            ' Digits are summed from the right, each weighted by 16 to the power
                            ' of its position. '&#x41;' gives 4*16 + 1 = 65, and Chr(65) = 'A'.
                            For k2 = Len(Stes) To 1 Step -1
                                Ect = Mid(Stes, k2, 1)
                                Ec = 16 ^ (Len(Stes) - k2)
                                If Ect >= "0" And Ect <= "9" Then
                                    Ecx = Asc(Ect) - Zs : k = Ecx * Ec : hvx += k
                                Else
                                    Ecx = Asc(Ect) - Ls : k = (Ecx + 10) * Ec : hvx += k
                                End If
                                xhx = xhx
                                ' convert to # then to char
                            Next k2
                            ' A value above 255 ends decoding for the call, keeping only the
                            ' earlier replacements.
                            If hvx > 255 Then Exit While
                            xHx1 = Chr(hvx)
                            xhx = xhx
                        Else
                            ' The digit text is implicitly converted to a number. Non-numeric text
                            ' raises an error and goes to ER0.
                            xHx1 = Chr(Stes)
                        End If
                        ' xhx - k5 - 1 is the position just before '&'. For 'ab&#65;c', xhx is 5
                        ' and k5 is 2, so Left keeps 'ab', iHxO moves past ';' to 8, and the
                        ' result is 'abAc'.
                        Stes = Left(Hx, xhx - k5 - 1) & xHx1 & Mid(Hx, iHxO)
                        Hx = Stes
                    End If
                End If
                xhx = 1
            End If
        End While
        Return Hx
ER0:
        Ern = Err.Number : Erd = Err.Description : Msg = "Replace Hex Ctls Err=" & Ern & " Hex(" & Hex(Ern) & ") " & Erd
        FnDebug(Msg) : If MyTesting Then Stop : Resume Next
        FnDebug(Msg)
        Return S0
    End Function
    ''' <summary>
    ''' The stages run in a fixed order: the fixed list, the optional 129 to 255 sweep, the
    ''' ReplaceCharsAR pairs, and then the ampersand and '®' handling.
    ''' </summary>
    Public Function ReplaceSpecChars(ByRef pS As String, Optional ByRef pAll As Boolean = False, _
    Optional ByRef pRepChar As String = "!", Optional ByRef pDoAmps As Boolean = True, _
    Optional ByRef pDoEach As Boolean = True, Optional ByRef pToXML As Boolean = False) As String

        ' changes chars Chr(186) to " " and changes
        ' Chr(129) to Chr(255) to pRepChar in  pS or
        ' if no replace Char then to "!"
        Dim k, m, mi, k1, m1 As Int32, S0 As String = pS, S As String = S0
        On Error GoTo ER0
        If pS = "" Then Return (pS)
        If pDoEach Then
            ' replace some common problem chars
            S = Replace(S, Chr(186), " ") : S = Replace(S, Chr(160), " ")
            S = Replace(S, Chr(188), " 1/4 ")
            S = Replace(S, Chr(189), " 1/2 ")
            S = Replace(S, Chr(190), " 3/4 ")
            S = Replace(S, Chr(193), "A") : S = Replace(S, Chr(209), "N") : S = Replace(S, Chr(211), "o")
            S = Replace(S, Chr(223), " ") : S = Replace(S, Chr(228), "a") : S = Replace(S, Chr(229), "a")
            S = Replace(S, Chr(232), "e") : S = Replace(S, Chr(233), "e") : S = Replace(S, Chr(237), "i")
            S = Replace(S, Chr(241), "n") : S = Replace(S, Chr(252), "u")
        End If
        ' The fixed list has already run, so its mappings win: with both flags set, Chr(189)
        ' becomes ' 1/2 ' rather than pRepChar.
        If pAll Then ' 4-21-14' was > 126
            For k = 129 To 255
                S = Replace(S, Chr(k), pRepChar)
            Next k
        End If
        ' UBound is probed under Resume Next, so an unset ReplaceCharsAR skips the pairs without
        ' jumping to ER0. k > 0 needs at least two elements, and an odd last element is ignored.
        k = -9 : On Error Resume Next : k = UBound(ReplaceCharsAR)
        Ern = Err.Number : Erd = Err.Description : On Error GoTo ER0
        If Ern = 0 And k > 0 Then
            For k = 0 To UBound(ReplaceCharsAR) Step 2
                If k + 1 > UBound(ReplaceCharsAR) Then Exit For
                S = Replace(S, ReplaceCharsAR(k), ReplaceCharsAR(k + 1))
            Next k
        End If
        If pDoAmps Then
            ' pToXML escapes every '&', including those already in entities, so '&amp;' becomes
            ' '&amp;amp;'. Otherwise '&amp;' is unescaped.
            If pToXML Then
                S = Replace(Replace(S, "&", "&amp;"), "®", "TM ")
            Else
                S = Replace(Replace(S, "&amp;", "&"), "®", "TM ")
            End If
        End If
        Return (S)
ER0:
        Ern = Err.Number : Erd = Err.Description : Msg = "Collection Replace Err=" & Ern & " " & Erd
        If MyTesting Then Stop : Resume Next
        FnDebug(Msg)
        ' This handler returns S as far as it got, not the original input.
        Resume L0
L0:     Return (S)
    End Function
End Module
