' Drives a four-step batch run in which each button enables the next. The folder step fills fs
' with the sorted *.phd.1 paths. The sequence step builds ROI from the letters of a text file.
' Analyse turns each path into a QAfile, using ROI and a user cut-off, and keeps the results in
' cSeq. Export appends a title line and one line per kept QAfile to a chosen file. When a step
' fails or is declined, it disables the buttons after it so that later steps never run on stale or
' empty shared state.
Imports System.IO
Imports System.Text

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Entry point; Windows Forms needs the single-threaded apartment for its dialogs, and
    ''' Application.Run blocks until the form closes.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    ''' <summary>
    ''' Folder holding the quality files, with the selected file name trimmed off.
    ''' </summary>
    Private dir As String
    ''' <summary>
    ''' Sorted full paths of the quality files that Analyse walks; the handlers for btnSeq and
    ''' btnExport declare a local fs that hides this field.
    ''' </summary>
    Private fs() As String
    ''' <summary>
    ''' Region of interest as letters only, with case kept; it is cleared whenever loading is
    ''' declined or fails.
    ''' </summary>
    Private ROI As String
    ''' <summary>
    ''' QAfile results keyed by file path; each Analyse run rebuilds it and Export reads it.
    ''' </summary>
    Private cSeq As Collection

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load

    End Sub


#Region "select folder"

    Private Sub btnFolder_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles btnFolder.Click
        ' The user picks any file in the folder; the two checks below treat "" and "Cancel" as
        ' no selection.
        dir = FileAccessClass.FileString(FileAccessClass.FileJob.Open, _
        "Select a file in the folder you wish to screen", _
        "Phred file (*.phd.1)|*.phd.1")

        If dir = "" Then Return
        If dir = "Cancel" Then Return
        ' Cuts the path back to its folder, e.g. "C:\runs\a.phd.1" becomes "C:\runs".
        dir = dir.Substring(0, dir.LastIndexOf(Path.DirectorySeparatorChar))
        Dim c As New Collection
        Dim fs1 As String
        Dim cnt As Integer

        fs = Directory.GetFiles(dir)
        For Each fs1 In fs
            ' Case-insensitive suffix test: in "x.phd.1" (length 7) the match is at 2, which
            ' is 7 - 5, so any name ending in "phd.1" is kept.
            If fs1.ToLower.LastIndexOf("phd.1") = fs1.Length - 5 Then
                c.Add(fs1)
            End If
        Next

        ' With no matches, the later steps are disabled so that Analyse cannot run against
        ' this folder.
        If c.Count = 0 Then
            MsgBox("No '*.phd.1' quality files found in this folder" & ControlChars.CrLf & dir, MsgBoxStyle.Information, "No data")
            btnSeq.Enabled = False
            btnGo.Enabled = False
            btnExport.Enabled = False
            Return
        End If

        ' Replaces the full directory listing with only the matched paths; cnt starts at 0
        ' even though Collection is 1-based, because For Each does the enumeration.
        ReDim fs(c.Count - 1)
        For Each fs1 In c
            fs(cnt) = fs1
            cnt += 1
        Next

        'need to sort the array
        Array.Sort(fs)

        'screen the directory then switch
        lblDir.Text = dir.Substring(dir.LastIndexOf(Path.DirectorySeparatorChar) + 1)
        btnSeq.Enabled = True

    End Sub

#End Region

    ''' <summary>
    ''' Reads the region of interest; a leading "&gt;" header line is skipped and only letters
    ''' are kept.
    ''' </summary>
    Private Sub btnSeq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSeq.Click
        Dim rSeq As StreamReader
        Dim fs As String
        fs = FileAccessClass.FileString(FileAccessClass.FileJob.Open, _
        "Select a file containing the sequence of interest", _
        "Text file (*.txt)|*.txt")

        If fs = "" Then Return
        If fs = "Cancel" Then Return
        Try
            rSeq = New StreamReader(fs)

            If Chr(rSeq.Peek) = ">" Then rSeq.ReadLine()
            Dim c As Char
            Dim sb As New StringBuilder
            ' Peek returns -1 at end of file, which ends the loop; digits, spaces and line
            ' breaks are dropped, so "1 acgt\r\nACGT" gives "acgtACGT".
            While rSeq.Peek > 0
                c = Chr(rSeq.Read)
                If Char.IsLetter(c) Then sb.Append(c)
            End While
            ROI = sb.ToString

        Catch ex As Exception
            ' A read failure leaves no usable region, so Analyse and Export are both turned
            ' off.
            MsgBox("An error occured reading the file" & vbCrLf & "Is it open in another program?", MsgBoxStyle.Information, "Error reading the file")
            ROI = ""
            btnGo.Enabled = False
            btnExport.Enabled = False
            Return
        Finally
            ' rSeq is Nothing if the open failed, and the inner Try absorbs the resulting
            ' error from Close.
            Try
                rSeq.Close()
            Catch ex As Exception

            End Try
        End Try

        ' Sequences longer than 500 letters need confirmation; answering No clears ROI just as
        ' a failure would.
        If ROI.Length > 500 Then
            If MsgBox("The sequence is " & ROI.Length.ToString & _
            "bps this is is very long for a region of interest." & _
            vbCrLf & "Do you want to accept it?", MsgBoxStyle.YesNo, "Long sequence") = MsgBoxResult.No Then
                ROI = ""
                btnGo.Enabled = False
                btnExport.Enabled = False
                Return
            End If
        End If

        lblSOI.Text = fs.Substring(fs.LastIndexOf(Path.DirectorySeparatorChar) + 1)
        btnGo.Enabled = True
    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        'get a phred score
        Dim iff As New InputForm("Enter the minimum average Phred score for the region", "30", _
        "Average Phred score", 100, 0, InputForm.ValueType.tSingle)
        iff.ShowDialog()
        ' Cancelling leaves the previous cSeq and the Export state untouched.
        If iff.DialogResult = DialogResult.Cancel Then Return

        Dim phred As Single = iff.ToSingle
        'now process
        Dim fs1 As String = ""
        ' The old results are discarded before the loop, even if this run later fails.
        cSeq = New Collection
        Dim qa As QAfile

        Try
            For Each fs1 In fs
                ' Builds one QAfile from each path, using ROI and the cut-off; only those
                ' whose Count is above 20 are kept, and paths from GetFiles are unique, so the
                ' keys never clash.
                qa = New QAfile(fs1, ROI, phred)
                If qa.Count > 20 Then cSeq.Add(qa, fs1)
            Next
        Catch ex As Exception
            ' fs1 still holds the path being read, so the message names the file that failed;
            ' the entries added before it stay in cSeq, but Export is disabled.
            MsgBox("An error occured reading the file: " + fs1 _
            + vbCrLf + "Is it open in another program?", MsgBoxStyle.Information, "Error reading the file")
            btnExport.Enabled = False
            Return
        End Try

        If cSeq.Count = 0 Then
            MsgBox("No sequence was found that had a length greater than 20bp and so no analysis was done", MsgBoxStyle.Information, "Reads to short")
            btnExport.Enabled = False
            Return
        End If

        ' Shows how many reads passed the Count filter, not how many files were read.
        lblGo.Text = "number of files = " & cSeq.Count
        btnExport.Enabled = True

    End Sub

    ''' <summary>
    ''' Writes the current cSeq in either the terse or the verbose layout chosen by the radio
    ''' buttons.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Dim wr As StreamWriter
        Dim fs As String
        fs = FileAccessClass.FileString(FileAccessClass.FileJob.SaveAs, _
        "Select a file to save the data too", _
        "Text file (*.txt)|*.txt")

        If fs = "" Then Return
        If fs = "Cancel" Then Return

        Try
            ' The True argument opens in append mode, so the file is created if it is absent;
            ' each export adds its own title line, and repeated exports to one file repeat the
            ' header.
            wr = New StreamWriter(fs, True)
            Dim q As QAfile
            'output will be either tersse or verbose
            If rdoTerse.Checked = True Then
                'add titles
                wr.WriteLine(QAfile.TerseTitle)
                ' Rows follow the insertion order of cSeq, which follows the sorted order of
                ' fs.
                For Each q In cSeq
                    wr.WriteLine(q.Terse)
                Next
            Else
                'add titles
                wr.WriteLine(QAfile.VerboseTitle)
                For Each q In cSeq
                    wr.WriteLine(q.Verbose)
                Next
            End If
        Catch ex As Exception
            MsgBox("An error occured writing the file: " & fs & vbCrLf & "Is it open in another program?", MsgBoxStyle.Information, "Error writing the file")
        Finally
            ' Close flushes the buffered lines; wr is Nothing if opening failed, and the inner
            ' Try absorbs that.
            Try
                wr.Close()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    Private Sub miAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miAbout.Click
        ' Shows the fixed description text in a ViewText dialog.
        Dim vt As New ViewText
        vt.TextData("This program reads the data in the phred files ('*.phd.1') " & _
        "created by the ABI base caller and produces a sequence with " & _
        "associated phred scores. It then aligns this sequence to the " & _
        "region the user is interested in and finds the averaged phred " & _
        "score across the alignment" & ControlChars.CrLf & ControlChars.CrLf & _
        "The sequence is deemed to have passed if the sequence spans " & _
        "the full length of region of interest and the average phred " & _
        "score is equal or greater than the user defined cut off" & ControlChars.CrLf & _
        ControlChars.CrLf & _
        " The program runs in a batch mode such that it reads all the " & _
        "files in a folder and exports all the data to a single tab-delimited " & _
        "text file. The user can select whether to include an alignment of the " & _
        "sequence against the region of interest.", True)
        vt.ShowDialog()
    End Sub

    Private Sub miInstructions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miInstructions.Click
        ' Shows the four-step instructions, which match the order in which the buttons become
        ' enabled.
        Dim vt As New ViewText
        vt.TextData("There are four steps to use this program" & ControlChars.CrLf & ControlChars.CrLf & _
        "Step 1" & ControlChars.CrLf & _
        "Select the folder where the ABI quality files are located " & _
        "by pressing the 'Folder' button." & ControlChars.CrLf & _
        "Step 2" & ControlChars.CrLf & _
        "Enter the sequence of the region of interest you which to screen " & _
        "against. This sequence can be an exon with the flanking splice " & _
        "sites or a part of a cDNA sequence." & ControlChars.CrLf & _
        "Step 3" & ControlChars.CrLf & _
        "Press the 'Analyse' button and enter the minimum average Phred " & _
        "score you want this region to have." & ControlChars.CrLf & _
        "Note; This is the average value across the region; it is possible " & _
        "for the quality to fall below your accepted standard value, but pass because " & _
        "the flanking sequence is good enough to raise the over all value. Similarly " & _
        "a sequence with a heterozygous indel may fail because the scores 3 prime " & _
        "of the indel are very low, but this is not really a sequencing quality problem." & _
        ControlChars.CrLf & _
        "Step 4" & ControlChars.CrLf & _
        "Select the output type and press 'Export'. The program will prompt you for a file " & _
        "name and then save the analysis data. If the file already exists the data will be " & _
        "appended to the file.", True)
        vt.ShowDialog()
    End Sub

End Class
