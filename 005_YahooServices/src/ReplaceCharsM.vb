''' <summary>
''' Tables that SpecialCharReplacmentsM reads: SpecCharRepAR holds entity and character pairs that
''' SpecCharHouseKeeping fills, with SpecCharNdx its last index; ReplaceCharsAR holds from,to pairs
''' that ReplaceSpecChars applies, loaded by LoadReplaceCharsDat.
''' </summary>
Module ReplaceCharsM
    Public SpecCharNdx As Integer = 0
    Public SpecCharRepAR() As String
    Public ReplaceCharsAR() As String
    ''' <summary>
    ''' ReplaceChars.dat in the program's folder overrides the built-in table. It holds "from,to"
    ''' pairs separated by commas or CRLF line breaks; a from entry "A" followed by a number is
    ''' that character code, for example "A128".
    ''' </summary>
    Public Function LoadReplaceCharsDat() As Boolean
        Dim Fn As String = My.Application.Info.DirectoryPath & "\ReplaceChars.dat", s As String
        Dim k As Integer
        If My.Computer.FileSystem.FileExists(Fn) Then
            s = My.Computer.FileSystem.ReadAllText(Fn)
        Else
            s = "†,+,‡,+,‰,%,™,tm,~,s,–,-,—,-,¡,i,¢,c,£,e,¤,c,¥,y,¦,l,§,s,¨,.,©,c,ª,a,«,',¬,]," & ChrW(173) & ",-,®,c,¯,-,°,o,±,+,²,2,³,3,´,',µ,u,¶,p,·,.,¸,.,¹,1,º,0,»,),¼,4,½,2,¾,3,¿,?," & _
                "À,A,Á,A,Â,A,Ã,A,Ä,A,Å,A,Æ,E,Ç,C,È,E,É,E,Ê,E,Ë,E,Ì,I,Í,I,Î,I,Ï,I,Ð,D,Ñ,N,Ò,O,Ó,O,Ô,O,Õ,O,Ö,O,×,x,Ø,O,Ù,U,Ú,u,Û,u,Ü,u,Ý,y,Þ,t,ß,b," & _
                "à,a,á,a,â,a,ã,a,ä,a,å,a,æ,e,ç,c,è,e,é,e,ê,e,ë,e,ì,i,í,i,î,i,ï,i,ð,o,ñ,n,ò,o,ó,o,ô,o,õ,o,ö,o,÷,/,ø,o,ù,u,ú,u,û,u,ü,u,ý,y,þ,p,ÿ,y"
        End If
        ReplaceCharsAR = Split(Replace(s, NL, ","), ",")
        For k = 0 To UBound(ReplaceCharsAR) Step 2
            If Len(ReplaceCharsAR(k)) > 1 And UCase(Left(ReplaceCharsAR(k), 1)) = "A" Then
                ReplaceCharsAR(k) = Chr(Val(Mid(ReplaceCharsAR(k), 2)))
            End If
        Next
        Return True
    End Function
End Module
