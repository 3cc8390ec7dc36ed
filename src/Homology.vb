' Aligns two DNA strings in two ways, and the caller reads the result through the AlignedRefSeq,
' AlignedQuerySeq and Score properties. Homolog runs a gap-penalised dynamic-programming alignment
' over the full Matrix and Similarity tables, then traces back from the best cell and realigns the
' remaining tails. Footprint finds exact iWord-long query words in the reference, extends each
' into a segment node, and chains the nodes by a shortest-distance search. It aligns the stretches
' between segments with a separate nested Homology instance. Both methods overwrite the shared
' fields on every call, so Clear and BaseRefSequence go before the call and the properties are
' read after it.
Option Explicit On 

'*********************
'using this class:
'instantiate a Homology object
'   Dim H1 As New Homology()
'JIC, Clear the existing values
'   h1.Clear()
'optional: If you are going to use raw CG sequences to make your consensus, you 
'may set BaseRefSequences to your base RefSequence
'   h1.BaseRefSequence = cg
'
'call the homolog function passing the query and reference sequence to be
'aligned. Specify if you want the reference base to be reverse complemented by
'setting reverseRef to true. If reverseRef=true, it changes reference base to
'complement and then reverses it, which puts it in reading frame. If using CG
'sequence, you want a reference sequence in the direction it was read, not
'reversed.
'   h1.Homolog(sQuery, sBase, reverseRef)
'****************************

Public Class Homology

#Region " Variable Declarations"

    ''' <summary>
    ''' Running alignment scores, indexed (reference position, query position). Row 0 and column 0
    ''' hold the gap borders, so cell (j+1, i+1) scores reference character j against query
    ''' character i.
    ''' </summary>
    Private Matrix(,) As Integer
    ''' <summary>
    ''' Pair score that ScorePair gave each cell, kept so MoveBack can tell whether a cell was
    ''' reached diagonally.
    ''' </summary>
    Private Similarity(,) As Integer
    Private sRef As String
    ''' <summary>
    ''' Alternative reference text supplied through BaseRefSequence. Footprint slices the output
    ''' reference from it only when its length equals the reference's length.
    ''' </summary>
    Private sRefCG As String = ""
    Private sQuery As String
    Private lQuery As Integer
    Private lRef As Integer
    Private cRef() As Char
    Private cRRef() As Char
    Private cQuery() As Char
    ''' <summary>
    ''' Zero-based character indices of the best-scoring cell found by CreateMatrix: element 0 is
    ''' the reference index and element 1 is the query index. The cell itself sits at
    ''' Matrix(iMaxRQ(0)+1, iMaxRQ(1)+1).
    ''' </summary>
    Private iMaxRQ(1) As Integer
    Private answerR As String
    Private answerQ As String
    ''' <summary>
    ''' Penalty subtracted for each gap step. It also sets the score floors: borders stop at
    ''' -10*iGap, and any cell below -5*iGap is reset to -10*iGap.
    ''' </summary>
    Private iGap As Integer = 3
    ''' <summary>
    ''' Length of the exact word Footprint searches for. It is also the minimum query length a
    ''' chained segment must keep.
    ''' </summary>
    Private iWord As Integer = 6
    ''' <summary>
    ''' Sum of the query bases inside the exact segments Footprint emits. Only Footprint sets it.
    ''' </summary>
    Private iScore As Integer

#End Region

#Region " Constructor"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Lets callers replace the default word size of 6 and gap penalty of 3.
    ''' </summary>
    Public Sub New(ByVal wordSize As Integer, ByVal gap As Integer)

        iGap = gap
        iWord = wordSize
    End Sub

#End Region

#Region " Methods"
    ''' <summary>
    ''' Resets the result strings, both inputs and the best-cell indices. iScore, cRef, iGap and
    ''' iWord keep their current values.
    ''' </summary>
    Public Sub Clear()
        answerR = ""
        answerQ = ""
        sRef = ""
        sQuery = ""
        sRefCG = ""
        lQuery = 0
        lRef = 0
        ReDim cRRef(0)
        ReDim cQuery(0)
        iMaxRQ(0) = 0
        iMaxRQ(1) = 0


    End Sub
    ''' <summary>
    ''' Write-only, because it is consumed inside Footprint, which may reverse-complement it in
    ''' place.
    ''' </summary>
    Public WriteOnly Property BaseRefSequence() As String
        Set(ByVal Value As String)
            sRefCG = Value
        End Set
    End Property

    Public ReadOnly Property AlignedRefSeq() As String
        Get
            Return answerR
        End Get
    End Property

    Public ReadOnly Property AlignedQuerySeq() As String
        Get
            Return answerQ
        End Get
    End Property

    ''' <summary>
    ''' Percentage of the query covered by exact segments. For example, 80 segment bases on a
    ''' 100-base query give 80. lQuery is whatever the last Homolog, Footprint or Clear left there,
    ''' and the division is floating point, so a zero lQuery does not throw.
    ''' </summary>
    Public ReadOnly Property Score() As Single
        Get
            Return CSng(iScore / lQuery * 100) 'total score/lquery=# of aligned bases
        End Get
    End Property

    ''' <summary>
    ''' Reads the aligned result from AlignedQuerySeq and AlignedRefSeq; Score is not updated here.
    ''' Throws when either input is empty.
    ''' </summary>
    Public Sub Homolog(ByVal querySeq As String, ByVal refSeq As String, ByVal reverseRef As Boolean)

        Dim trace(1) As String
        'both sequences submitted for homology


        sRef = refSeq
        sQuery = querySeq

        lRef = sRef.Length
        lQuery = sQuery.Length

        cRef = sRef.ToCharArray

        cQuery = sQuery.ToCharArray

        ' With reverseRef, only the reference character array is reversed, and ComplementQuery
        ' complements the query array. The strings sRef and sQuery stay unchanged and are
        ' used later for the fallbacks and for the tail substrings.
        If reverseRef = True Then
            Array.Reverse(cRef)
            ComplementQuery()
        End If

        If lRef = 0 Or lQuery = 0 Then
            Throw New Exception("No sequence for one of the inputs.")
        ElseIf lRef = 1 Or lQuery = 1 Then
            answerQ = sQuery
            answerR = sRef
        Else

            ' The tables get one extra row and column for the gap borders. For example, a 10-base
            ' reference and an 8-base query give an 11 by 9 table.
            ReDim Similarity(lRef, lQuery)
            ReDim Matrix(lRef, lQuery)

            CreateMatrix()
            ' MoveBack returns only the part of the alignment before the best cell. The loop below
            ' appends the rest.
            trace = MoveBack()

            answerQ = trace(0)
            answerR = trace(1)

            ' An empty trace means the best cell was at (0,0). The raw strings are then returned
            ' and the shorter one is padded with spaces. For example, lRef 8 and lQuery 5 add 3
            ' spaces to the query.
            If answerQ = "" Then
                answerQ = sQuery
                answerR = sRef
                If lRef > lQuery Then
                    answerQ += Space(lRef - lQuery)
                ElseIf lRef < lQuery Then
                    answerR += Space(lQuery - lRef)
                End If
            ElseIf iMaxRQ(0) = 0 Or iMaxRQ(1) = 0 Then
                ' When the best cell lies on the first row or column, the trace is kept only if,
                ' with spaces removed, it still holds every query and every reference base.
                ' Otherwise the result falls back to the padded raw strings.
                If Not (answerQ.Replace(" ", "").Length = lQuery) Or Not (answerR.Replace(" ", "").Length = lRef) Then
                    answerQ = sQuery
                    answerR = sRef
                    If lRef > lQuery Then
                        answerQ += Space(lRef - lQuery)
                    ElseIf lRef < lQuery Then
                        answerR += Space(lQuery - lRef)
                    End If
                End If
            End If

            ' Each pass cuts both sequences at the previous best cell and rescores the tails. The
            ' cut keeps the best cell's own characters, because MoveBack stopped just before them.
            ' The loop ends once a best cell falls on index 0 of either sequence.
            Do
                If iMaxRQ(0) <> 0 AndAlso iMaxRQ(1) <> 0 Then

                    ' Substring starting at the best-cell indices. The matrices are not resized,
                    ' and the tails are never longer than the first inputs, so the existing tables
                    ' are large enough.
                    sQuery = sQuery.Substring(iMaxRQ(1))
                    sRef = sRef.Substring(iMaxRQ(0))

                    lRef = sRef.Length
                    lQuery = sQuery.Length

                    cRef = sRef.ToCharArray

                    cQuery = sQuery.ToCharArray

                    CreateMatrix()
                    ' A best cell at index 0 on either side means nothing more can be traced, so
                    ' the whole remaining tails are appended unaligned.
                    If iMaxRQ(0) = 0 Or iMaxRQ(1) = 0 Then
                        answerQ += sQuery
                        answerR += sRef
                    Else
                        trace = MoveBack()

                        answerQ += trace(0)
                        answerR += trace(1)
                    End If

                End If
            Loop Until iMaxRQ(0) = 0 Or iMaxRQ(1) = 0
        End If
        ' Shrinks both tables so a long alignment does not keep its large arrays alive on the
        ' object.
        ReDim Similarity(1, 1)
        ReDim Matrix(1, 1)

    End Sub

    'complement of query sequence
    Private Sub ComplementQuery()
        ' Complements the query array in place, using the base and IUPAC ambiguity pairs. N, S and
        ' W fall into empty cases and stay as they are, as do lowercase letters and any other
        ' character.
        Dim i As Integer
        For i = 0 To cQuery.GetUpperBound(0)
            Select Case cQuery(i)
                Case "A"
                    cQuery(i) = "T"
                Case "C"
                    cQuery(i) = "G"
                Case "G"
                    cQuery(i) = "C"
                Case "T"
                    cQuery(i) = "A"
                Case "N"
                Case "S"
                Case "W"
                Case "K"
                    cQuery(i) = "M"
                Case "M"
                    cQuery(i) = "K"
                Case "R"
                    cQuery(i) = "Y"
                Case "Y"
                    cQuery(i) = "R"
                Case Else
                    'do nothing
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Same complement as ComplementQuery, applied to the reference array. Spaces are left as
    ''' they are.
    ''' </summary>
    Private Sub ComplementRef()
        Dim i As Integer

        For i = 0 To cRef.GetUpperBound(0)
            Select Case cRef(i)
                Case "A"
                    cRef(i) = "T"
                Case "C"
                    cRef(i) = "G"
                Case "G"
                    cRef(i) = "C"
                Case "T"
                    cRef(i) = "A"
                Case " "
                Case "N"
                Case "S"
                Case "W"
                Case "K"
                    cRef(i) = "M"
                Case "M"
                    cRef(i) = "K"
                Case "R"
                    cRef(i) = "Y"
                Case "Y"
                    cRef(i) = "R"
                Case Else
                    'do nothing
            End Select
        Next
    End Sub

    Private Sub CreateMatrix() 'this is where the scoring happens.
        Dim i, j As Integer
        Dim x, y, cellScore, MaxM As Integer
        ' Starts below any possible first cell. Cell (1,1) is max(0 + pair score, -2*iGap,
        ' -2*iGap), which is at least 0, so iMaxRQ is always set when both lengths are at least 1.
        MaxM = -1


        ' Border scores grow by iGap per position and stop at -10*iGap. With iGap 3 the first
        ' column reads 0, -3, -6, and so on, down to -30.
        For j = 0 To lRef

            Matrix(j, 0) = -(j * iGap)
            Similarity(j, 0) = -iGap

            If Matrix(j, 0) < -(iGap * 10) Then
                Matrix(j, 0) = -(iGap * 10)
            End If

        Next

        For j = 0 To lQuery

            Matrix(0, j) = -(j * iGap)
            Similarity(0, j) = -iGap

            If Matrix(0, j) < -(iGap * 10) Then
                Matrix(0, j) = -(iGap * 10)
            End If

        Next

        ' Fills the table query-major, with the query in the outer loop and the reference in the
        ' inner loop. Because the max test is strict, a tie keeps the cell met first in this
        ' order.
        For i = 0 To lQuery - 1

            For j = 0 To lRef - 1
                Similarity(j + 1, i + 1) = ScorePair(cRef(j), cQuery(i))

                ' The candidates are a diagonal match (previous diagonal plus the pair score), a
                ' gap in the query (the cell above minus iGap) and a gap in the reference (the
                ' cell to the left minus iGap). The largest one wins.
                cellScore = Matrix(j, i) + Similarity(j + 1, i + 1)
                y = Matrix(j + 1, i) - iGap
                x = Matrix(j, i + 1) - iGap

                If cellScore < y Then
                    cellScore = y
                End If

                If cellScore < x Then
                    cellScore = x
                End If

                ' Scores below -5*iGap jump down to -10*iGap. MoveBack treats that floor value as
                ' a legal gap predecessor. With iGap 3, a score of -16 becomes -30, while -15 is
                ' kept.
                If cellScore < -(iGap * 5) Then
                    cellScore = -(iGap * 10)
                End If

                Matrix(j + 1, i + 1) = cellScore

                If MaxM < cellScore Then
                    MaxM = cellScore
                    iMaxRQ(0) = j
                    iMaxRQ(1) = i
                End If 'Is Matrix value the max

            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Called with the reference character first and the query character second, and
    ''' case-insensitive. It returns 10 for identical definite bases, 5 for a definite base against
    ''' an ambiguity code that includes it, and 1 for N or X against a definite base. The table is
    ''' not symmetric: ScorePair("A","R") is 5 but ScorePair("R","A") is 0. Extend treats only 10 as
    ''' an exact match.
    ''' </summary>
    Private Shared Function ScorePair(ByVal F As String, ByVal S As String) As Integer
        'purines: a/g
        'pyrimidine: c/t/u
        'weak: a/t
        'strong: c/g
        'bases sequenced in cg:
        '   t/u
        '   c
        '   a
        '   g
        'not sequenced in cg, but can define:
        'amino: a/c
        'keto: g/t
        'purines: a/g
        'pyrimidine: c/t/u
        F = F.ToUpper
        S = S.ToUpper

        Select Case F

            Case "A"

                Select Case S

                    Case "A"
                        Return 10
                    Case "C"
                        Return 0
                    Case "G"
                        Return 0
                    Case "T"
                        Return 0
                    Case "Y"
                        Return 0
                    Case "R"
                        Return 5
                    Case "W"
                        Return 5
                    Case "S"
                        Return 0
                    Case "K"
                        Return 0
                    Case "M"
                        Return 5
                    Case "N"
                        Return 1
                    Case "X"
                        Return 1
                    Case Else
                        Return 0
                End Select

            Case "C"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 10
                    Case "G"
                        Return 0
                    Case "T"
                        Return 0
                    Case "Y"
                        Return 5
                    Case "R"
                        Return 0
                    Case "W"
                        Return 0
                    Case "S"
                        Return 5
                    Case "K"
                        Return 0
                    Case "M"
                        Return 5
                    Case "N"
                        Return 1
                    Case "X"
                        Return 1
                    Case Else
                        Return 0
                End Select

            Case "G"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 0
                    Case "G"
                        Return 10
                    Case "T"
                        Return 0
                    Case "Y"
                        Return 0
                    Case "R"
                        Return 5
                    Case "W"
                        Return 0
                    Case "S"
                        Return 5
                    Case "K"
                        Return 5
                    Case "M"
                        Return 0
                    Case "N"
                        Return 1
                    Case "X"
                        Return 1
                    Case Else
                        Return 0
                End Select

            Case "T"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 0
                    Case "G"
                        Return 0
                    Case "T"
                        Return 10
                    Case "Y"
                        Return 5
                    Case "R"
                        Return 0
                    Case "W"
                        Return 5
                    Case "S"
                        Return 0
                    Case "K"
                        Return 5
                    Case "M"
                        Return 0
                    Case "N"
                        Return 1
                    Case "X"
                        Return 1
                    Case Else
                        Return 0
                End Select

            ' For an ambiguity code in the first position, most pairings fall to 0. For example, Y
            ' scores 5 only against C, and R scores 0 against everything.
            Case "Y"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 5
                    Case "G"
                        Return 0
                    Case "T"
                        Return 0
                    Case "Y"
                        Return 0
                    Case Else
                        Return 0
                End Select

            Case "R"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 0
                    Case "G"
                        Return 0
                    Case "T"
                        Return 0
                    Case "R"
                        Return 0
                    Case Else
                        Return 0
                End Select

            Case "W"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 0
                    Case "G"
                        Return 0
                    Case "T"
                        Return 0
                    Case "W"
                        Return 5
                    Case Else
                        Return 0
                End Select

            Case "S"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 5
                    Case "G"
                        Return 5
                    Case "T"
                        Return 0
                    Case "S"
                        Return 5
                    Case Else
                        Return 0
                End Select

            Case "K"

                Select Case S

                    Case "A"
                        Return 0
                    Case "C"
                        Return 0
                    Case "G"
                        Return 5
                    Case "T"
                        Return 5
                    Case "K"
                        Return 5
                    Case Else
                        Return 0
                End Select

            Case "M"

                Select Case S

                    Case "A"
                        Return 5
                    Case "C"
                        Return 5
                    Case "G"
                        Return 0
                    Case "T"
                        Return 0
                    Case "M"
                        Return 5
                    Case Else
                        Return 0
                End Select


            Case Else

                Return 0

        End Select

    End Function

    ''' <summary>
    ''' Traces back from cell (iMaxRQ(0), iMaxRQ(1)), the diagonal predecessor of the best cell, to
    ''' (0,0). Element 0 builds the query text and element 1 the reference text, both by prepending
    ''' characters, with a space on the side that takes a gap. If it starts at (0,0), both strings
    ''' stay Nothing, which callers compare equal to "".
    ''' </summary>
    Private Function MoveBack() As String()
        Dim j As Integer
        Dim curr As Integer
        Dim trace(1) As String

        curr = iMaxRQ(1)
        j = iMaxRQ(0)

        Do

            If j = 0 And curr = 0 Then

            ElseIf j = 0 Then

                ' On the top border, only query characters remain, so each one is paired with a
                ' space.
                curr = curr - 1
                trace(0) = cQuery(curr) & trace(0)
                trace(1) = " " & trace(1)

            ElseIf curr = 0 Then

                ' On the left border, only reference characters remain, so each one is paired with
                ' a space.
                j = j - 1
                trace(0) = " " & trace(0)
                trace(1) = cRef(j) & trace(1)

            ElseIf Matrix(j, curr) - Similarity(j, curr) = Matrix(j - 1, curr - 1) Then

                ' A diagonal step is taken when removing this cell's pair score gives exactly the
                ' up-left cell. After the decrement, j and curr index the characters that cell (j,
                ' curr) compared.
                curr = curr - 1
                j = j - 1

                If curr = -1 Then
                    curr = 0
                End If
                If j = -1 Then
                    j = 0
                End If

                trace(0) = cQuery(curr) & trace(0)
                trace(1) = cRef(j) & trace(1)

            ElseIf Matrix(j, curr) = Matrix(j - 1, curr) - iGap _
                Or Matrix(j - 1, curr) = -(iGap * 10) Then

                ' A vertical step is taken when the cell above minus iGap explains this cell, or
                ' when the cell above sits at the -10*iGap floor.
                j = j - 1

                If j = -1 Then
                    j = 0
                End If

                trace(0) = " " & trace(0)
                trace(1) = cRef(j) & trace(1)

            ElseIf Matrix(j, curr) = Matrix(j, curr - 1) - iGap _
                Or Matrix(j, curr - 1) = -(iGap * 10) Then

                ' A horizontal step is taken when the cell to the left minus iGap explains this
                ' cell, or when that cell sits at the floor.
                curr = curr - 1

                If curr = -1 Then
                    curr = 0
                End If

                trace(0) = cQuery(curr) & trace(0)
                trace(1) = " " & trace(1)

            ElseIf j > curr Then

                ' When no score relation matches, the trace steps along whichever sequence has
                ' more characters left, so it still reaches (0,0).
                j = j - 1
                If j = -1 Then
                    j = 0
                End If
                trace(0) = " " & trace(0)
                trace(1) = cRef(j) & trace(1)

            Else

                curr = curr - 1
                If curr = -1 Then
                    curr = 0
                End If
                trace(0) = cQuery(curr) & trace(0)
                trace(1) = " " & trace(1)

            End If


        Loop Until (curr = 0 And j = 0)

        Return trace

    End Function

    ''' <summary>
    ''' Chains exact-match segments into a path through the alignment and fills the gaps between
    ''' them. It sets answerQ, answerR and iScore. Any exception empties both answers and leaves
    ''' Score at 0.1. With reverseQuery, the reference (not the query) is reverse-complemented, and
    ''' the results are flipped back at the end.
    ''' </summary>
    Public Sub Footprint(ByVal querySeq As String, ByVal refSeq As String, ByVal reverseQuery As Boolean)


        Dim index As Integer
        Dim fseq As String = ""
        Dim aseq As String = ""
        Dim tempseq As String = ""
        Dim tempcg As String = ""
        Dim redo As Boolean = False
        Dim match As Integer
        Dim partpivot As Integer
        Dim result(3, 0) As Integer
        Dim partpath(,) As Integer
        Dim path2(,) As Integer
        Dim partpath2(0, 1) As Integer
        Dim settled As Boolean
        Dim BASeq As String = ""
        Dim bSeq As String = ""
        Dim tcg As String
        Dim current As GraphNode
        Dim trial, key As Integer
        Dim nodes As New Collection
        Dim tpath() As Integer
        Dim best As Integer
        Dim tempnode As GraphNode
        Dim loc As String
        Dim ties As Integer
        Dim top As Integer
        Dim cost As Integer
        Dim leastDistance As Integer
        Dim pathKeys() As String
        Dim tempstring As String
        Dim err, ex As Exception
        Dim i As Integer
        Dim total As Integer

        Try

            'NOTE SCORE WAS NOT WELL DEFINED AND CHANGED FROM PAIRW.BAS 6/14/01
            iScore = 0

            sRef = refSeq
            sQuery = querySeq

            lRef = sRef.Length
            lQuery = sQuery.Length
            cRef = sRef.ToCharArray
            cQuery = sQuery.ToCharArray
            'new build of matrix
            If reverseQuery = True Then
                ' Reverses and complements the reference array, then rebuilds sRef from it,
                ' because the word search below works on the sRef string. sRefCG is flipped the
                ' same way so it stays position-matched with sRef.
                Array.Reverse(cRef)
                ComplementRef()
                sRef = New String(cRef)
                sRefCG = ReverseComp(sRefCG)
            End If

            ' Key 0 is a zero-size node at the origin and key 1 is a node at both sequence ends.
            ' Each key doubles as the node's Collection key string, so nodes.Item(k.ToString)
            ' finds it. The arguments follow the order Extend uses: ref start, ref end, query
            ' start, query end.
            current = New GraphNode(0, 0, 0, 0)
            current.Key = nodes.Count
            nodes.Add(current, current.Key.ToString)

            current = New GraphNode(lRef, lRef, lQuery, lQuery)
            current.Key = nodes.Count
            nodes.Add(current, current.Key.ToString)


            ' Slides a window of iWord query characters from each start position. A query shorter
            ' than iWord gives no segments at all.
            For trial = 0 To (sQuery.Length - iWord)

                tempstring = sQuery.Substring(trial, iWord)

                match = -1

                Do

                    ' Finds each occurrence of the word in the reference in turn, starting one
                    ' past the previous hit, until IndexOf returns -1.
                    match = sRef.IndexOf(tempstring, match + 1)
                    If match = -1 Then
                        Exit Do
                    End If

                    ' Column 0 of result is an all-zero placeholder, so the scan stops at index 1.
                    index = result.GetUpperBound(1)

                    Do Until index < 1
                        If trial >= result(0, index) And trial <= result(1, index) And match >= result(2, index) And match <= result(3, index) Then
                            ' A hit already lies inside a recorded segment when it is within that
                            ' segment's query and reference bounds and on the same diagonal (query
                            ' minus reference offset). Such a hit is skipped, so each run of
                            ' matches is extended only once.
                            If (trial - match) = (result(0, index) - result(2, index)) Then
                                redo = True
                                Exit Do
                            End If
                        End If
                        index -= 1
                    Loop

                    If redo = False Then

                        ' Searching again from match returns match itself, so the extension starts
                        ' at the word's own hit.
                        partpivot = sRef.IndexOf(tempstring, match)

                        current = Extend(trial, partpivot)

                        ' Only segments whose Length exceeds 7 become graph nodes and are recorded
                        ' for the overlap test above.
                        If current.Length > 7 Then
                            index = result.GetUpperBound(1) + 1


                            ReDim Preserve result(3, index)

                            With current
                                result(0, index) = .QueryStart
                                result(1, index) = .Queryend
                                result(2, index) = .RefStart
                                result(3, index) = .RefEnd
                            End With
                            current.Key = nodes.Count
                            nodes.Add(current, current.Key.ToString)
                        End If
                    Else
                        redo = False
                    End If

                Loop
            Next

            key = -1

            For Each current In nodes

                ' Collects the key and Offset of every node with the greatest Length. ties counts
                ' how many nodes tie.
                If key < current.Length Then

                    key = current.Length
                    ties = 1
                    ReDim partpath2(1, 0)

                    partpath2(0, 0) = current.Key
                    partpath2(1, 0) = current.Offset

                ElseIf key = current.Length Then

                    ReDim Preserve partpath2(1, ties)

                    partpath2(0, ties) = current.Key
                    partpath2(1, ties) = current.Offset

                    ties += 1
                End If

            Next


            ' A single longest node becomes the anchor that both searches grow outwards from.
            If ties = 1 Then
                best = partpath2(0, 0)
            Else
                For index = 0 To partpath2.GetUpperBound(1)
                    key = 0
                    For Each current In nodes

                        If current.Offset = partpath2(1, index) Then

                            key = key + current.Length

                        End If

                    Next

                    partpath2(1, index) = key
                Next

                key = 0

                For index = 0 To partpath2.GetUpperBound(1)
                    If partpath2(1, index) > key Then
                        key = partpath2(1, index)
                        best = partpath2(0, index)
                    End If

                Next
            End If

            ' From the anchor, a forward shortest-distance search runs. In each round it relaxes
            ' every node that lies after the current one on both axes, then steps to the unvisited
            ' node with the least Distance. It stops after a round that relaxes nothing. Visited
            ' keys are appended to loc as ":key:".
            tempnode = nodes.Item(best.ToString)
            tempnode.Distance = 0
            loc = ":"
            settled = True
            Do
                settled = True
                top = tempnode.Key

                For Each current In nodes
                    ' Nodes not strictly past the current node on both sequences are marked as in
                    ' the tree, which removes them from later rounds.
                    If current.RefEnd > tempnode.RefEnd AndAlso current.Queryend > tempnode.Queryend Then
                        If current.IsInTree = False Then
                            ' The edge cost comes from DistanceNodeNode2, given the word size. A
                            ' node keeps the smaller of its current Distance and the path through
                            ' the current node.
                            cost = tempnode.DistanceNodeNode2(current, iWord)

                            If current.Distance > (cost + tempnode.Distance) Then
                                current.Distance = cost + tempnode.Distance
                                current.PreviousNode = tempnode.Key
                                settled = False

                            End If
                        End If
                    Else
                        'at the end of the sequence or grayed out area
                        current.IsInTree = True
                    End If
                Next

                leastDistance = Int32.MaxValue

                For Each current In nodes
                    If current.IsInTree = False AndAlso current.Distance < leastDistance Then
                        leastDistance = current.Distance
                        tempnode.NextNode = current.Key
                    End If
                Next

                ' graph parse code:
                '    check to see if the tempnode has already been visited (does the start of a path need to be fixed?)
                '        if temp node hasn't been visited, add to parse string
                '    move to the next node.  set tempnode.nextnode to be the current node (because we know it goes towards the end)
                '                            set current node to be in tree
                '                            set current.previousnode to the start of the path (this will make it easier for the backwards portion
                '    check to see if the current node has already been visited (does the rest of the path need to be fixed?)
                '        if current node hasn't been visited add to parse string
                'end of entire path (no matter forward or backwards) current.nextnode needs to be set to 0 because the parse string parses in reverse
                '    so if a path ends in the middle of the string current.nextnode = 0 will cut off what's ahead of it from being parsed.

                If loc.IndexOf(":" & tempnode.Key.ToString & ":") = -1 Then
                    loc = loc & ":" & tempnode.Key.ToString & ":"

                End If

                ' it went to the end of the sequence, so the rest of the path is dead-end
                ' so the next node is 0
                If tempnode.NextNode = -1 Then
                    ' A NextNode of -1 is sent to key 0, the origin node, so the lookup below
                    ' always finds a node. loc.Replace later removes that trailing 0.
                    tempnode.NextNode = 0
                End If

                tempnode = nodes.Item(tempnode.NextNode.ToString)
                tempnode.IsInTree = True
                tempnode.PreviousNode = top 'so you can work backwards if you need to

                If loc.IndexOf(":" & tempnode.Key.ToString & ":") = -1 Then
                    loc = loc & ":" & tempnode.Key.ToString & ":"
                End If
            Loop Until settled = True

            ' Clears the visited marks so the backward search can revisit nodes that the forward
            ' search excluded.
            For Each current In nodes
                current.IsInTree = False
            Next

            tempnode = nodes.Item(best.ToString)
            tempnode.IsInTree = True

            Do

                top = tempnode.Key
                settled = True
                For Each current In nodes

                    ' Mirrors the forward search. Candidates lie before the current node on both
                    ' axes, costs come from DistanceNode2Node, and keys are prepended to loc so it
                    ' reads in sequence order.
                    If current.RefStart < tempnode.RefStart And current.QueryStart < tempnode.QueryStart Then
                        If current.IsInTree = False Then

                            cost = tempnode.DistanceNode2Node(current, iWord)
                            If current.Distance > (cost + tempnode.Distance) Then
                                current.Distance = cost + tempnode.Distance
                                current.NextNode = tempnode.Key
                                settled = False
                            End If
                        End If
                    Else
                        'at the end of the sequence or grayed out area
                        current.IsInTree = True
                    End If
                Next


                ' The anchor moves back only when this round relaxed something. Otherwise the loop
                ' ends without choosing a predecessor.
                If settled = False Then

                    leastDistance = Int32.MaxValue

                    For Each current In nodes
                        If current.IsInTree = False AndAlso current.Distance < leastDistance Then
                            leastDistance = current.Distance
                            tempnode.PreviousNode = current.Key

                        End If
                    Next

                    If loc.IndexOf(":" & tempnode.Key.ToString & ":") = -1 Then
                        loc = ":" & tempnode.Key.ToString & ":" & loc

                    End If

                    tempnode = nodes.Item(tempnode.PreviousNode.ToString)
                    tempnode.IsInTree = True
                    tempnode.NextNode = top

                    If loc.IndexOf(":" & tempnode.Key.ToString & ":") = -1 Then
                        loc = ":" & tempnode.Key.ToString & ":" & loc
                    End If

                End If
            Loop Until settled = True

            ' Collapses the doubled colons left by concatenation. For example, "::3::5:" becomes
            ' ":3:5:". A trailing ":0:" for the origin node is then dropped, and so is the final
            ' colon, which leaves ":3:5".
            loc = loc.Replace(":::", ":")
            loc = loc.Replace("::", ":")
            If loc.IndexOf(":0:") = loc.Length - 3 Then
                loc = loc.Replace(":0:", "")
            End If
            If loc.Substring(loc.Length - 1) = ":" Then
                loc = loc.Substring(0, loc.Length - 1)
            End If

            pathKeys = loc.Split(":"c)

            ' An empty path means no segment chain was found, so both answers are emptied and
            ' Score keeps its previous value.
            If loc = "" Then
                answerQ = ""
                answerR = ""
                Exit Sub
            End If


            Do
                tempstring = ""

                pathKeys = loc.Split(":"c)

                ' Split gives an empty first element because loc starts with a colon. tpath
                ' therefore holds elements 1 onward.
                tpath = New Integer(pathKeys.GetUpperBound(0) - 1) {}

                For index = 1 To pathKeys.GetUpperBound(0)
                    tpath(index - 1) = CInt(pathKeys(index))

                Next

                'try to remove all dead-ends that start at 0.0
                For index = tpath.GetUpperBound(0) To 1 Step -1

                    ' Each pass rebuilds tpath from loc and drops a key when the node after it
                    ' contains it (InMe) or when it ends at (0,0). Passes repeat until one removes
                    ' nothing, and the last key is never removed.
                    tempnode = nodes.Item(tpath(index - 1).ToString)
                    current = nodes.Item(tpath(index).ToString)

                    If current.InMe(tempnode) Then
                        tempstring = ":" & tpath(index - 1).ToString & ":"
                        loc = loc.Replace(":" & tpath(index - 1).ToString & ":", ":")

                    ElseIf tempnode.RefEnd = 0 And tempnode.Queryend = 0 Then
                        tempstring = ":" & tpath(index - 1).ToString & ":"
                        loc = loc.Replace(":" & tpath(index - 1).ToString & ":", ":")

                    End If

                Next

            Loop Until tempstring = ""

            ' Rows hold query start, query end, ref start and ref end. Column 0 stays all zero as
            ' a leading placeholder, so each path node sits one column to the right.
            partpath = New Integer(3, tpath.GetUpperBound(0) + 1) {}

            For index = 0 To tpath.GetUpperBound(0)
                tempnode = nodes.Item(tpath(index).ToString)

                partpath(0, index + 1) = tempnode.QueryStart
                partpath(1, index + 1) = tempnode.Queryend
                partpath(2, index + 1) = tempnode.RefStart
                partpath(3, index + 1) = tempnode.RefEnd
            Next 'in n^2
            'make sure the links in the path don't overlap'
            'on the query side.    current(queryend)>next(querystart)
            'on the ref side       current(refend)>next(refstart)
            'if either of them do then chop the first link back to the maximum value above the second link
            For index = 1 To partpath.GetUpperBound(1)
                ' When a segment overlaps the next one on both axes, its end is pulled back on
                ' both axes by the larger overlap plus one, which keeps it on its diagonal. For
                ' example, ends (20, 50) against next starts (18, 47) give overlaps 2 and 3, so
                ' both ends drop by 4, to 16 and 46.
                If partpath(1, index - 1) >= partpath(0, index) And _
                partpath(3, index - 1) >= partpath(2, index) Then
                    If Not (partpath(0, index) = 0 And partpath(2, index) = 0) Then
                        If (partpath(1, index - 1) - partpath(0, index)) < _
                            (partpath(3, index - 1) - partpath(2, index)) Then

                            'Query is shorter
                            total = (partpath(3, index - 1) - partpath(2, index)) + 1

                            partpath(1, index - 1) = partpath(1, index - 1) - total
                            partpath(3, index - 1) = partpath(3, index - 1) - total

                        Else

                            total = (partpath(1, index - 1) - partpath(0, index)) + 1

                            partpath(1, index - 1) = partpath(1, index - 1) - total
                            partpath(3, index - 1) = partpath(3, index - 1) - total

                        End If
                    End If
                ElseIf partpath(1, index - 1) >= partpath(0, index) Then
                    'there is overlap in the query region
                    total = (partpath(1, index - 1) - partpath(0, index)) + 1

                    partpath(1, index - 1) = partpath(1, index - 1) - total
                    partpath(3, index - 1) = partpath(3, index - 1) - total
                ElseIf partpath(3, index - 1) >= partpath(2, index) Then
                    'there is overlap in the ref region
                    total = (partpath(3, index - 1) - partpath(2, index)) + 1

                    partpath(1, index - 1) = partpath(1, index - 1) - total
                    partpath(3, index - 1) = partpath(3, index - 1) - total

                End If

            Next
            'change it back to "path"
            partpath2 = New Integer(3, 0) {}

            For index = 0 To partpath.GetUpperBound(1)

                ' Drops segments whose query span is shorter than iWord after trimming. With iWord
                ' 6, a span of 10 to 15 is dropped and 10 to 16 is kept. Column 0 of partpath2
                ' stays all zero.
                If (partpath(1, index) - partpath(0, index)) >= iWord Then

                    i += 1

                    ReDim Preserve partpath2(3, i)

                    partpath2(0, i) = partpath(0, index)
                    ' Adding 1 turns each stored end into the exclusive end that the Substring
                    ' lengths below expect.
                    partpath2(1, i) = partpath(1, index) + 1
                    partpath2(2, i) = partpath(2, index)
                    partpath2(3, i) = partpath(3, index) + 1

                End If

            Next
            ''9/26/03
            'performance changes on alignment algo.  Instead of doing seperate loops, I combined two loops into one.
            'negative starting values must be changed to zero, as done in loop two, but I also added 1 to the other value
            'this makes it so that there will always be at least one base aligned with the base sequence and it will be
            'the same amount of bases aligned for the ref and query sequence.
            For index = 0 To partpath2.GetUpperBound(1)

                ' A start of -1 comes from Extend running past the beginning of a sequence.
                ' Zeroing it and moving the other start forward by one keeps both sides the same
                ' length. For example, query start -1 and ref start 4 become 0 and 5.
                If partpath2(0, index) = -1 Then
                    partpath2(0, index) = 0
                    partpath2(2, index) += 1

                End If

                If partpath2(2, index) = -1 Then
                    partpath2(0, index) += 1
                    partpath2(2, index) = 0
                End If

            Next

            path2 = partpath2
            Dim gapAligner As New Homology

            ' The output reference is cut from sRefCG only when it matches sRef in length.
            ' Otherwise the searched reference itself is used, and the bounds checks below against
            ' sRef.Length hold for either choice.
            If sRefCG = "" Then
                tcg = sRef
            ElseIf sRefCG.Length = sRef.Length Then

                tcg = sRefCG
            Else
                tcg = sRef
            End If

            For index = 0 To path2.GetUpperBound(1)

                Try

                    ' The test reduces to end > query length. A segment running past the end takes
                    ' the rest of the query. Each emitted segment's length is added to iScore.
                    If (path2(0, index) + (path2(1, index) - path2(0, index))) > sQuery.Length Then

                        fseq = sQuery.Substring(path2(0, index))
                        iScore += fseq.Length

                    Else

                        fseq = sQuery.Substring(path2(0, index), _
                            path2(1, index) - path2(0, index)) 'consensus seq
                        iScore += fseq.Length

                    End If


                    If (path2(2, index) + (path2(3, index) - path2(2, index))) > sRef.Length Then

                        'only true when using  two sequences of unequal length, or when path(2,index) < 0
                        aseq = tcg.Substring(path2(2, index))

                    Else
                        aseq = tcg.Substring(path2(2, index), _
                            path2(3, index) - path2(2, index)) 'consensus seq

                    End If

                    ' The gap between this segment's end and the next one's start is taken on each
                    ' side only when it is positive. Otherwise that side stays "", as reset at the
                    ' end of the previous pass.
                    If index <> path2.GetUpperBound(1) Then

                        If (path2(1, index) < path2(0, index + 1)) Then

                            tempseq = sQuery.Substring(path2(1, index), path2(0, index + 1) - path2(1, index))
                        End If

                        If (path2(3, index) < path2(2, index + 1)) Then
                            tempcg = tcg.Substring(path2(3, index), path2(2, index + 1) - path2(3, index))
                        End If

                    Else

                        ' After the last segment, the gap pieces hold whatever query and reference
                        ' text is left.
                        If (path2(1, index) < sQuery.Length) Then
                            tempseq = sQuery.Substring(path2(1, index))
                        End If

                        If (path2(3, index) < sRef.Length) Then
                            tempcg = tcg.Substring(path2(3, index))
                        End If

                    End If

                    'align the non-exact portions between the exact segments
                    If tempseq = "" And Not (tempcg = "") Then
                        ' When only one side has gap text, the other side is filled with the same
                        ' number of spaces.
                        tempseq = Space(tempcg.Length)
                    ElseIf Not (tempseq = "") And tempcg = "" Then
                        tempcg = Space(tempseq.Length)
                    ElseIf Not (tempseq = "" Or tempcg = "") Then

                        If Not (tempseq.Trim = "" Or tempcg.Trim = "") Then

                            gapAligner.Clear()
                            ' Both gaps hold real bases, so they are aligned with the fresh
                            ' Homology instance. This avoids overwriting this object's own fields.
                            ' Trailing padding is trimmed, and the shorter result is padded back
                            ' to equal length.
                            gapAligner.Homolog(tempseq.Trim, tempcg.Trim, False)
                            tempseq = gapAligner.AlignedQuerySeq.TrimEnd
                            tempcg = gapAligner.AlignedRefSeq.TrimEnd

                            If tempseq.Length <> tempcg.Length Then

                                If tempseq.Length > tempcg.Length Then
                                    tempcg += Space(tempseq.Length - tempcg.Length)
                                Else

                                    tempseq += Space(tempcg.Length - tempseq.Length)

                                End If

                            End If

                        End If

                    End If

                    'the gap after the last segment is not added
                    If (BASeq = "" AndAlso bSeq = "" AndAlso fseq = "" AndAlso aseq = "") Or index = path2.GetUpperBound(1) Then

                        ' The all-zero column 0 meets the empty-start condition, so the stretch
                        ' before the first segment is not emitted.
                        BASeq = BASeq & fseq
                        bSeq = bSeq & aseq


                    Else

                        BASeq = BASeq & fseq & tempseq
                        bSeq = bSeq & aseq & tempcg

                    End If

                    ' Gap pieces are reset per segment so a short gap cannot carry into the next
                    ' one. If an exception skips this reset, the inner Catch lets the loop go on
                    ' with the next segment.
                    tempcg = ""
                    tempseq = ""

                Catch err
                End Try

            Next
            answerQ = BASeq
            answerR = bSeq
            'reverse ccode in pairw.bas
            If reverseQuery = True Then
                ' Pads to equal length first, so after the reverse-complement both strings start
                ' at the same position.
                If bSeq.Length > BASeq.Length Then
                    BASeq += Space(bSeq.Length - BASeq.Length)
                ElseIf bSeq.Length < BASeq.Length Then
                    bSeq += Space(BASeq.Length - bSeq.Length)
                End If
                If BASeq Is Nothing Or bSeq Is Nothing Then
                    answerQ = BASeq
                    answerR = bSeq
                    Exit Sub
                Else
                    ' Flips both results back to the orientation of the original reference.
                    answerQ = ReverseComp(BASeq)
                    answerR = ReverseComp(bSeq)
                End If
            Else
                answerQ = BASeq
                answerR = bSeq
            End If

        Catch ex
            ' Sets lQuery to 1000 and iScore to 1 so that Score reads 1/1000*100 = 0.1 after a
            ' failure.
            answerQ = ""
            answerR = ""
            lQuery = 1000
            iScore = 1
        End Try

    End Sub

    ''' <summary>
    ''' Grows an exact word hit into a segment. It scans outwards from the word on both sides and
    ''' stops once mismatches outnumber exact matches by two, with the running count never dropping
    ''' below zero. It returns a node built from ref start, ref end, query start and query end.
    ''' </summary>
    Private Function Extend(ByVal Qstart As Integer, ByVal Rstart As Integer) As GraphNode

        Dim I, C, cut As Integer
        Dim extended As Boolean
        Dim cutref As Integer
        Dim netMismatch As Integer = 0

        ' cutref starts just past the word on the reference, and C starts just past it on the
        ' query.
        cutref = Rstart + iWord

        cut = Rstart

        ' A word at the start of either sequence gets no left extension.
        If Not (Qstart = 0 Or Rstart = 0) Then

            For I = (Qstart - 1) To 0 Step -1

                cut = cut - 1

                If cut < 0 Then
                    extended = True
                    Exit For
                End If

                ' Each exact match (score 10) lowers the count and each mismatch raises it. For
                ' example, the pattern mismatch, match, mismatch, mismatch reaches 2 only on the
                ' fourth step.
                If ScorePair(cQuery(I), cRef(cut)) = 10 Then

                    netMismatch -= 1
                Else
                    netMismatch += 1
                End If

                ' At the second net mismatch, the start moves back in by one, so the segment keeps
                ' the first mismatch and drops the second.
                If netMismatch = 2 Then
                    I += 1
                    cut += 1
                    extended = True
                    Exit For

                ElseIf netMismatch = -1 Then
                    netMismatch = 0

                End If

            Next

            If extended = False Then

                extended = True
                I += 1
            End If

        Else

            I = Qstart
            cut = Rstart

        End If



        netMismatch = 0

        ' Right extension. Running out of reference exits with cutref equal to the reference
        ' length. At the second net mismatch, both ends step back by one.
        For C = (Qstart + iWord) To cQuery.GetUpperBound(0)

            If cutref > cRef.GetUpperBound(0) Then
                extended = False
                Exit For
            Else

                If ScorePair(cQuery(C), cRef(cutref)) = 10 Then
                    netMismatch -= 1
                Else
                    netMismatch += 1
                End If

                If netMismatch = 2 Then

                    C -= 1
                    cutref -= 1
                    extended = False
                    Exit For

                ElseIf netMismatch = -1 Then
                    netMismatch = 0
                End If

                cutref += 1

            End If

        Next

        If extended = True Then
            extended = False
        End If

        ' Running out of query leaves both ends one past the last pair compared, so they step
        ' back onto it, as at a mismatch.
        If C > cQuery.GetUpperBound(0) Then
            C -= 1
            cutref -= 1
        End If

        ' With default settings, a clean 6-base hit at query 10 and ref 30 that mismatches at once
        ' on both sides ends with I = 10, cut = 30, C = 16 and cutref = 36.
        Return New GraphNode(cut, cutref, I, C)


    End Function

    ''' <summary>
    ''' Complements then reverses a sequence, and returns a new string. Spaces, N, S and W keep
    ''' their place. Any other unlisted character, including lowercase letters, becomes N. For
    ''' example, "AC G" becomes "C GT".
    ''' </summary>
    Public Shared Function ReverseComp(ByVal forwardSequence As String) As String

        Dim F As Integer
        Dim arrSeq() As Char

        arrSeq = forwardSequence.ToCharArray

        For F = 0 To arrSeq.GetUpperBound(0) 'complement succeeds, reverse follows below

            Select Case arrSeq(F)

                Case "A" : arrSeq(F) = "T"
                Case "C" : arrSeq(F) = "G"
                Case "G" : arrSeq(F) = "C"
                Case "T" : arrSeq(F) = "A"
                Case " "
                Case "N"
                Case "S"
                Case "W"
                Case "K" : arrSeq(F) = "M"
                Case "M" : arrSeq(F) = "K"
                Case "R" : arrSeq(F) = "Y"
                Case "Y" : arrSeq(F) = "R"
                Case Else : arrSeq(F) = "N"

            End Select

        Next

        Array.Reverse(arrSeq)

        Return New String(arrSeq)

    End Function

#End Region

End Class
