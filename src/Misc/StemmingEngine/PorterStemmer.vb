Namespace Misc.StemmingEngine

    ''' <summary>
    ''' The Porter stemming algorithm (M.F. Porter, 1980, "An algorithm for suffix stripping"):
    ''' five steps that strip English suffixes, so that "connected", "connecting" and
    ''' "connection" all give "connect".
    ''' </summary>
    Friend Class PorterStemmer
        Implements StemmerInterface

        ''' <summary>
        ''' The word as characters. Only indexes 0 to k are part of the current word. Steps that
        ''' shorten it lower k and leave the old letters in place until SetTo rebuilds the array.
        ''' </summary>
        Private b As Char()
        ''' <summary>
        ''' Index of the last letter of the current word.
        ''' </summary>
        Private k As Integer
        ''' <summary>
        ''' Index of the last letter before the suffix that Ends last matched. M, VowelInStem and
        ''' SetTo all work on 0 to j, so each must follow the Ends call that set it.
        ''' </summary>
        Private j As Integer

        Public Function stemTerm(ByVal s As String) As String Implements StemmerInterface.stemTerm
            ' Words of two letters or fewer are returned unchanged. This also ensures k is at
            ' least 2, so Step1ab can read b(k - 1).
            If s Is Nothing OrElse s.Length <= 2 Then Return s
            b = s.ToCharArray()
            k = b.Length - 1
            Step1ab()
            ' If Step1ab leaves a single letter, the later steps are skipped.
            If k > 0 Then
                Step1c()
                Step2()
                Step3()
                Step4()
                Step5()
            End If
            ' Only letters 0 to k are kept. Anything left beyond k by a lowered k is dropped here.
            Return New String(b, 0, k + 1)
        End Function

        ''' <summary>True when b(i) is a consonant.</summary>
        Private Function Cons(ByVal i As Integer) As Boolean
            Select Case b(i)
                Case "a"c, "e"c, "i"c, "o"c, "u"c
                    Return False
                Case "y"c
                    ' y counts as a consonant at the start of the word or after a vowel. In "toy"
                    ' the y is a consonant; in "syzygy" each y after a consonant is a vowel.
                    Return i = 0 OrElse Not Cons(i - 1)
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>The number of vowel-consonant sequences between 0 and j.</summary>
        Private Function M() As Integer
            ' Counts each vowel run that is followed by a consonant run. For "oats" with j = 3:
            ' the leading consonants are skipped (none here), "oa" is the vowel run, then "ts"
            ' gives n = 1, and the loop runs past j, so M is 1.
            Dim n As Integer = 0
            Dim i As Integer = 0
            Do
                If i > j Then Return n
                If Not Cons(i) Then Exit Do
                i += 1
            Loop
            i += 1
            Do
                Do
                    If i > j Then Return n
                    If Cons(i) Then Exit Do
                    i += 1
                Loop
                i += 1
                n += 1
                Do
                    If i > j Then Return n
                    If Not Cons(i) Then Exit Do
                    i += 1
                Loop
                i += 1
            Loop
        End Function

        Private Function VowelInStem() As Boolean
            For i As Integer = 0 To j
                If Not Cons(i) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' True only for a doubled consonant, as in the "pp" of "hopp". A doubled vowel such as
        ''' "ee" is false.
        ''' </summary>
        Private Function DoubleC(ByVal i As Integer) As Boolean
            Return i >= 1 AndAlso b(i) = b(i - 1) AndAlso Cons(i)
        End Function

        ''' <summary>consonant-vowel-consonant at i-2..i, the last not w, x or y.</summary>
        Private Function Cvc(ByVal i As Integer) As Boolean
            ' "hop" passes. "snow" fails because it ends in w. Step1ab and Step5 use this to add
            ' or keep a final e.
            If i < 2 OrElse Not Cons(i) OrElse Cons(i - 1) OrElse Not Cons(i - 2) Then Return False
            Return b(i) <> "w"c AndAlso b(i) <> "x"c AndAlso b(i) <> "y"c
        End Function

        Private Function Ends(ByVal s As String) As Boolean
            Dim length As Integer = s.Length
            ' A suffix longer than the whole word cannot match. When there is no match, j is left
            ' as it was.
            If length > k + 1 Then Return False
            If New String(b, k - length + 1, length) <> s Then Return False
            ' Sets j only on a match, so a failed Ends never disturbs the stem of an earlier
            ' match.
            j = k - length
            Return True
        End Function

        ''' <summary>Replaces the letters after j with s.</summary>
        Private Sub SetTo(ByVal s As String)
            ' Rebuilds the array, cutting off anything after j. For "ponies" matched on "ies", j =
            ' 2, so this gives "pon" plus "i", which is "poni", and k = 3.
            Dim word As String = New String(b, 0, j + 1) & s
            b = word.ToCharArray()
            k = j + s.Length
        End Sub

        Private Sub R(ByVal s As String)
            ' The suffix is replaced only when the stem before it has a measure above zero.
            ' "relational" becomes "relate", but "rational" stays as it is, because the stem "r"
            ' has measure 0.
            If M() > 0 Then SetTo(s)
        End Sub

        Private Sub Step1ab()
            If b(k) = "s"c Then
                If Ends("sses") Then
                    ' "caresses" becomes "caress". A word ending in "ss" matches no branch and
                    ' keeps its s, so "caress" stays. A single final s is dropped, so "cats"
                    ' becomes "cat".
                    k -= 2
                ElseIf Ends("ies") Then
                    SetTo("i")
                ElseIf b(k - 1) <> "s"c Then
                    k -= 1
                End If
            End If
            If Ends("eed") Then
                ' "agreed" becomes "agree" because the stem "agr" has measure 1. "feed" stays
                ' because "f" has measure 0.
                If M() > 0 Then k -= 1
            ElseIf (Ends("ed") OrElse Ends("ing")) AndAlso VowelInStem() Then
                ' Cuts "ed" or "ing" only when the stem has a vowel. "plastered" becomes
                ' "plaster"; "bled" stays because "bl" has no vowel.
                k = j
                If Ends("at") Then
                    SetTo("ate")
                ElseIf Ends("bl") Then
                    SetTo("ble")
                ElseIf Ends("iz") Then
                    SetTo("ize")
                ElseIf DoubleC(k) Then
                    ' Undoubles the final consonant, so "hopping" gives "hop". For l, s and z the
                    ' double is kept, so "falling" gives "fall".
                    k -= 1
                    If b(k) = "l"c OrElse b(k) = "s"c OrElse b(k) = "z"c Then k += 1
                Else
                    ' Resets j so that M and Cvc look at the whole cut word. "filing" gives "fil",
                    ' with measure 1, ending consonant-vowel-consonant, so it becomes "file".
                    j = k
                    If M() = 1 AndAlso Cvc(k) Then SetTo("e")
                End If
            End If
        End Sub

        Private Sub Step1c()
            ' "happy" becomes "happi". "sky" stays because "sk" has no vowel.
            If Ends("y") AndAlso VowelInStem() Then b(k) = "i"c
        End Sub

        ''' <summary>
        ''' Each row holds a suffix and its replacement. Order matters because the first matching
        ''' row ends the search: "ational" comes before "tional", so "ational" words never fall
        ''' through to the shorter row.
        ''' </summary>
        Private Shared ReadOnly Step2Suffixes As String(,) = {{"ational", "ate"}, {"tional", "tion"}, {"enci", "ence"}, {"anci", "ance"}, {"izer", "ize"}, {"bli", "ble"}, {"alli", "al"}, {"entli", "ent"}, {"eli", "e"}, {"ousli", "ous"}, {"ization", "ize"}, {"ation", "ate"}, {"ator", "ate"}, {"alism", "al"}, {"iveness", "ive"}, {"fulness", "ful"}, {"ousness", "ous"}, {"aliti", "al"}, {"iviti", "ive"}, {"biliti", "ble"}, {"logi", "log"}}

        ''' <summary>
        ''' An empty replacement removes the suffix outright, so "hopeful" gives "hope" and
        ''' "goodness" gives "good", each only when the stem's measure is above zero.
        ''' </summary>
        Private Shared ReadOnly Step3Suffixes As String(,) = {{"icate", "ic"}, {"ative", ""}, {"alize", "al"}, {"iciti", "ic"}, {"ical", "ic"}, {"ful", ""}, {"ness", ""}}

        ''' <summary>
        ''' Each of these suffixes is removed whole, with no replacement. Longer suffixes come
        ''' before shorter ones that they end with, such as "ement", then "ment", then "ent".
        ''' </summary>
        Private Shared ReadOnly Step4Suffixes As String() = {"al", "ance", "ence", "er", "ic", "able", "ible", "ant", "ement", "ment", "ent", "ion", "ou", "ism", "ate", "iti", "ous", "ive", "ize"}

        Private Sub Step2()
            ReplaceFirst(Step2Suffixes)
        End Sub

        Private Sub Step3()
            ReplaceFirst(Step3Suffixes)
        End Sub

        Private Sub ReplaceFirst(ByVal suffixes As String(,))
            For i As Integer = 0 To suffixes.GetLength(0) - 1
                ' The first suffix that matches ends the step, whether or not R replaces it.
                If Ends(suffixes(i, 0)) Then
                    R(suffixes(i, 1))
                    Return
                End If
            Next
        End Sub

        Private Sub Step4()
            For Each suffix As String In Step4Suffixes
                If Ends(suffix) Then
                    ' "ion" is removed only after s or t. In any other case the step ends without
                    ' trying later suffixes.
                    If suffix = "ion" AndAlso Not (j >= 0 AndAlso (b(j) = "s"c OrElse b(j) = "t"c)) Then Return
                    ' A measure above one is needed: "adoption" gives "adopt", whose measure is 2.
                    ' As with the other steps, the first matching suffix stops the search even
                    ' when nothing is removed.
                    If M() > 1 Then k = j
                    Return
                End If
            Next
        End Sub

        Private Sub Step5()
            j = k
            If b(k) = "e"c Then
                ' Drops a final e when the measure is above 1, or when it is 1 and the e does not
                ' follow a consonant-vowel-consonant. So "probate" gives "probat", while "rate"
                ' keeps its e.
                Dim a As Integer = M()
                If a > 1 OrElse (a = 1 AndAlso Not Cvc(k - 1)) Then k -= 1
            End If
            ' A double l is reduced to one only for a long enough word, so "controll" gives
            ' "control".
            If b(k) = "l"c AndAlso DoubleC(k) AndAlso M() > 1 Then k -= 1
        End Sub

    End Class

End Namespace
