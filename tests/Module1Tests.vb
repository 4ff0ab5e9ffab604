''' <summary>
''' Tests the command-line converter and the module's helper functions, all in the shared
''' collection. The converter is run as a separate mono process. The helpers are called directly:
''' the recursive file search, the Plugin folder and tool paths, and the file-name helpers. The
''' module tests also cover the next and previous multiples, wtrace and get_finfo. The search tests
''' make their own subfolders inside the fixture's temporary folder, so they leave the generated
''' media untouched.
''' </summary>
<Collection("ConvMedia2Audio")>
Public Class Module1Tests
    Private ReadOnly media As MediaFixture

    Public Sub New(ByVal media As MediaFixture)
        Me.media = media
    End Sub

    <Fact>
    Public Sub ConvertsEveryAudioTrackOfEachFileToMp3()
        Dim programme As String = quote(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConvMedia2Audio.exe"))
        ' Both files are passed on one command line, and the run may take up to 120000 ms.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", String.Join(" ", programme, quote(media.Media("a.mkv")), quote(media.Media("b.mp4")))) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(120000))
        End Using
        ' One MP3 per audio track is expected beside its source, named with the stem and a
        ' zero-based track index. Two tracks in a.mkv give a_0 and a_1, and one in b.mp4 gives
        ' b_0.
        For Each mp3 As String In {"a_0.mp3", "a_1.mp3", "b_0.mp3"}
            Assert.Contains(get_finfo(media.Media(mp3)), Function(ligne) ligne.Contains("Audio: mp3"))
        Next
    End Sub

    <Fact>
    Public Sub FindRecursiveFileFindsAFileInASubfolder()
        Dim dossier As String = media.Media("recherche")
        Directory.CreateDirectory(Path.Combine(dossier, "a", "b"))
        File.WriteAllText(Path.Combine(dossier, "a", "b", "Cible.TXT"), "")
        ' The name is matched without regard to case, and the path is returned with the file's own
        ' casing.
        Assert.Equal(Path.Combine(dossier, "a", "b", "Cible.TXT"), find_recursive_file(dossier, "cible.txt"))
    End Sub

    <Fact>
    Public Sub FindRecursiveFileRules()
        Dim dossier As String = media.Media("regles")
        Directory.CreateDirectory(Path.Combine(dossier, "a"))
        File.WriteAllText(Path.Combine(dossier, "a", "cible.txt"), "")
        File.WriteAllText(Path.Combine(dossier, "CIBLE.txt"), "")
        ' Files before subfolders, a result already found wins, no match and no folder give "".
        Assert.Equal(Path.Combine(dossier, "CIBLE.txt"), find_recursive_file(dossier, "cible.txt"))
        ' A non-empty third argument counts as an earlier result and comes back unchanged, without
        ' any search.
        Assert.Equal("trouvé", find_recursive_file(dossier, "cible.txt", "trouvé"))
        Assert.Equal("", find_recursive_file(dossier, "absent.txt"))
        Assert.Equal("", find_recursive_file(media.Media("absent"), "cible.txt"))
    End Sub

    <Fact>
    Public Sub FindsThePluginFolderAndItsTools()
        ' The expected paths use backslashes even under mono. True adds a trailing separator.
        Assert.Equal(Application.StartupPath & "\Plugin", get_plugin_dir())
        Assert.Equal(Application.StartupPath & "\Plugin\", get_plugin_dir(True))
        Dim outils As String() = {get_ffmpeg(), get_ffprobe(), get_ffplay(), get_youtubedl()}
        Assert.Equal({"ffmpeg.exe", "ffprobe.exe", "ffplay.exe", "youtube-dl.exe"}, outils.Select(Function(outil) Path.GetFileName(outil)))
        ' The tools must exist inside the Plugin folder that the fixture links beside the test
        ' host.
        Assert.All(outils, Sub(outil) Assert.True(File.Exists(outil)))
    End Sub

    <Fact>
    Public Sub FileNameHelpers()
        Dim fichier As String = media.Media("b.mp4")
        Assert.Equal("""a b.mp3""", quote("a b.mp3"))
        Assert.Equal(".mp4", getextension(fichier))
        ' The folder stays and only the extension is dropped, joined with a backslash.
        Assert.Equal(media.Folder & "\b", getfilewithoutex(fichier))
        Assert.Equal("a.b", sans_extension("a.b.mp3"))
        Assert.Equal("b.mp3", sans_chemin("C:\a\b.mp3"))
        ' Both the slash and the NUL character are removed.
        Assert.Equal("ab.mp3", invalidname("a/b" & ChrW(0) & ".mp3"))
    End Sub

    <Fact>
    Public Sub FileNameHelperRules()
        ' A string that is already quoted is not wrapped again.
        Assert.Equal("""a b.mp3""", quote("""a b.mp3"""))
        ' A file that does not exist gives back its name unchanged.
        Assert.Equal("absent.mp4", getfilewithoutex("absent.mp4"))
        Assert.Equal("sans point", sans_extension("sans point"))
        Assert.Equal("b.mp3", sans_chemin("b.mp3"))
    End Sub

    <Fact>
    Public Sub NextAndPreviousMultiples()
        ' 10 rounds up to 16 and down to 8 for a step of 8.
        Assert.Equal(16, GetNextMod(10, 8))
        Assert.Equal(8, GetPreviousMod(10, 8))
    End Sub

    <Fact>
    Public Sub MultiplesAreStrictlyAboveOrBelowAndAZeroStepThrows()
        ' An exact multiple still moves a whole step: 16 gives 24 going up and 8 going down.
        Assert.Equal(24, GetNextMod(16, 8))
        Assert.Equal(8, GetPreviousMod(16, 8))
        Assert.Throws(Of DivideByZeroException)(Function() GetNextMod(1, 0))
    End Sub

    <Fact>
    Public Sub WtraceWritesMessagesExceptionsAndColouredMessagesToTrace()
        Dim erreur As New InvalidOperationException("panne")
        Assert.Equal("message" & Environment.NewLine, MediaFixture.Traced(Sub() wtrace("message")))
        Assert.Equal("rouge" & Environment.NewLine, MediaFixture.Traced(Sub() wtrace("rouge", Color.Red)))
        ' An exception is written as its message, then two lines of asterisks with an empty line
        ' between them.
        Assert.Equal("panne" & vbCrLf & "*****" & vbCrLf & vbCrLf & "*****" & vbCrLf & Environment.NewLine, MediaFixture.Traced(Sub() wtrace(erreur)))
    End Sub

    <Fact>
    Public Sub WtraceLogsAndClearsAPendingErrAfterTheMessage()
        Try
            Throw New InvalidOperationException("panne")
        Catch ex As Exception
            Dim texte As String = MediaFixture.Traced(Sub() wtrace("message"))
            Assert.StartsWith("message" & Environment.NewLine & "panne" & vbCrLf & "*****" & vbCrLf, texte)
            ' The pending Err is written after the message and then cleared.
            Assert.Null(Err.GetException())
        End Try
    End Sub

    <Fact>
    Public Sub GetFinfoListsTheStreamLines()
        Dim lignes As List(Of String) = get_finfo(media.Media("a.mkv"))
        ' The four stream lines are the video, AC-3, MP2 and subtitle streams, in file order.
        Assert.Equal(4, lignes.Count)
        Assert.Contains("Audio: ac3", lignes(1))
        Assert.Contains("Subtitle: subrip", lignes(3))
    End Sub
End Class
