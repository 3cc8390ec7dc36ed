' ROI's tests: a console program run under Mono on an X display (xvfb-run). Form1's jobs are
' driven through its buttons and menus, and a timer answers the dialogs they open. It prints
' each result, then the passed and failed counts, and exits with the number failed.
Imports System.Reflection

''' <summary>
''' Main seeds a Random with 7, so both flanks are the same on every run, starts the ticker, and
''' hands each test to Run. Run counts any exception as a failure. A test queues its dialog answers
''' before pressing the button that opens the dialog. The click then blocks in a modal loop, and
''' only the ticker, which still fires inside that loop, can dequeue an answer and apply it to the
''' topmost modal form. Phred files take their scores from ScoreAt, so Total, Mean and AveWorst work
''' out the expected figures independently of Form1, and Field reads Form1's private state.
''' </summary>
Module Tests
    ' A made-up 40-base region of interest and two made-up 80-base flanks around it.
    Const Region As String = "ACGTTGCAAGGCTTACCGATAGCTTAGGCATCGATTCGAG"
    ''' <summary>
    ''' Built in Main because a Const cannot call Random; 80 bases each, so the region always starts
    ''' at read position 80, which the Mean(80, ...) and AveWorst(80, ...) checks depend on.
    ''' </summary>
    Dim Flank1, Flank2 As String
    Dim passed, failed As Integer
    ''' <summary>
    ''' Answers are used in queue order, one per modal form, so they must be queued in the order the
    ''' dialogs will open.
    ''' </summary>
    Dim answers As New Queue(Of Action(Of Form))
    Dim WithEvents ticker As New Timer
    ''' <summary>
    ''' Flips on each tick; with the 100 ms interval, answers are given at most every 200 ms, so a
    ''' dialog that has just opened gets a full tick to appear first.
    ''' </summary>
    Dim settle As Boolean

    <STAThread()> Function Main() As Integer
        Dim rnd As New Random(7)
        Dim i As Integer
        For i = 1 To 80
            Flank1 &= "ACGT"(rnd.Next(4))
            Flank2 &= "ACGT"(rnd.Next(4))
        Next
        ticker.Interval = 100
        ticker.Start()
        Run("Folder job", AddressOf FolderJob)
        Run("Sequence job", AddressOf SequenceJob)
        Run("Analyse job", AddressOf AnalyseJob)
        Run("Export job", AddressOf ExportJob)
        Run("Help job", AddressOf HelpJob)
        Run("BasePair line parsing", AddressOf BasePairParsing)
        Run("QAfile cut-off, span and worst 10", AddressOf QAfileRules)
        Run("Footprint mismatch and gap", AddressOf FootprintRules)
        Run("ReverseComp", AddressOf ReverseCompRules)
        Run("InputForm refuses bad values", AddressOf InputFormRules)
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return failed
    End Function

    Sub Run(ByVal name As String, ByVal test As Action)
        ' Answers a failed test left unused would otherwise be applied to the next test's dialogs.
        answers.Clear()
        Try
            ' A Check that fails throws with its message, which is then printed after FAIL; an
            ' unexpected exception is counted the same way.
            test()
            passed += 1
            Console.WriteLine("pass  " & name)
        Catch ex As Exception
            failed += 1
            Console.WriteLine("FAIL  " & name & ": " & ex.Message)
        End Try
    End Sub

    Sub Check(ByVal ok As Boolean, ByVal what As String)
        If Not ok Then Throw New Exception(what)
    End Sub

    ' Answers the topmost open dialog with the next queued answer, one answer every other tick.
    Sub ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ticker.Tick
        settle = Not settle
        If settle OrElse answers.Count = 0 Then Return
        Dim f As Form
        ' Searched from the last opened form back, so a message box opened by a dialog is answered
        ' before that dialog; Form1 is skipped because it is shown with Show, not as a modal
        ' dialog.
        For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            f = Application.OpenForms(i)
            If f.Modal AndAlso f.Visible Then
                ' When no modal visible form is found, the answer stays queued and is tried again
                ' two ticks later.
                answers.Dequeue()(f)
                Return
            End If
        Next
    End Sub

    ' Types a path into a file dialog and accepts it.
    Function Pick(ByVal file As String) As Action(Of Form)
        Return Sub(d)
                   For Each c As Control In AllControls(d)
                       ' Only controls whose type is exactly ComboBox and whose style allows
                       ' typing get the path.
                       If c.GetType() Is GetType(ComboBox) AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then c.Text = file
                   Next
                   d.AcceptButton.PerformClick()
               End Sub
    End Function

    ' Types a value into an InputForm and presses OK once the timer's tick has returned, so
    ' that a message box it opens can be answered too.
    Function Enter(ByVal value As String) As Action(Of Form)
        Return Sub(d)
                   For Each c As Control In AllControls(d)
                       If TypeOf c Is TextBox Then c.Text = value
                   Next
                   ' If OK opens a message box, the next queued answer closes it and the InputForm
                   ' stays open for the following Enter.
                   d.BeginInvoke(New MethodInvoker(AddressOf d.AcceptButton.PerformClick))
               End Sub
    End Function

    ' Closes a message box and notes its title.
    Function Dismiss(ByVal titles As List(Of String)) As Action(Of Form)
        Return Sub(m)
                   ' The title is recorded before the box closes, so a test can compare the list
                   ' of titles with the messages it expects.
                   titles.Add(m.Text)
                   m.Close()
               End Sub
    End Function

    ''' <summary>
    ''' Depth first, each parent before its children, so nested text boxes and combo boxes are found
    ''' too.
    ''' </summary>
    Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each c As Control In parent.Controls
            all.Add(c)
            all.AddRange(AllControls(c))
        Next
        Return all
    End Function

    Function Field(ByVal f As Form1, ByVal name As String) As Object
        ' A wrong name makes GetField return Nothing and GetValue then throws, so the test fails
        ' instead of checking the wrong value.
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
    End Function

    Function NewFolder(ByVal name As String) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "roi-tests", name)
        ' Deleting first keeps files from an earlier run from changing which files the folder job
        ' selects.
        If Directory.Exists(d) Then Directory.Delete(d, True)
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' Score of the base at position i of a made-up read.
    Function ScoreAt(ByVal i As Integer) As Integer
        ' Mod binds tighter than +, so scores run from 10 to 40; position 5 gives 10 + (35 Mod 31)
        ' = 14.
        Return 10 + (i * 7) Mod 31
    End Function

    ' Writes a phred file for the read, scored by ScoreAt, and returns its path.
    Function WritePhd(ByVal folder As String, ByVal name As String, ByVal read As String) As String
        Dim file As String = Path.Combine(folder, name)
        Dim sw As New StreamWriter(file)
        sw.WriteLine("BEGIN_SEQUENCE " & name)
        sw.WriteLine("BEGIN_DNA")
        For i As Integer = 0 To read.Length - 1
            ' Each line is the base in lower case, its score and a position, for example "a 10 6"
            ' for position 0.
            sw.WriteLine(read(i).ToString.ToLower & " " & ScoreAt(i) & " " & (i * 12 + 6))
        Next
        sw.WriteLine("END_DNA")
        sw.Close()
        Return file
    End Function

    ' The total of the scores of read positions start to start + length - 1.
    Function Total(ByVal start As Integer, ByVal length As Integer) As Integer
        Dim sum As Integer
        For i As Integer = start To start + length - 1
            sum += ScoreAt(i)
        Next
        Return sum
    End Function

    ' The true mean of those scores.
    Function Mean(ByVal start As Integer, ByVal length As Integer) As Single
        ' Rounded to one decimal, the same precision as the mean columns it is compared with.
        Return CSng(Math.Round(Total(start, length) / length, 1))
    End Function

    Function NewForm() As Form1
        Dim f As New Form1
        f.Show()
        ' Lets the shown form process its pending messages before its buttons are clicked.
        Application.DoEvents()
        Return f
    End Function

    ' A Form1 after Folder, Sequence and Analyse (cut-off 20) on four reads: the region
    ' forward, the region reverse-complemented, no region, and a read that ends 30 bases into
    ' the region.
    Function Analysed() As Form1
        Dim d As String = NewFolder("analyse")
        WritePhd(d, "fwd.phd.1", Flank1 & Region & Flank2)
        WritePhd(d, "none.phd.1", Flank1 & Flank2)
        WritePhd(d, "rev.phd.1", Flank1 & Homology.ReverseComp(Region) & Flank2)
        ' This read has no right flank, so the region runs off its end after 30 bases.
        WritePhd(d, "tail.phd.1", Flank1 & Region.Substring(0, 30))
        File.WriteAllText(Path.Combine(d, "region.txt"), ">region" & vbLf & Region & vbLf)
        Dim f As Form1 = NewForm()
        answers.Enqueue(Pick(Path.Combine(d, "fwd.phd.1")))
        f.btnFolder.PerformClick()
        answers.Enqueue(Pick(Path.Combine(d, "region.txt")))
        f.btnSeq.PerformClick()
        ' "20" is the cut-off typed into the dialog that Analyse opens.
        answers.Enqueue(Enter("20"))
        f.btnGo.PerformClick()
        Return f
    End Function

    Sub FolderJob()
        Dim d As String = NewFolder("folder")
        ' The upper-case name and the two names without the ".phd.1" ending check which files are
        ' selected and how they are sorted.
        For Each name As String In New String() {"c.phd.1", "a.phd.1", "B.PHD.1", "notes.txt", "a.phd"}
            File.WriteAllText(Path.Combine(d, name), "")
        Next
        Dim f As Form1 = NewForm()
        answers.Enqueue(Pick(Path.Combine(d, "c.phd.1")))
        f.btnFolder.PerformClick()
        ' Only the folder's own name is expected in the label, not its full path.
        Check(f.lblDir.Text = "folder" AndAlso f.btnSeq.Enabled, "folder not taken")
        Check(String.Join(",", CType(Field(f, "fs"), String()).Select(Function(p) Path.GetFileName(p))) = "a.phd.1,B.PHD.1,c.phd.1", "phd files not selected and sorted")

        d = NewFolder("nodata")
        File.WriteAllText(Path.Combine(d, "notes.txt"), "")
        Dim titles As New List(Of String)
        answers.Enqueue(Pick(Path.Combine(d, "notes.txt")))
        ' Picking a folder with no phred files should bring up one message box, titled "No data".
        answers.Enqueue(Dismiss(titles))
        f.btnFolder.PerformClick()
        Check(String.Join(",", titles) = "No data" AndAlso Not f.btnSeq.Enabled, "a folder without phred files was taken")
        f.Close()
    End Sub

    Sub SequenceJob()
        Dim d As String = NewFolder("sequence")
        WritePhd(d, "a.phd.1", Region)
        ' A header line, digits, spaces and mixed case; the expected "acgttgcaaGGCT" shows that
        ' the header, digits and spaces are dropped and case is kept.
        File.WriteAllText(Path.Combine(d, "roi.txt"), ">exon 2" & vbLf & "1 acgtt gcaa" & vbLf & "GGCT" & vbLf)
        Dim f As Form1 = NewForm()
        answers.Enqueue(Pick(Path.Combine(d, "a.phd.1")))
        f.btnFolder.PerformClick()
        answers.Enqueue(Pick(Path.Combine(d, "roi.txt")))
        f.btnSeq.PerformClick()
        Check(CStr(Field(f, "ROI")) = "acgttgcaaGGCT", "region read as " & CStr(Field(f, "ROI")))
        Check(f.lblSOI.Text = "roi.txt" AndAlso f.btnGo.Enabled, "region file not taken")
        f.Close()
    End Sub

    Sub AnalyseJob()
        Dim f As Form1 = Analysed()
        Dim rows As New List(Of String)
        For Each q As QAfile In CType(Field(f, "cSeq"), Collection)
            ' Only the first line of each Verbose text, up to the first carriage return, is
            ' compared.
            rows.Add(q.Verbose.Split(ControlChars.Cr)(0))
        Next
        ' The forward read holds the whole region at positions 80 to 119, so both means equal this
        ' value.
        Dim mf As String = Mean(80, 40).ToString
        Check(rows(0) = "True" & vbTab & "fwd.phd.1" & vbTab & "True" & vbTab & "True" & vbTab & "40" & vbTab & "40" & vbTab & mf & vbTab & mf & vbTab & Math.Round(AveWorst(80, 40)) & vbTab & "False", rows(0))
        Check(rows(1).StartsWith("False" & vbTab & "none.phd.1" & vbTab & "False" & vbTab & "False"), rows(1))
        Check(rows(2).StartsWith("True" & vbTab & "rev.phd.1" & vbTab & "True" & vbTab & "True" & vbTab & "40" & vbTab & "40") AndAlso rows(2).EndsWith(vbTab & "True"), rows(2))
        ' The read that ends inside the region is scored over its 30 matched bases.
        Check(rows(3) = "False" & vbTab & "tail.phd.1" & vbTab & "True" & vbTab & "False" & vbTab & "40" & vbTab & "30" & vbTab & Mean(80, 30) & vbTab & CSng(Math.Round(Total(80, 30) / 40, 1)) & vbTab & Math.Round(AveWorst(80, 30)) & vbTab & "False", rows(3))
        Check(f.lblGo.Text = "number of files = 4" AndAlso f.btnExport.Enabled, f.lblGo.Text)

        ' Cancelling the cut-off keeps the earlier results.
        Dim before As Object = Field(f, "cSeq")
        ' Closing the InputForm without OK cancels the cut-off.
        answers.Enqueue(Sub(d) d.Close())
        f.btnGo.PerformClick()
        ' Is compares references, so the check passes only if cSeq was not replaced.
        Check(Field(f, "cSeq") Is before, "cancel analysed again")
        f.Close()
    End Sub

    ' The average of the 10 lowest scores among the length bases from start.
    Function AveWorst(ByVal start As Integer, ByVal length As Integer) As Single
        Dim s As New List(Of Integer)
        For i As Integer = start To start + length - 1
            s.Add(ScoreAt(i))
        Next
        s.Sort()
        ' Always divided by 10; for a 30-base span this is the mean of its 10 lowest scores.
        Return CSng(s.Take(10).Sum() / 10)
    End Function

    Sub ExportJob()
        Dim f As Form1 = Analysed()
        Dim out As String = Path.Combine(Path.GetTempPath(), "roi-tests", "analyse", "out.txt")
        ' The first export writes terse rows, and the second, after Verbose is selected, writes
        ' verbose rows to the same file; both sets are then read back from it.
        answers.Enqueue(Pick(out))
        f.btnExport.PerformClick()
        f.rdoVerbose.Checked = True
        answers.Enqueue(Pick(out))
        f.btnExport.PerformClick()
        Dim lines() As String = File.ReadAllLines(out)
        Check(lines(0) = QAfile.TerseTitle AndAlso lines(1).StartsWith("True" & vbTab & "fwd.phd.1" & vbTab) AndAlso lines(3).StartsWith("True" & vbTab & "rev.phd.1"), "terse rows")
        Check(lines(5) = QAfile.VerboseTitle AndAlso lines(6).EndsWith(vbTab & "False") AndAlso lines(7) = "Query: " & Region AndAlso lines(9) = "Ref  : " & Region, "verbose rows")
        Check(lines(19) = "Query: " & Region.Substring(0, 30) AndAlso lines(21) = "Ref  : " & Region.Substring(0, 30), "verbose tail rows")
        ' A terse title and four rows make 5 lines, then a verbose title and 4 lines per read;
        ' this places the tail read's Query and Ref lines at 19 and 21.
        Check(lines.Length = 5 + 1 + 4 * 4, lines.Length & " lines")

        ' A file that another program holds open is reported, not taken as saved.
        Dim titles As New List(Of String)
        ' FileShare.None keeps the file locked, so Export's write fails while the held stream is
        ' open.
        Using held As New FileStream(out, FileMode.Open, FileAccess.Read, FileShare.None)
            answers.Enqueue(Pick(out))
            answers.Enqueue(Dismiss(titles))
            f.btnExport.PerformClick()
        End Using
        Check(String.Join(",", titles) = "Error writing the file", "held file: " & String.Join(",", titles))
        f.Close()
    End Sub

    Sub HelpJob()
        Dim f As Form1 = NewForm()
        ' Both menu items are expected to open a ViewText whose first text box holds the help
        ' text.
        For Each mi As MenuItem In New MenuItem() {f.miAbout, f.miInstructions}
            Dim box As TextBox = Nothing
            answers.Enqueue(Sub(v)
                                box = AllControls(v).OfType(Of TextBox)().First()
                                v.Close()
                            End Sub)
            mi.PerformClick()
            Check(box.WordWrap AndAlso box.ReadOnly AndAlso box.Text.ToLower.Contains("phred"), mi.Text & " text not shown")
        Next
        f.Close()
    End Sub

    Sub BasePairParsing()
        Dim bp As New BasePair("a 35 12")
        ' The base is given in lower case in the line and expected back in upper case.
        Check(bp.OK AndAlso bp.Base = "A" AndAlso bp.Score = 35, "three fields not parsed")
        ' A score field that is not a number is expected to leave OK False.
        Check(Not New BasePair("c x5 12").OK, "non-numeric score kept")
    End Sub

    Sub QAfileRules()
        Dim d As String = NewFolder("qafile")
        Dim file As String = WritePhd(d, "a.phd.1", Flank1 & Region & Flank2)
        ' m is the exact rounded mean over the region, so the first QAfile's cut-off equals its
        ' average and the second's is 0.1 above it.
        Dim m As Single = Mean(80, 40)
        Dim atCutoff As New QAfile(file, Region, m)
        Check(atCutoff.Terse.StartsWith("True" & vbTab & "a.phd.1" & vbTab & "True" & vbTab & "True"), "average equal to the cut-off fails")
        Check(atCutoff.Terse.EndsWith(vbTab & Math.Round(AveWorst(80, 40))), "worst 10 average")
        Check(New QAfile(file, Region, m + 0.1F).Terse.StartsWith("False" & vbTab & "a.phd.1" & vbTab & "False" & vbTab & "True"), "average below the cut-off passes")
        ' The read holds only the last 25 bases of the region.
        file = WritePhd(d, "b.phd.1", Region.Substring(15) & Flank2)
        Dim part As New QAfile(file, Region, 0)
        ' Only 25 of the 40 region bases are matched, starting at read position 0, so the region
        ' is not spanned and the mean covers those 25 bases.
        Check(Not part.SpanROI AndAlso part.Terse.StartsWith("False" & vbTab & "b.phd.1" & vbTab & "True" & vbTab & "False" & vbTab & "40" & vbTab & "25" & vbTab & Mean(0, 25)), part.Terse)
    End Sub

    Sub FootprintRules()
        Dim h As New Homology(10, 3)
        ' Index 25 of the region is A, so putting C there makes a single mismatch.
        Dim mismatch As String = Region.Substring(0, 25) & "C" & Region.Substring(26)
        h.Footprint(Flank1 & mismatch & Flank2, Region, False)
        Check(h.AlignedQuerySeq.StartsWith(mismatch) AndAlso h.AlignedRefSeq = Region, "mismatch: " & h.AlignedQuerySeq)
        h.Footprint(Flank1 & Region.Remove(20, 1) & Flank2, Region, False)
        Dim q As String = h.AlignedQuerySeq.Substring(0, 40)
        ' The one gap in the first 40 aligned query characters may fall at index 19 or 20; the
        ' reference is expected to stay whole.
        Check(q.Replace(" ", "") = Region.Remove(20, 1) AndAlso q.IndexOf(" ") >= 19 AndAlso q.IndexOf(" ") <= 20 AndAlso h.AlignedRefSeq = Region, "gap: " & h.AlignedQuerySeq)
        ' Two 15-base copies of the region's start tie for the longest node; the first copy's
        ' diagonal also holds the region's end, so the alignment is anchored there.
        Dim other As String = StrReverse(Homology.ReverseComp(Region.Substring(15, 12)))
        ' Region start, complement, region end, four T's, then the region start and complement
        ' again.
        Dim read As String = Region.Substring(0, 15) & other & Region.Substring(27) & "TTTT" & Region.Substring(0, 15) & other
        h.Footprint(read, Region, False)
        Check(h.AlignedRefSeq.Replace(" ", "") = Region, "tie: " & h.AlignedRefSeq)
        ' With reverseQuery on a new instance, the reverse-complemented region is found.
        h = New Homology(10, 3)
        h.Footprint(Flank1 & Homology.ReverseComp(Region) & Flank2, Region, True)
        Check(h.AlignedRefSeq.Trim = Region AndAlso h.Score > 1, "reverse: " & h.AlignedRefSeq & " " & h.AlignedQuerySeq)
    End Sub

    Sub ReverseCompRules()
        ' The space keeps its mirrored position, and a W is kept unchanged.
        Check(Homology.ReverseComp("AC G") = "C GT", "spaces not kept")
        Check(Homology.ReverseComp("GATTACAW") = "WTGTAATC", "not reverse-complemented")
    End Sub

    Sub InputFormRules()
        Dim refused As New List(Of String)
        ' Accepts values from 0 to 100.
        Dim iff As New InputForm("Enter the minimum average Phred score", "30", "Average Phred score", 100, 0, InputForm.ValueType.tSingle)
        ' "abc" is refused as not a number and "150" as above 100; each refusal opens a message
        ' box that the following Dismiss closes, so only "25.5" is accepted.
        answers.Enqueue(Enter("abc"))
        answers.Enqueue(Dismiss(refused))
        answers.Enqueue(Enter("150"))
        answers.Enqueue(Dismiss(refused))
        answers.Enqueue(Enter("25.5"))
        Check(iff.ShowDialog() = DialogResult.OK AndAlso refused.Count = 2 AndAlso iff.ToSingle = 25.5F, "refused " & refused.Count)
    End Sub
End Module
