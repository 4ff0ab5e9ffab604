''' <summary>
''' Runs each mediainfotools reader against a.mkv, b.mp4 and c.ts from the shared fixture, and
''' checks the values they return. One test covers getmediainfofile. Others cover the traced full
''' report, the French-labelled table and the typed track lists. The last checks what a missing
''' stream kind or a missing file gives. Every test builds its path through media.Media, so they all
''' read the same files, made once when the collection starts.
''' </summary>
<Collection("ConvMedia2Audio")>
Public Class MediaInfoToolsTests
    Private ReadOnly media As MediaFixture

    Public Sub New(ByVal media As MediaFixture)
        Me.media = media
    End Sub

    <Fact>
    Public Sub GetmediainfofileReadsTheFirstStreamOfAKind()
        ' a.mkv holds an AC-3 track followed by an MP2 track, so this passes only if the first
        ' audio stream is the one read.
        Assert.Equal("AC-3", getmediainfofile(media.Media("a.mkv"), "Format", StreamKind.Audio))
    End Sub

    <Fact>
    Public Sub GetallinfoTracesTheFullReport()
        ' getallinfo is expected to return False; its report is caught from Trace rather than
        ' returned.
        Dim texte As String = MediaFixture.Traced(Sub() Assert.False(getallinfo(media.Media("a.mkv"))))
        ' The report must name the file path and the Matroska codec ID of the second audio track.
        Assert.Contains(media.Media("a.mkv"), texte)
        Assert.Contains("A_MPEG/L2", texte)
    End Sub

    <Fact>
    Public Sub GetInfoMediaGivesFrenchLabels()
        Dim table As Hashtable = GetInfoMedia(media.Media("a.mkv"))
        ' Keys join a section and a French label with "::". General has no number, while audio
        ' sections are numbered from #1.
        Assert.Equal(media.Media("a.mkv"), table("General::Nom complet"))
        Assert.Equal("96.0 kb/s", table("Audio #1::Débit"))
        Assert.Equal("MPEG Audio", table("Audio #2::Format"))
    End Sub

    <Fact>
    Public Sub GetVideoTracksListsTheVideoTracks()
        Dim video As MediaInfoVideoTrack = Assert.Single(GetVideoTracks(media.Media("a.mkv")))
        ' For 320x240 the ratio is expected as 1.333. A 4-second source at 25 fps gives 100
        ' frames.
        Assert.Equal({320, 240, 100L, 25.0, 1.333}, {video.width, video.height, video.framecount, video.framerate, video.dar})
    End Sub

    <Fact>
    Public Sub GetAudioTracksListsTheAudioTracks()
        Dim pistes As List(Of MediaInfoAudioTrack) = GetAudioTracks(media.Media("a.mkv"))
        Assert.Equal({"AC3", "MP2"}, pistes.Select(Function(piste) piste.AudioType.ToString()))
        Assert.Equal({"fr", "en"}, pistes.Select(Function(piste) piste.LanguageTwoLetter))
        Assert.Equal({"1", "2"}, pistes.Select(Function(piste) String.Join("-", piste.StreamOrder)))
    End Sub

    <Fact>
    Public Sub GetAudioTracksTypeAndDelayRules()
        Dim mp3 As MediaInfoAudioTrack = Assert.Single(GetAudioTracks(media.Media("c.ts")))
        Assert.Equal(MediaInfoAudioType.MP3CBR, mp3.AudioType)
        Assert.Equal(1400, mp3.Delay)
        Assert.Equal(MediaInfoAudioType.AACLC, Assert.Single(GetAudioTracks(media.Media("b.mp4"))).AudioType)
    End Sub

    <Fact>
    Public Sub GetTextTracksListsTheChapters()
        Dim menu As MediaInfoTextTrack = Assert.Single(GetTextTracks(media.Media("a.mkv")))
        ' Each chapter is formatted as seconds, name and frame. Suite at 2.5 s maps to frame 63.
        Assert.Equal({"0 Debut 0", "2.5 Suite 63"}, menu.chapter.Select(Function(c) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", c.seconds, c.text, c.frame)))
    End Sub

    <Fact>
    Public Sub GetSubtitleTracksListsTheSubtitleTracks()
        Dim sousTitre As MediaInfoSubtitleTrack = Assert.Single(GetSubtitleTracks(media.Media("a.mkv")))
        Assert.Equal({"UTF-8", "fr"}, {sousTitre.Codec, sousTitre.LanguageTwoLetter})
    End Sub

    <Fact>
    Public Sub AFileWithoutAStreamOfTheKindGivesNothing()
        Dim audio As String = media.Media("b.mp4")
        ' A missing stream kind gives an empty string, not Nothing, and the list readers give
        ' empty lists.
        Assert.Equal("", getmediainfofile(audio, "Format", StreamKind.Visual))
        Assert.Empty(GetVideoTracks(audio))
        Assert.Empty(GetTextTracks(audio))
        Assert.Empty(GetSubtitleTracks(audio))
        ' A file that does not exist also yields an empty list instead of an exception.
        Assert.Empty(GetAudioTracks(media.Media("absent.mkv")))
    End Sub
End Class
