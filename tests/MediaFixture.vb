''' <summary>
''' Shared by every test class, which also keeps them from running side by side: the program looks
''' for its Plugin folder beside the executable, which is the test host here, so the built Plugin
''' folder is linked there for the run; and the media, made with Debian's ffmpeg and mkvmerge.
''' </summary>
<CollectionDefinition("ConvMedia2Audio")>
Public Class MediaCollection
    Implements ICollectionFixture(Of MediaFixture)
End Class

Public Class MediaFixture
    Implements IDisposable
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly PluginLink As String = Path.Combine(Application.StartupPath, "Plugin")

    Public Sub New()
        Run("ln", String.Format("-sfn {0} {1}", quote(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugin")), quote(PluginLink)))
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Media("sub.srt"), "1" & vbLf & "00:00:00,500 --> 00:00:02,000" & vbLf & "Bonjour" & vbLf)
        File.WriteAllText(Media("chapters.txt"), "CHAPTER01=00:00:00.000" & vbLf & "CHAPTER01NAME=Debut" & vbLf & "CHAPTER02=00:00:02.500" & vbLf & "CHAPTER02NAME=Suite" & vbLf)
        Run("ffmpeg", "-v error -f lavfi -i testsrc=duration=4:size=320x240:rate=25 -f lavfi -i sine=frequency=440:duration=4 -f lavfi -i sine=frequency=880:duration=4 -map 0 -map 1 -map 2 -c:v mpeg4 -c:a:0 ac3 -c:a:1 mp2 -metadata:s:a:0 language=fre -metadata:s:a:1 language=eng " & quote(Media("base.mkv")))
        Run("mkvmerge", String.Format("-q -o {0} --chapter-language fre --chapters {1} {2} --language 0:fre {3}", quote(Media("a.mkv")), quote(Media("chapters.txt")), quote(Media("base.mkv")), quote(Media("sub.srt"))))
        Run("ffmpeg", "-v error -f lavfi -i sine=duration=2 -c:a aac " & quote(Media("b.mp4")))
        Run("ffmpeg", "-v error -f lavfi -i sine=duration=2 -c:a libmp3lame " & quote(Media("c.ts")))
    End Sub

    Public Function Media(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Shared Sub Run(ByVal program As String, ByVal arguments As String)
        Using p As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' What the action writes to Trace, where wtrace writes when no debugger is attached.
    ''' </summary>
    Public Shared Function Traced(ByVal action As Action) As String
        Dim sortie As New StringWriter
        Dim ecouteur As New TextWriterTraceListener(sortie)
        Trace.Listeners.Add(ecouteur)
        Try
            action()
        Finally
            Trace.Listeners.Remove(ecouteur)
        End Try
        ecouteur.Flush()
        Return sortie.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("rm", "-rf " & quote(PluginLink) & " " & quote(Folder))
    End Sub
End Class
