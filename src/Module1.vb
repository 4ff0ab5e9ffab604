' Converts each audio track of the files named on the command line to MP3 with ffmpeg, showing
' progress in a small window. For each track Main fills a new ShellCommande and calls run, whose
' worker thread launches the process and reads one redirected stream line by line. Each line is
' passed by Invoke to SetText on the window's thread, which reads a progress fraction from it
' according to tofexec and updates the bar and a colored trace. Closing the window sets
' keythreadexit, which run turns into endthread under a lock and the output handler answers by
' killing the process.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Threading

Module Module1
    ''' <summary>
    ''' Shared stop flag; run sets it back to False each time it starts, so a stop asked for between
    ''' conversions is seen only by Main's check just before run.
    ''' </summary>
    Public keythreadexit As Boolean = False
    ''' <summary>
    ''' Every wtrace overload casts Controls(0) of this form to RichTextBox, so the trace box must
    ''' be added first, as Main does.
    ''' </summary>
    Public wcmd As Form

    ''' <summary>
    ''' Converts every audio track of each file to "file_N.mp3" beside it. Closing the window asks
    ''' for a stop and keeps the window open, so ShellCommande can still reach its ProgressBar and
    ''' stop ffmpeg; the program then ends.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim trace As New RichTextBox With {.Dock = DockStyle.Fill}
        Dim progress As New ProgressBar With {.Dock = DockStyle.Bottom}
        wcmd = New Form With {.Text = "ConvMedia2Audio"}
        wcmd.Controls.Add(trace)
        wcmd.Controls.Add(progress)
        AddHandler wcmd.FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                         keythreadexit = True
                                         e.Cancel = True
                                     End Sub
        wcmd.Show()
        ' Empty when no plugin folder is chosen or no ffmpeg.exe lies under it.
        Dim ffmpeg As String = get_ffmpeg()
        For Each fichier As String In args
            For Each piste As MediaInfoAudioTrack In GetAudioTracks(fichier)
                ' outmode err reads standard error, where ffmpeg writes its progress and messages.
                Dim conversion As New ShellCommande With {.filename = ffmpeg, .tofexec = ShellCommande.typeofexec.ffmpeg, .outmode = ShellCommande.typeofout.err, .out_form = progress, .trace_form = trace}
                ' For C:\v\film.mkv and track 1 this gives -y -i "C:\v\film.mkv" -map 0:a:1
                ' "C:\v\film_1.mp3"; -y overwrites an existing output.
                conversion.arguments = String.Format("-y -i {0} -map 0:a:{1} {2}", quote(fichier), piste.stream, quote(sans_extension(fichier) & "_" & piste.stream & ".mp3"))
                If keythreadexit Then Return
                ' Blocks until the worker stops; a new ShellCommande is needed each time because a
                ' thread can be started only once.
                conversion.run()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Searches depth first, matching names without regard to case and a folder's files before its
    ''' subfolders, and returns the first match or an empty string. Any exception, such as for an
    ''' empty or missing folder, ends the search of that folder only.
    ''' </summary>
    Public Function find_recursive_file(ByVal chemin As String, ByVal nom As String, Optional ByVal result As String = "") As String
        ' Once a match is known, the remaining recursive calls return it without reading their
        ' folders.
        If result <> "" Then Return result
        Try

            For Each f As String In IO.Directory.GetFiles(chemin)
                If nom.ToUpper = Path.GetFileName(f).ToUpper Then Return f
                System.Windows.Forms.Application.DoEvents()
            Next
            For Each r As String In IO.Directory.GetDirectories(chemin)
                result = find_recursive_file(r, nom, result)
            Next

        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds a quote only at an end that lacks one, so an already quoted path is left as is.
    ''' </summary>
    Function quote(ByVal s As String) As String
        If Not s.StartsWith("""") Then s = """" + s
        If Not s.EndsWith("""") Then s = s + """"
        Return s
    End Function
    ''' <summary>
    ''' Prefers the Plugin folder beside the executable, otherwise asks for a folder; cancelling
    ''' gives an empty string. slash adds a trailing backslash.
    ''' </summary>
    Function get_plugin_dir(Optional ByVal slash As Boolean = False) As String

        If Directory.Exists(Application.StartupPath + "\Plugin") Then
            Return (Application.StartupPath + "\Plugin") & IIf(slash, "\", "")
        Else
            Dim d As New FolderBrowserDialog
            d.Description = "Choisir un dossier contenant les plugins"
            d.ShowNewFolderButton = False
            d.RootFolder = Environment.SpecialFolder.MyComputer
            If d.ShowDialog() = DialogResult.OK Then
                Return (d.SelectedPath) & IIf(slash, "\", "")

            Else
                Return ""
            End If

        End If

    End Function

    Function getextension(ByVal path As String) As String
        Dim f As New IO.FileInfo(path)
        Return f.Extension
    End Function
    Function getfilewithoutex(ByVal sourcefile As String)
        If File.Exists(sourcefile) Then
            Return Path.GetDirectoryName(sourcefile) + "\" + Path.GetFileNameWithoutExtension(sourcefile)
        Else
            Return sourcefile
        End If
    End Function
    ''' <summary>
    ''' Cuts at the last dot anywhere in the string, so C:\my.dir\file gives C:\my; with no dot the
    ''' input is returned.
    ''' </summary>
    Function sans_extension(ByVal fichier As String)
        sans_extension = fichier
        If InStrRev(fichier, ".") Then sans_extension = Mid(fichier, 1, InStrRev(fichier, ".") - 1)
    End Function

    Function sans_chemin(ByVal fichier As String) As String
        sans_chemin = fichier
        If InStrRev(fichier, "\") Then sans_chemin = Mid(fichier, InStrRev(fichier, "\") + 1)
    End Function

    Public Function get_ffmpeg() As String

        Return find_recursive_file(get_plugin_dir(False), "ffmpeg.exe", "")
    End Function
    Public Function get_ffplay() As String

        Return find_recursive_file(get_plugin_dir(False), "ffplay.exe", "")
    End Function
    Public Function get_ffprobe() As String

        Return find_recursive_file(get_plugin_dir(False), "ffprobe.exe", "")
    End Function
    Public Function get_youtubedl() As String

        Return find_recursive_file(get_plugin_dir(False), "youtube-dl.exe", "")
    End Function

    ''' <summary>
    ''' Removes every character invalid in a file name or path, separators included, using one regex
    ''' character class: C:\a:b?.txt gives Cab.txt.
    ''' </summary>
    Function invalidname(ByVal s As String)
        Dim AllChars = New String(IO.Path.GetInvalidFileNameChars()) & New String(IO.Path.GetInvalidPathChars())
        Dim reBadChars As New Regex(String.Format("[{0}]", Regex.Escape(AllChars)))
        Return reBadChars.Replace(s, "")
    End Function
    ''' <summary>
    ''' Next multiple of step1 strictly above val: 16 or 17 with 8 both give 24. A step1 of zero
    ''' makes Mod raise DivideByZeroException.
    ''' </summary>
    Function GetNextMod(ByVal val As Integer, ByVal step1 As Integer) As Integer
        Do
            val += 1
        Loop While val Mod step1 <> 0
        Return val
    End Function
    Function GetPreviousMod(ByVal val As Integer, ByVal step1 As Integer) As Integer
        Do
            val -= 1
        Loop While val Mod step1 <> 0
        Return val
    End Function

    ''' <summary>
    ''' Writes to the window and Debug only under a debugger, otherwise to Trace; any exception from
    ''' the window, such as a call from another thread, is ignored so Debug still gets the message.
    ''' </summary>
    Public Sub wtrace(ByVal msg As String)

        ' An exception caught earlier and still held by Err is reported after the message.
        If Err.GetException IsNot Nothing Then
            If Debugger.IsAttached Then
                Try
                    If wcmd IsNot Nothing Then
                        CType(wcmd.Controls(0), RichTextBox).AppendText(msg + ControlChars.NewLine)
                    End If
                Catch ex As Exception

                End Try
                Debug.WriteLine(msg)
            Else
                Trace.WriteLine(msg)
            End If
            wtrace(Err.GetException())
        Else
            If Debugger.IsAttached Then
                Try
                    If wcmd IsNot Nothing Then
                        CType(wcmd.Controls(0), RichTextBox).AppendText(msg + ControlChars.NewLine)
                    End If
                Catch ex As Exception

                End Try
                Debug.WriteLine(msg)
            Else
                Trace.WriteLine(msg)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the message, a row of asterisks as long as the message, the stack trace and the row
    ''' again; a null exception writes nothing.
    ''' </summary>
    Public Sub wtrace(ByVal ex As Exception)

        If IsNothing(ex) Then Exit Sub
        Dim s As String = ex.Message
        s += ControlChars.NewLine
        s += StrDup(ex.Message.Length, "*")
        s += ControlChars.NewLine
        s += ex.StackTrace
        s += ControlChars.NewLine
        s += StrDup(ex.Message.Length, "*")
        s += ControlChars.NewLine

        If Debugger.IsAttached Then
            Try
                If wcmd IsNot Nothing Then
                    CType(wcmd.Controls(0), RichTextBox).AppendText(s)
                End If
            Catch ex1 As Exception

            End Try
            Debug.WriteLine(s)
        Else
            Trace.WriteLine(s)
        End If
        ' Clearing Err keeps the string overload from reporting this exception again.
        Err.Clear()
    End Sub

    Public Sub wtrace(ByVal msg As String, ByVal c As Color)

        If Debugger.IsAttached Then
            Try
                If wcmd IsNot Nothing Then
                    CType(wcmd.Controls(0), RichTextBox).AppendText(msg + ControlChars.NewLine)

                    ' The box stores the line break as one character, hence the -1: with 10
                    ' characters there and msg abc, TextLength becomes 14 and the 3 characters
                    ' from position 10 are colored.
                    CType(wcmd.Controls(0), RichTextBox).Select(CType(wcmd.Controls(0), RichTextBox).TextLength - msg.Replace(ControlChars.NewLine, "").Length - 1, msg.Replace(ControlChars.NewLine, "").Length)
                    CType(wcmd.Controls(0), RichTextBox).SelectionColor = c
                    CType(wcmd.Controls(0), RichTextBox).ScrollToCaret()
                End If
            Catch ex As Exception

            End Try
            Debug.WriteLine(msg)
        Else
            Trace.WriteLine(msg)
        End If

    End Sub

    Function get_finfo(ByVal source As String) As List(Of String)
        Dim liste_finfos As List(Of String)
        Dim errorfinfotxt As String
        Dim p As New Process()
        p.StartInfo.FileName = get_ffprobe()
        p.StartInfo.Arguments = String.Format("-i {0}", quote(source))
        p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        p.StartInfo.CreateNoWindow = True
        p.StartInfo.UseShellExecute = False
        p.StartInfo.RedirectStandardOutput = False
        p.StartInfo.RedirectStandardError = True
        p.Start()
        ' Read to the end before waiting, so a full pipe cannot leave ffprobe blocked while this
        ' code waits for its exit.
        errorfinfotxt = p.StandardError.ReadToEnd()
        p.WaitForExit()
        p.Dispose()
        p = Nothing
        liste_finfos = New List(Of String)
        ' Trim removes the line feed left from each CR LF pair, so the ^Stream # test sees the
        ' line's real start.
        For Each s As String In errorfinfotxt.Split(ControlChars.Cr)
            If Regex.IsMatch(s.Trim(), "^Stream #") Then liste_finfos.Add(s.Trim())
        Next
        Return liste_finfos

    End Function
End Module

''' <summary>
''' Each instance runs one program once: New creates the thread and run starts it. The output
''' targets below are Shared, so every instance uses whatever the latest run assigned.
''' </summary>
Public Class ShellCommande
    Public Enum typeofout
        err
        standard
    End Enum
    Public Enum typeofexec
        x264
        ffmpeg
        ffmsindex
        dgindex
        mkvmerge
        projectx
        mp4box
        eac3to
        youtubedl
    End Enum
    Public filename As String
    Public cmd As String
    Public arguments As String
    Public source As String
    ''' <summary>
    ''' Untyped, so calls on it are late-bound; run handles a Label, ToolStripStatusLabel,
    ''' ToolStripProgressBar, ProgressBar or RichTextBox.
    ''' </summary>
    Public out_form
    Public trace_form
    Public info_form
    Public s_duree As Double
    Public messagestr As String
    Public outmode As typeofout
    Private accesslock As New Object
    Private Shared sortOutput As System.Text.StringBuilder = Nothing
    Private Shared numOutputLines As Integer = 0
    Private Shared outputBlock
    Private Shared traceblock
    Private Shared infoBlock
    Private t As Threading.Thread
    ''' <summary>
    ''' Seconds, zero until a Duration line is parsed; Double division by zero raises nothing, and
    ''' the Infinity or NaN ratio is not below 1, so a bar shows 100.
    ''' </summary>
    Private duree As Double
    Private fin As Date
    Private pourcent As Double
    Private endthread As Boolean = False
    Public tofexec As typeofexec

    ''' <summary>
    ''' Call on the window's thread: picks the targets by type, starts the worker and waits while
    ''' pumping messages.
    ''' </summary>
    Public Sub run()

        If TypeOf out_form Is Label Then outputBlock = out_form : outputBlock.Text = ""
        If TypeOf out_form Is ToolStripStatusLabel Then outputBlock = out_form : outputBlock.Text = ""
        If TypeOf info_form Is ToolStripStatusLabel Then infoBlock = info_form : infoBlock.Text = ""
        If TypeOf out_form Is ToolStripProgressBar Then outputBlock = out_form : outputBlock.value = 0 : outputBlock.maximum = 100
        If TypeOf out_form Is ProgressBar Then outputBlock = out_form : outputBlock.value = 0 : outputBlock.maximum = 100
        If TypeOf out_form Is RichTextBox Then outputBlock = out_form
        If trace_form IsNot Nothing Then
            If TypeOf trace_form Is RichTextBox Then traceblock = trace_form
            If TypeOf trace_form Is Label Then traceblock = trace_form
        End If
        keythreadexit = False
        t.Start()
        While t.ThreadState <> Threading.ThreadState.Stopped
            If keythreadexit Then
                SyncLock accesslock
                    endthread = True
                End SyncLock
            End If
            ' SortieProcessus waits inside Invoke until this thread runs SetText; without DoEvents
            ' neither side could go on.
            Application.DoEvents()
        End While

    End Sub

    ''' <summary>
    ''' Worker thread. Reading is asynchronous, so SortieProcessus runs once per line on another
    ''' thread.
    ''' </summary>
    Private Sub mythread()
        Dim p As New Process()
        p.StartInfo.FileName = filename
        p.StartInfo.Arguments = arguments
        p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        p.StartInfo.CreateNoWindow = True
        p.StartInfo.UseShellExecute = False
        Select Case outmode
            Case typeofout.err

                p.StartInfo.RedirectStandardOutput = False
                p.StartInfo.RedirectStandardError = True
                p.Start()

                p.PriorityClass = ProcessPriorityClass.Normal
                AddHandler p.ErrorDataReceived, AddressOf SortieProcessus
                p.BeginErrorReadLine()
                ' Without a timeout this also waits until the redirected output is fully
                ' delivered, so the handler is removed only after the last line.
                p.WaitForExit()
                RemoveHandler p.ErrorDataReceived, AddressOf SortieProcessus
            Case typeofout.standard
                p.StartInfo.RedirectStandardOutput = True
                p.StartInfo.RedirectStandardError = False
                p.Start()

                p.PriorityClass = ProcessPriorityClass.Normal
                AddHandler p.OutputDataReceived, AddressOf SortieProcessus
                p.BeginOutputReadLine()
                p.WaitForExit()
                RemoveHandler p.OutputDataReceived, AddressOf SortieProcessus

        End Select

        p.Dispose()
        p = Nothing
    End Sub


    ''' <summary>
    ''' Empty lines and the null that ends the stream are not shown but still reach the endthread
    ''' check. Invoke waits until SetText has finished on the window's thread. Any exception,
    ''' including one from Invoke, is swallowed.
    ''' </summary>
    Private Sub SortieProcessus(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)
        Try


            If Not String.IsNullOrEmpty(outLine.Data) Then
                If outLine.Data.Contains("frame=") Then wtrace(outLine.Data)
                ' A ToolStripItem has no Invoke, so its ToolStrip invokes for it.
                Dim cible = If(TypeOf outputBlock Is ToolStripItem, outputBlock.Owner, outputBlock)
                cible.Invoke(New SetTextHandler(AddressOf SetText), outLine.Data)

            End If
            SyncLock accesslock
                If endthread Then
                    ' Kills the process started here, whatever tofexec is. It runs only when an
                    ' output line arrives after the stop request.
                    CType(sendingProcess, Process).Kill()
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    Private Delegate Sub SetTextHandler(ByVal s As String)

    ''' <summary>
    ''' Colors the appended text with the same arithmetic as wtrace's color overload; for abc plus
    ''' CR LF, exactly the 3 letters are selected.
    ''' </summary>
    Public Sub colortextrichbox(ByVal t As String, ByVal c As Color)

        If Not traceblock Is Nothing Then
            CType(traceblock, System.Windows.Forms.RichTextBox).AppendText(t)
            CType(traceblock, System.Windows.Forms.RichTextBox).Select(CType(traceblock, System.Windows.Forms.RichTextBox).TextLength - t.Replace(ControlChars.NewLine, "").Length - 1, t.Replace(ControlChars.NewLine, "").Length)
            CType(traceblock, System.Windows.Forms.RichTextBox).SelectionColor = c
        End If


    End Sub
    ''' <summary>
    ''' Starts from messagestr, lets tofexec choose what to read from the line, then updates the
    ''' output control and the trace.
    ''' </summary>
    Private Sub SetText(ByVal s As String)


        Dim t As String = messagestr
        Application.DoEvents()
        Select Case tofexec
            Case typeofexec.ffmsindex
                ' Indexing, please wait... 42% leaves 42%; Val skips the space and stops at the
                ' percent sign, giving 0.42.
                If InStr(s.ToLower, "indexing") Then
                    t += " " + s.Replace("Indexing, please wait...", "")
                    pourcent = Val(s.Replace("Indexing, please wait...", "")) / 100
                End If
            Case typeofexec.x264
                If InStr(s.ToLower, "frames") <> 0 And InStr(s.ToLower, "fps") <> 0 And InStr(s.ToLower, "eta") <> 0 Then
                    ' [45.2%] 1200/2650 frames, 30.1 fps, eta 0:00:48 gives [45.2%]; pourcent is
                    ' not updated, so a bar keeps its value.
                    t += " " + "[" + Mid(s, InStr(s, "[") + 1, InStr(s, "]") - 1 - InStr(s, "[")) + "]"
                End If
            Case typeofexec.dgindex
                If IsNumeric(s.Trim()) Then
                    t += " " + String.Format("{0}%", s.Trim())
                    pourcent = Val(s.Trim()) / 100
                End If


            Case typeofexec.eac3to
                'Process: 53 %
                If Regex.IsMatch(s.ToLower(), "^process: ") Then
                    ' Process: 53 % leaves 53 %, which Val reads as 53, giving 0.53.
                    t += " " + s.ToLower.Replace("process: ", "")
                    Try
                        pourcent = Val(s.ToLower.Replace("process: ", "")) / 100
                    Catch ex As Exception
                        wtrace(ex.Message)
                    End Try

                End If
            Case typeofexec.projectx
                ' Any line with a nonzero leading number counts: 64 gives 64% and 0.64.
                If Val(s.Trim()) <> 0 Then
                    t += " " + String.Format("{0}%", Val(s.Trim()))
                    pourcent = Val(s.Trim()) / 100
                End If

            Case typeofexec.mkvmerge
                If Regex.IsMatch(s, "^Progress: ") Then
                    t += " " + s.Replace("Progress: ", "")
                    Try
                        pourcent = Val(s.Replace("Progress: ", "")) / 100
                    Catch ex As Exception
                        wtrace(ex.Message)
                    End Try

                End If
            Case typeofexec.mp4box
                'Document90 / 100(90 %)
                If Regex.IsMatch(s, "([0-9]{1,3})/([0-9]{1,3})") Then
                    Dim separateur As New Regex("([0-9]{1,3})/([0-9]{1,3})")
                    Dim morceaux() As String = separateur.Split(s)
                    pourcent = Val(morceaux(1)) / 100
                End If

            Case typeofexec.youtubedl
                wtrace(s)
                ' The text after Destination: replaces the message and fills the info label; an
                ' existing file at that path is deleted.
                If Regex.IsMatch(s, "Destination:") Then
                    Dim separateur As New Regex("Destination:")
                    Dim morceaux() As String = separateur.Split(s)
                    If morceaux.Count > 0 Then
                        t = morceaux(1)
                        infoBlock.text = morceaux(1)
                        Application.DoEvents()
                        Try
                            If File.Exists(morceaux(1)) Then File.Delete(morceaux(1))
                        Catch ex As Exception
                            wtrace(ex)
                        End Try

                    End If
                ElseIf Regex.IsMatch(s, "\[download\]") Then
                    ' [download] 45.3% of 10MiB splits into [download], 45, 3 and the rest, giving
                    ' 0.45.
                    Dim separateur As New Regex("([0-9]{1,3}).([0-9]{1,3})")
                    Dim morceaux() As String = separateur.Split(s)
                    Try
                        pourcent = Val(morceaux(1)) / 100
                    Catch ex As Exception
                        wtrace(ex)
                    End Try


                End If


            Case typeofexec.ffmpeg
                ' The message box is modal on the window's thread, so the line's sender waits in
                ' Invoke until it closes.
                If InStr(s.ToLower, "unknown error occurred") Then MsgBox("Erreur d'encodage") : wtrace("FFMPEG 'Unknown error occurred'")
                If InStr(s.ToLower, "video input from avisynth 2.5.8 is not supported") Then MsgBox("Erreur d'encodage") : wtrace("FFMPEG 'Video input from AviSynth 2.5.8 is not supported'")

                If InStr(s, "Duration:") Then

                    ' Takes the 10 characters after "Duration: ", for example "00:01:30.5", and
                    ' parses them as a time. duree then holds the total length in seconds, here
                    ' 90.5.
                    fin = CType(Mid(s, InStr(s, "Duration:") + 10, 10), Date)
                    duree = fin.Second + fin.Minute * 60 + fin.Hour * 60 * 60
                    duree += fin.Millisecond / 1000

                End If


                ' Splitting "frame= 100 fps=25 q=28.0 size= 512kB time=00:00:45.25 bitrate=..." on
                ' "word=" puts the time at index 5. With duree 90.5 this gives 0.5, shown as
                ' "[50.00%]". The text is capped at 100%, pourcent is not.
                If Regex.IsMatch(s, "^frame=") Then

                    Dim separateur As New Regex("[a-zA-Z]{1,8}=")
                    Dim morceaux() As String = separateur.Split(s)
                    Dim temps() As String = morceaux(5).Split(":"c)
                    Dim tempsactuel As Double = Val(temps(0)) * 60 * 60 + Val(temps(1)) * 60 + Val(temps(2))
                    Try
                        t += " " + "[" + IIf(tempsactuel / duree > 1, Format(1, "0.00%"), Format(tempsactuel / duree, "0.00%")).ToString() + "]"
                        pourcent = tempsactuel / duree
                    Catch ex As Exception

                    End Try

                End If

                ' ffmpeg prints size= lines for audio-only output such as these MP3s; size= 1024kB
                ' time=00:01:30.50 bitrate=... puts the time at index 2, giving 90.5 seconds.
                If Regex.IsMatch(s, "^size=") Then

                    Dim separateur As New Regex("[a-zA-Z]{1,8}=")
                    Dim morceaux() As String = separateur.Split(s)
                    Dim temps() As String = morceaux(2).Split(":"c)
                    Dim tempsactuel As Double = Val(temps(0)) * 60 * 60 + Val(temps(1)) * 60 + Val(temps(2))
                    Try
                        t += " " + "[" + IIf(tempsactuel / duree > 1, Format(1, "0.00%"), Format(tempsactuel / duree, "0.00%")).ToString() + "]"
                        pourcent = tempsactuel / duree
                    Catch ex As Exception

                    End Try


                End If

        End Select



        If TypeOf out_form Is Label Then outputBlock.Text = t
        If TypeOf out_form Is ToolStripStatusLabel Then outputBlock.Text = "****"
        ' Maximum was set to 100 in run, so pourcent is scaled from a fraction, capped at 1.
        If TypeOf out_form Is ToolStripProgressBar Then outputBlock.value = CInt(If(pourcent < 1, pourcent, 1) * 100)
        If TypeOf out_form Is ProgressBar Then outputBlock.value = CInt(If(pourcent < 1, pourcent, 1) * 100)
        If TypeOf out_form Is RichTextBox Then CType(outputBlock, RichTextBox).AppendText(t + ControlChars.NewLine)

        If Not traceblock Is Nothing Then
            If TypeOf trace_form Is RichTextBox Then
                Dim c As Color = Color.Black
                Select Case tofexec
                    Case typeofexec.ffmpeg
                        ' Tests are case-sensitive and the later one wins: a line with both error
                        ' and warning is yellow, and Error is not matched.
                        If InStr(s, "error") Then c = Color.Red
                        If InStr(s, "warning") Then c = Color.Yellow
                        If s.StartsWith("[libx264") Then c = Color.Blue

                    Case typeofexec.mkvmerge


                End Select
                colortextrichbox(s + ControlChars.NewLine, c)
                traceblock.scrolltocaret()
            End If
        End If
    End Sub

    Public Sub New()
        t = New Threading.Thread(AddressOf mythread)

    End Sub

    ''' <summary>
    ''' Runs on the finalizer thread; an exception from Abort or Join is caught and only its message
    ''' traced.
    ''' </summary>
    Protected Overrides Sub Finalize()

        Try
            t.Abort()
            t.Join()
        Catch ex As Exception
            wtrace(ex.Message)
        End Try

    End Sub

End Class
