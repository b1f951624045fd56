Friend Class CommonStrings
    Public Shared Function MatchTexts(ByVal shortertext As String, ByVal longertext As String, casesensitive As Boolean, ParamArray ignoretexts() As String) As Double
        'https://www.experts-exchange.com/questions/28062351/DataGridView-Autocomplete-when-user-types-instead-of-selects.html?anchorAnswerId=39447592#a39447592

        If shortertext = longertext Then Return 100.0

        ' Runs after the equality test, so two Nothing values, or Nothing and "", have already
        ' scored 100.
        If shortertext Is Nothing OrElse longertext Is Nothing Then Return 0.0


        If longertext.Length < shortertext.Length Then
            'swap
            Dim T As String = shortertext
            shortertext = longertext
            longertext = T
        End If

        If longertext.Length = 0 Then Return 0.0
        If shortertext.Length = 0 Then Return 0.0

        If casesensitive = False Then
            shortertext = shortertext.ToLower
            longertext = longertext.ToLower
        End If

        For Each s As String In ignoretexts
            If s = "" Then Continue For
            s = s.ToLower
            ' Start 1 with count 1 removes only the first occurrence of each ignore text.
            shortertext = Replace(shortertext, s, "", 1, 1)
            longertext = Replace(longertext, s, "", 1, 1)
        Next

        If longertext.Length = 0 Then Return 0.0
        If shortertext.Length = 0 Then Return 0.0


        Dim scores As New List(Of Double)

        ' Offset i lets the scan look i characters ahead in the longer text; the best of the eight
        ' passes wins.
        For i As Integer = 0 To 7
            Dim m As Double = MatchTextsWithOffset(shortertext, longertext, i)
            scores.Add(m)
        Next

        scores.Sort()

        ' After sorting, Last is the highest, so 0.6 returns 60.
        Dim score As Double = scores.Last
        Return score * 100.0
    End Function


    Private Shared Function MatchTextsWithOffset(shortertext As String, longertext As String, offset As Integer) As Double
        Dim shortertextpointer As Integer = 0
        Dim longertextpointer As Integer = 0
        Dim matchedcharacterscount As Integer = 0

        shortertextpointer = -1
reloop:
        While True
            shortertextpointer += 1
            If shortertextpointer >= shortertext.Length Then Exit While
            Dim ch As String = shortertext.Substring(shortertextpointer, 1)
            If longertextpointer >= longertext.Length Then Exit While

            ' Tries offset + 1 positions for a run start; runs under 3 characters are skipped and
            ' the next position is tried.
            For n As Integer = longertextpointer To longertextpointer + offset
                If n >= longertext.Length Then GoTo reloop
                Dim l As String = longertext.Substring(n, 1)
                If l = ch Then
                    Dim k As Integer = shortertextpointer
                    Dim j As Integer = n
                    Do
                        k += 1
                        j += 1
                        If k >= shortertext.Length OrElse j >= longertext.Length Then Exit Do
                        ch = shortertext.Substring(k, 1)
                        l = longertext.Substring(j, 1)
                    Loop Until ch <> l

                    Dim p As Integer = k - shortertextpointer
                    If p >= 3 Then
                        matchedcharacterscount += p
                        ' Minus one because reloop increments first.
                        shortertextpointer = k - 1
                        longertextpointer = j
                        GoTo reloop
                    End If

                End If
            Next
        End While

        ' Relative to the longer text: 6 matched of 10 characters gives 0.6.
        Return matchedcharacterscount / longertext.Length

    End Function


End Class
