' Parses one trace result file into scored base calls, then finds a region of interest in the
' called sequence and grades the quality of the matched stretch. The QAfile constructor does all
' the work, in order: it reads the lines between BEGIN_DNA and END_DNA into BasePair objects and a
' parallel string, aligns the region forward and as its reverse complement, trims the better
' alignment, sums scores over the match, and sets the pass flags. The read-only properties only
' report fields the constructor filled. Terse and Verbose format these fields as tab-separated
' rows under the matching shared title rows.
Imports System.IO

Friend Class QAfile
    ''' <summary>
    ''' Keys are the count before each add ("0", "1", ...); the numeric Item lookups below go by
    ''' the collection's 1-based position, which is one more than the 0-based index in seq.
    ''' </summary>
    Dim c As New Collection() 'Collection of basepairs from ABI file
    Dim seq As String         'Continuous string of base pairs for searching of ROI
    Dim ROI As String         'ROI to be searched for.  All Upper.
    Dim AlignR As String      'Reference aligned
    Dim AlignQ As String      'Query from ABI file located
    Dim sfilename As String   'File name being analyzed
    Dim bReverse As Boolean   'Reverse direction
    Dim bSpan As Boolean      'bMatchLength
    Dim bPass As Boolean      'Pass (Span and >= Cutoff)
    Dim bValue As Boolean     'bValue >=Cutoff

    ''' <summary>
    ''' phredT is the score total over the matched stretch, phredA is that total over the matched
    ''' length, and phredH is that total over the ROI length.
    ''' </summary>
    Dim alignScore, phredA, phredT, phredH As Single
    Dim aveWorst As Single    'Average of 10 worst basepairs
    ''' <summary>
    ''' Failures while reading or aligning are swallowed, so the object is still built, and any
    ''' field not yet reached keeps its default.
    ''' </summary>
    Public Sub New(ByVal Filename As String, ByVal SOI As String, ByVal MinimumValue As Single)
        Dim infile As StreamReader
        Dim x As Integer
        Dim bDone As Boolean = True         'variable just to fool/make code easier - done
        sfilename = Filename
        'Make base pairs and add to collection
        seq = ""          'Build sequence while adding to Collection
        'Create local copy of SOI and make it all upper
        ROI = SOI.ToUpper
        alignScore = MinimumValue
        Try
            infile = New StreamReader(Filename)
            Dim s As String
            Dim bp As BasePair
            ' Peek returns -1 at end of stream, which ends both loops; lines outside a
            ' BEGIN_DNA/END_DNA block are skipped, and several blocks would all be appended.
            While infile.Peek > 0
                s = infile.ReadLine
                'Continue as long as BEGIN_DNA found
                If s.ToUpper = "BEGIN_DNA" Then
                    While infile.Peek > 0
                        s = infile.ReadLine
                        If s.ToUpper = "END_DNA" Then
                            Exit While
                        Else
                            bp = New BasePair(s) 'extract base pair and score
                            ' bDone is always True, so only lines that BasePair marked OK are
                            ' kept.
                            If bp.OK = bDone Then
                                c.Add(bp, c.Count.ToString)
                                seq = seq & bp.Base
                            End If
                        End If
                    End While
                End If
            End While
        Catch ex As Exception
        Finally
            Try
                ' If the file could not be opened, infile is Nothing, and the inner Try absorbs
                ' the failed Close.
                infile.Close()
            Catch ex As Exception
            End Try
        End Try
        'Find best location For ROI in Sequence
        Try
            'Find best location for ROI
            Dim hi As New Homology(10, 3) : Dim hr As New Homology(10, 3)
            'Build our score
            hi.BaseRefSequence = ROI
            ' A second aligner holds the reverse complement so that a read from the opposite
            ' strand can also match.
            hr.BaseRefSequence = Homology.ReverseComp(ROI)
            hi.Footprint(seq, ROI, False)
            hr.Footprint(seq, Homology.ReverseComp(ROI), False)
            ' The forward match must score strictly higher; on a tie the reverse alignment wins
            ' and bReverse is set.
            If hi.Score > hr.Score Then
                alignScore = CInt(hi.Score)
                AlignR = hi.AlignedRefSeq
                AlignQ = hi.AlignedQuerySeq
            Else
                alignScore = CInt(hr.Score)
                AlignR = hr.AlignedRefSeq
                AlignQ = hr.AlignedQuerySeq
                bReverse = True
            End If
            'Now that we have our best match, we'll try to determine additional information

            'Verify that AlignQ.lenght = Reference length
            If AlignQ.Trim.Length <> AlignR.Trim.Length Then
                'Trim sequences to match
                AlignR = AlignR.TrimEnd
                ' Cuts trailing, then leading, overhang so both strings cover the same columns;
                ' e.g. R "  ACGT " and Q "TTACGTA" become R "  ACGT" and Q "TTACGT", then both
                ' become "ACGT".
                AlignQ = AlignQ.Substring(0, AlignR.Length)
                AlignQ = AlignQ.TrimEnd
                AlignR = AlignR.Substring(0, AlignQ.Length)
                'Trim the front end too
                AlignR = AlignR.TrimStart
                AlignQ = AlignQ.Substring(AlignQ.Length - AlignR.Length)
                AlignQ = AlignQ.TrimStart
                AlignR = AlignR.Substring(AlignR.Length - AlignQ.Length)

            End If

            'Begin locating scores.
            'First find the location of the found search in the bigger sequence.
            Dim sFoundSeq As String = AlignQ.Replace(" ", "")
            Dim i, l, ROIPoint, RefLength As Integer
            Dim Scores() As Single       'array to pull scores to 10 worst bases
            ' IndexOf gives the first 0-based position of the ungapped match in seq, or -1 if it
            ' is absent; then the lookups below throw, and the rest of the scoring is skipped.
            ROIPoint = seq.IndexOf(sFoundSeq)   'return index
            l = sFoundSeq.Length
            RefLength = SOI.Length
            phredT = 0.0 'find the new total Phred score of aligned sequence

            'goal - find average phred
            ReDim Scores(l - 1)
            ' Visits the l matched bases, 1-based positions ROIPoint + 1 through ROIPoint + l; x is
            ' still 0 from its declaration.
            For i = ROIPoint + 1 To ROIPoint + l
                phredT = phredT + CType(c.Item(i), BasePair).Score
                Scores(x) = CType(c.Item(i), BasePair).Score
                x += 1
            Next

            ' Each average is rounded to one decimal; e.g. a total of 615 over a length of 20
            ' gives 30.8.
            phredH = CSng(Math.Round(phredT / RefLength, 1))
            phredA = CSng(Math.Round(phredT / l, 1))


            'find the average value for worst bases of aligned sequence
            If RefLength = l Then bSpan = True '1/29 bMatchLength
            If phredA >= MinimumValue Then bValue = True
            'by spaning, both are considered true.
            If bValue = bDone And bSpan = bDone Then bPass = True
            ' The ascending sort puts the lowest scores first. The loop averages at most the first
            ' 10; with only 4 scores it sums those 4 and divides by 4. Scores always has at least
            ' one element.
            Array.Sort(Scores)
            x = 0
            Do
                If x > Scores.GetUpperBound(0) Then Exit Do
                'Add the worst values
                aveWorst = aveWorst + Scores(x)
                x += 1
            Loop While x <= 9
            aveWorst = aveWorst / x

        Catch ex As Exception
        End Try
        ' Keeps only the text after the last path separator, or the whole name if there is none. This
        ' runs even when the steps above failed.
        sfilename = sfilename.Substring(sfilename.LastIndexOf(Path.DirectorySeparatorChar) + 1)
    End Sub
    Public ReadOnly Property Reverse() As Boolean
        Get
            Return bReverse
        End Get
    End Property
    Public ReadOnly Property SpanROI() As Boolean
        Get
            Return bSpan
        End Get
    End Property
    Public ReadOnly Property TotalPhred() As Single
        Get
            Return phredT
        End Get
    End Property
    Public ReadOnly Property AveragePhred() As Single
        Get
            Return phredA
        End Get
    End Property
    Public ReadOnly Property SpanPhred() As Single
        Get
            Return phredH
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return c.Count
        End Get
    End Property
    Public ReadOnly Property Filename() As String
        Get
            Return sfilename
        End Get
    End Property
    Public ReadOnly Property sequence() As String
        Get
            Return seq
        End Get
    End Property
    Public Shared ReadOnly Property TerseTitle() As String
        Get
            Return "Pass" & vbTab & "File" & vbTab _
             & "Above cutoff" & vbTab & "Spaned region" & vbTab _
             & "ROI length" & vbTab & "Alignment length" & vbTab _
             & "Average phred score" & vbTab & "average phred score of alignment" _
             & vbTab & "Average phred for worst 10 bases"

        End Get
    End Property
    Public ReadOnly Property Terse() As String
        Get
            ' Columns follow the TerseTitle order, and the worst-10 average is rounded to a whole
            ' number.
            Return bPass.ToString & vbTab & sfilename _
            & vbTab & bValue.ToString & vbTab & bSpan.ToString _
            & vbTab & Me.ROI.Length & vbTab & AlignQ.Replace(" ", "").Length _
            & vbTab & phredA.ToString & vbTab & phredH.ToString _
            & vbTab & Math.Round(aveWorst).ToString
        End Get
    End Property
    Public Shared ReadOnly Property VerboseTitle() As String
        Get
            Return "Pass" & vbTab & "File" & vbTab _
             & "Above cutoff" & vbTab & "Spaned region" & vbTab _
             & "ROI length" & vbTab & "Alignment length" & vbTab _
             & "Average phred score" & vbTab & "average phred score of alignment" _
             & vbTab & "Average phred for worst 10 bases" & vbTab & "Reverse alignment"

        End Get
    End Property
    Public ReadOnly Property Verbose() As String
        Get
            ' Seven spaces match the width of "Query: " and "Ref  : ", so each marker sits under
            ' its column; e.g. Q "ACGA" and R "ACGT" mark "   ^".
            Dim s As String = "       "
            Dim b As Integer
            For b = 0 To AlignR.Length - 1
                ' Indexes AlignQ by AlignR's positions, so AlignQ must be at least as long as
                ' AlignR.
                If AlignR(b) = AlignQ(b) Then
                    s = s & " "
                Else
                    s = s & "^"
                End If
            Next b
            s = vbCrLf & s & vbCrLf
            Return bPass.ToString & vbTab & sfilename _
            & vbTab & bValue.ToString & vbTab & bSpan.ToString _
            & vbTab & Me.ROI.Length & vbTab & AlignQ.Replace(" ", "").Length _
            & vbTab & phredA.ToString & vbTab & phredH.ToString _
            & vbTab & Math.Round(aveWorst).ToString & vbTab & bReverse.ToString _
            & vbCrLf & "Query: " & AlignQ & s _
            & "Ref  : " & AlignR

        End Get
    End Property


End Class
Friend Class BasePair
    Dim ibase As String
    Dim iscore As Integer
    Dim iOK As Boolean
    Friend Sub New(ByVal Line As String)
        Dim s() As String
        Try
            'try to split the line apart into base and score
            s = Line.Split(" "c)
            ' Only a line of exactly three space-separated fields sets the base and score; e.g. "a
            ' 35 12" gives base "A" and score 35, and the third field is ignored.
            If s.GetUpperBound(0) = 2 Then
                ibase = s(0).ToUpper
                iscore = CType(s(1), Integer)
            End If
            iOK = True
        Catch ex As Exception
            ' A score that is not an integer makes the conversion throw, which marks the line not
            ' OK, so the QAfile constructor drops it.
            iOK = False
        End Try
    End Sub
    Public ReadOnly Property Base() As String
        Get
            Return ibase
        End Get
    End Property
    Public ReadOnly Property Score() As Integer
        Get
            Return iscore
        End Get
    End Property
    Public ReadOnly Property OK() As Boolean
        Get
            Return iOK
        End Get
    End Property
End Class
