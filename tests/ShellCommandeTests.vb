''' <summary>
''' Runs ShellCommande on /bin/sh scripts that print a tool's progress lines to standard error. It
''' then checks what lands in the output control and in the RichTextBox trace. Executer places both
''' controls on a shown form, then calls run synchronously, so each assertion sees the finished
''' state. Afficher builds the script, with a delay before the lines are printed. The last test
''' starts a real ffmpeg and checks that setting keythreadexit stops that run only.
''' </summary>
<Collection("ConvMedia2Audio")>
Public Class ShellCommandeTests

    ''' <summary>
    ''' Runs the tool with its output and trace controls on a shown form, and returns the trace.
    ''' </summary>
    Private Shared Function Executer(ByVal outil As ShellCommande.typeofexec, ByVal sortie As Object, ByVal programme As String, ByVal arguments As String) As RichTextBox
        ' The trace is added first, so a StatusStrip added after it is Controls(1).
        Dim trace As New RichTextBox
        Dim fenetre As New Form
        fenetre.Controls.Add(trace)
        If TypeOf sortie Is ToolStripItem Then
            fenetre.Controls.Add(New StatusStrip)
            CType(fenetre.Controls(1), StatusStrip).Items.Add(sortie)
        Else
            fenetre.Controls.Add(sortie)
        End If
        fenetre.Show()
        ' outmode err makes run read standard error, where Afficher prints.
        Dim commande As New ShellCommande With {.filename = programme, .arguments = arguments, .outmode = ShellCommande.typeofout.err, .tofexec = outil, .messagestr = "msg", .out_form = sortie, .trace_form = trace}
        commande.run()
        Return trace
    End Function

    ''' <summary>
    ''' A shell command that waits, since run sets PriorityClass after Start, then prints the lines
    ''' to standard error.
    ''' </summary>
    Private Shared Function Afficher(ByVal ParamArray lignes() As String) As String
        ' Each line is wrapped in single quotes, so the text must not contain a single quote
        ' itself.
        Return "-c ""sleep 0.5; printf '%s\n' '" & String.Join("' '", lignes) & "' >&2"""
    End Function

    <Fact>
    Public Sub ShowsTheProgressOfEachToolKind()
        Dim duree As String = "  Duration: 00:01:40.00, start: 0.000000, bitrate: 128 kb/s"
        ' Each tuple holds the tool kind, the expected label text after the "msg" prefix, and the
        ' lines printed. For ffmpeg, 50 s of a 100-second Duration gives 50.00%.
        For Each cas In {(ShellCommande.typeofexec.mkvmerge, "msg 45%", {"Progress: 45%"}),
                         (ShellCommande.typeofexec.eac3to, "msg 53 %", {"Process: 53 %"}),
                         (ShellCommande.typeofexec.ffmpeg, "msg [50.00%]", {duree, "size=     100kB time=00:00:50.00 bitrate=  16.4kbits/s speed=50x"}),
                         (ShellCommande.typeofexec.ffmpeg, "msg [25.00%]", {duree, "frame=  100 fps= 25 q=28.0 size=     512kB time=00:00:25.00 bitrate= 167.8kbits/s speed=1x"}),
                         (ShellCommande.typeofexec.x264, "msg [45.2%]", {"[45.2%] 100/221 frames, 25.00 fps, 500.00 kb/s, eta 0:00:04"}),
                         (ShellCommande.typeofexec.ffmsindex, "msg  42%", {"Indexing, please wait... 42%"}),
                         (ShellCommande.typeofexec.dgindex, "msg 37%", {"37"}),
                         (ShellCommande.typeofexec.projectx, "msg 64%", {"64"})}
            Dim etiquette As New Label
            Dim trace As RichTextBox = Executer(cas.Item1, etiquette, "/bin/sh", Afficher(cas.Item3))
            Assert.Equal(cas.Item2, etiquette.Text)
            ' Only the last printed line is checked in the trace.
            Assert.Contains(cas.Item3.Last(), trace.Text)
        Next
        ' Progress bars take the integer part: 45.3% gives 45, and 90/100 gives 90.
        For Each cas In {(ShellCommande.typeofexec.eac3to, 53, "Process: 53 %"),
                         (ShellCommande.typeofexec.mp4box, 90, "Importing 90/100"),
                         (ShellCommande.typeofexec.youtubedl, 45, "[download]  45.3% of 10.00MiB")}
            Dim barre As New ProgressBar
            Executer(cas.Item1, barre, "/bin/sh", Afficher(cas.Item3))
            Assert.Equal(cas.Item2, barre.Value)
        Next
        Dim bande As New ToolStripProgressBar
        Executer(ShellCommande.typeofexec.eac3to, bande, "/bin/sh", Afficher("Process: 53 %"))
        Assert.Equal(53, bande.Value)
        Dim statut As New ToolStripStatusLabel
        Executer(ShellCommande.typeofexec.eac3to, statut, "/bin/sh", Afficher("Process: 53 %"))
        ' A status label gets asterisks instead of the percentage.
        Assert.Equal("****", statut.Text)
    End Sub

    <Fact>
    Public Sub ColoursTheFfmpegTrace()
        Dim trace As RichTextBox = Executer(ShellCommande.typeofexec.ffmpeg, New Label, "/bin/sh", Afficher("an error", "an error and a warning", "[libx264 @ 0x1] frame I"))
        For Each cas In {("an error", Color.Red), ("an error and a warning", Color.Yellow), ("[libx264 @ 0x1] frame I", Color.Blue)}
            ' Selects the fourth character of the found line and checks its colour. A line with
            ' both error and warning is expected to be yellow.
            trace.Select(trace.Text.IndexOf(cas.Item1 & vbCrLf) + 3, 1)
            Assert.Equal(cas.Item2.ToArgb(), trace.SelectionColor.ToArgb())
        Next
    End Sub

    <Fact>
    Public Sub StopsFfmpegOnKeythreadexit()
        ' Another ffmpeg, started through sh so that it is found by name, outlives the stop.
        Process.Start("/bin/sh", "-c ""ffmpeg -nostdin -loglevel quiet -re -f lavfi -i sine=duration=60 -f null -""")
        ' The pause lets the other ffmpeg start, and Single then requires it to be the only ffmpeg
        ' running.
        Threading.Thread.Sleep(1000)
        Dim autre As Process = Process.GetProcessesByName("ffmpeg").Single()
        Dim etiquette As New Label
        ' The first progress update sets keythreadexit, so the run should stop long before the
        ' 60-second input ends.
        AddHandler etiquette.TextChanged, Sub() keythreadexit = True
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        Executer(ShellCommande.typeofexec.ffmpeg, etiquette, get_ffmpeg(), "-re -f lavfi -i sine=duration=60 -f null -")
        Assert.InRange(chrono.Elapsed.TotalSeconds, 0, 30)
        ' The stop must leave the other ffmpeg running, and it is then killed by hand.
        Assert.False(autre.HasExited)
        autre.Kill()
    End Sub
End Class
