''' <summary>
''' Wraps the MediaInfo library to read stream metadata from a media file, either as a single named
''' value, as the full text report, or as lists of typed track objects for video, audio, chapter
''' (menu) and subtitle streams. Every function creates its own MediaInfo instance, sets options
''' before Open, queries it and closes it at the end, so no state is shared between calls. Track
''' readers loop over the stream count of one kind and call Get_ by index and field name. Numeric
''' fields pass through Val, so text that does not parse, such as an empty string, becomes 0. Each
''' track gets a summary line that is written to wtrace.
''' </summary>
Public Module mediainfotools

    ''' <summary>
    ''' Returns the text of one named field from the first stream of the requested kind. The result
    ''' is an empty string when the file has no stream of that kind or when the lookup throws.
    ''' </summary>
    Public Function getmediainfofile(ByVal source As String, ByVal parametre As String, ByVal stream As StreamKind) As String
        '-[ M E D I A I N F O ]---------------------------------------------------------------------
        Dim MI As New MediaInfo
        MI.Option_("Info_Version", "0.7.0.0;MediaInfoDLL_Example_MSVB;0.7.0.0")

        getmediainfofile = ""
        MI.Open(source)

        ' Passing the all-ones stream number asks Count_Get for the number of streams of this kind
        ' rather than for one stream, so zero means the kind is absent.
        If MI.Count_Get(stream, UInteger.MaxValue) > 0 Then
            Try
                ' Only stream index 0 is read. The field is looked up by its name and its text
                ' form is returned.
                getmediainfofile = MI.Get_(stream, 0, parametre, InfoKind.Text, InfoKind.Name)
            Catch ex As Exception
                getmediainfofile = ""
            End Try
        End If
        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing

    End Function

    ''' <summary>
    ''' Writes the complete MediaInfo text report for the file to wtrace. The Boolean result is left
    ''' at False.
    ''' </summary>
    Public Function getallinfo(ByVal source As String) As Boolean
        getallinfo = False
        '-[ M E D I A I N F O ]---------------------------------------------------------------------
        Dim MI As New MediaInfo

        MI.Open(source)
        ' The Complete option must be set before Inform is called, because it selects the full
        ' report. The string returned by Option_ is kept as a prefix to the report.
        Dim s As String = MI.Option_("Complete", "1")
        s &= MI.Inform()
        wtrace(s)
        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing

    End Function

    ''' <summary>
    ''' Parses the MediaInfo text report into a Hashtable whose keys are "Section::Label" and whose
    ''' values are the trimmed text after the first colon. Labels found in the translation table are
    ''' replaced by their French form.
    ''' </summary>
    Public Function GetInfoMedia(ByVal source As String) As Hashtable

        ' Keys are lowercase because lookups lowercase the trimmed label. A label such as "Bit
        ' Rate" therefore still matches "bit rate".
        Dim InfoMediaKeyTrad As New Dictionary(Of String, String)
        InfoMediaKeyTrad.Add("complete name", "Nom complet")
        InfoMediaKeyTrad.Add("width", "Largeur")
        InfoMediaKeyTrad.Add("height", "Hauteur")
        InfoMediaKeyTrad.Add("duration", "Durée")
        InfoMediaKeyTrad.Add("file size", "Taille du fichier")
        InfoMediaKeyTrad.Add("bit rate", "Débit")
        InfoMediaKeyTrad.Add("bit rate mode", "Mode de débit")
        InfoMediaKeyTrad.Add("channel(s)", "Nombre de canaux")
        InfoMediaKeyTrad.Add("frame rate", "Images/seconde")
        InfoMediaKeyTrad.Add("color space", "Espace colorimétrique")
        InfoMediaKeyTrad.Add("delay relative to video", "Décalage audio")
        InfoMediaKeyTrad.Add("stream size", "Taille du flux")
        InfoMediaKeyTrad.Add("compression mode", "Mode de compression")
        InfoMediaKeyTrad.Add("sampling rate", "Fréquence")

        Dim MI As New MediaInfo

        MI.Open(source)

        ' An empty Complete value is set before Inform, so the report is the shorter default one
        ' rather than the full one used by getallinfo.
        Dim myInfoText As String = MI.Option_("Complete", "")
        myInfoText &= MI.Inform()
        wtrace(myInfoText)

        ' The NewLine string is converted to a single Char here, which is CR on Windows. Each
        ' piece can therefore still start with an LF, and that LF is stripped below.
        Dim myArr As String() = myInfoText.Split(Environment.NewLine)
        Dim arr As String()

        Dim myList As New Hashtable
        Dim curStream As String = ""
        Try
            For Each linetext As String In myArr
                ' Splits on the first colon only, so values that contain colons stay whole. For
                ' example, "Duration : 1 h 02 min" gives "Duration " and " 1 h 02 min".
                ' RemoveEmptyEntries makes a blank line give zero parts, and a section header such
                ' as "Audio #1" gives one part.
                arr = linetext.Replace(vbLf, "").Replace(vbCr, "").Split(":", 2, StringSplitOptions.RemoveEmptyEntries)
                If arr.Length > 1 Then
                    ' If the same prefixed and translated key was already added, the line is
                    ' ignored, so the first occurrence in a section wins. For example, a second
                    ' "Video::Largeur" is dropped.
                    If myList.ContainsKey(IIf(curStream.Length > 0, curStream & "::", "") & If(InfoMediaKeyTrad.ContainsKey(arr(0).TrimStart().TrimEnd().ToLower()), InfoMediaKeyTrad(arr(0).TrimStart().TrimEnd().ToLower()), arr(0).TrimStart().TrimEnd())) Then
                    Else
                        If InfoMediaKeyTrad.ContainsKey(arr(0).TrimStart().TrimEnd().ToLower()) Then
                            myList.Add(IIf(curStream.Length > 0, curStream & "::", "") & InfoMediaKeyTrad(arr(0).TrimStart().TrimEnd().ToLower()), arr(1).TrimStart().TrimEnd())
                        Else
                            ' Untranslated labels keep their original casing in the key, because
                            ' only the translation lookup uses the lowercased form.
                            myList.Add(IIf(curStream.Length > 0, curStream & "::", "") & arr(0).TrimStart().TrimEnd(), arr(1).TrimStart().TrimEnd())
                        End If
                    End If
                Else
                    Try
                        ' A line without a colon starts a new section: "Audio #1" makes later keys
                        ' begin with "Audio #1::". A blank line, which has zero parts, clears the
                        ' prefix, so the lines that follow get keys with no section.
                        If arr.Count Then
                            curStream = arr(0).TrimStart().TrimEnd()
                        Else
                            curStream = ""
                        End If
                    Catch ex As Exception
                        wtrace(ex.Message)
                    End Try
                End If
            Next
        Catch ex As Exception
            wtrace(ex.Message)
        End Try

        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing

        Return myList

    End Function

    ''' <summary>
    ''' Builds one MediaInfoVideoTrack per visual stream, with numeric fields parsed from MediaInfo
    ''' text. An empty list is returned when there are no visual streams.
    ''' </summary>
    Public Function GetVideoTracks(ByVal source As String) As List(Of MediaInfoVideoTrack)
        GetVideoTracks = Nothing
        '-[ M E D I A I N F O ]---------------------------------------------------------------------
        Dim MI As New MediaInfo
        MI.Option_("Info_Version", "0.7.0.0;MediaInfoDLL_Example_MSVB;0.7.0.0")
        '-[ I N F O ]---------------------------------------------------------------------
        MI.Open(source)

        If (GetVideoTracks Is Nothing) Then
            GetVideoTracks = New List(Of MediaInfoVideoTrack)
            ' Uses the same all-ones stream number to get the count of visual streams, and indexes
            ' 0 to count-1 follow from it.
            Dim nbvideo As Integer = MI.Count_Get(StreamKind.Visual, UInteger.MaxValue)
            If nbvideo > 0 Then
                For index As Integer = 0 To nbvideo - 1

                    Dim MyTrack As New MediaInfoVideoTrack
                    MyTrack.stream = index
                    ' Val reads the leading number and ignores any trailing text. An ID of "1"
                    ' becomes "1", and an empty ID becomes "0".
                    MyTrack.id = String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "ID", InfoKind.Text, InfoKind.Name)))

                    MyTrack.Codec = MI.Get_(StreamKind.Visual, index, "Codec/String", InfoKind.Text, InfoKind.Name)
                    MyTrack.format = MI.Get_(StreamKind.Visual, index, "Format/Info", InfoKind.Text, InfoKind.Name)
                    ' Val returns a Double, which is formatted and parsed back with the current
                    ' culture. For example, "1.778" becomes 1.778, and a missing value becomes 0.
                    MyTrack.dar = CDbl(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "DisplayAspectRatio", InfoKind.Text, InfoKind.Name))))
                    MyTrack.par = CDbl(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "PixelAspectRatio", InfoKind.Text, InfoKind.Name))))
                    MyTrack.framerate = CDbl(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "FrameRate", InfoKind.Text, InfoKind.Name))))
                    MyTrack.width = CInt(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "Width", InfoKind.Text, InfoKind.Name))))
                    MyTrack.height = CInt(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "Height", InfoKind.Text, InfoKind.Name))))
                    MyTrack.framecount = CLng(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "FrameCount", InfoKind.Text, InfoKind.Name))))
                    MyTrack.duration = CDbl(String.Format("{0}", Val(MI.Get_(StreamKind.Visual, index, "Duration", InfoKind.Text, InfoKind.Name))))

                    MyTrack.StreamKind = MI.Get_(StreamKind.Visual, index, "StreamKind", InfoKind.Text, InfoKind.Name)
                    MyTrack.StreamKindID = CInt(Val(MI.Get_(StreamKind.Visual, index, "StreamKindID", InfoKind.Text, InfoKind.Name)))
                    MyTrack.StreamKindPos = CInt(Val(MI.Get_(StreamKind.Visual, index, "StreamKindPos", InfoKind.Text, InfoKind.Name)))
                    MyTrack.StreamOrder = New List(Of String)
                    ' StreamOrder text such as "0-1" becomes the list {"0","1"}. An empty value
                    ' becomes a list holding one empty string.
                    MyTrack.StreamOrder.AddRange(MI.Get_(StreamKind.Visual, index, "StreamOrder", InfoKind.Text, InfoKind.Name).Split("-"))


                    ' Combines the ID, codec, format, aspect ratio, frame rate and duration into
                    ' one space-separated summary. Empty fields leave consecutive spaces.
                    MyTrack.info = String.Format("{0} {1} {2} {3} {4} {5}", MI.Get_(StreamKind.Visual, index, "ID/String", InfoKind.Text, InfoKind.Name), MyTrack.Codec, MyTrack.format, MI.Get_(StreamKind.Visual, index, "DisplayAspectRatio/String", InfoKind.Text, InfoKind.Name), MI.Get_(StreamKind.Visual, index, "FrameRate/String", InfoKind.Text, InfoKind.Name), MI.Get_(StreamKind.Visual, index, "Duration/String", InfoKind.Text, InfoKind.Name))
                    wtrace(source & " Stream#" & index.ToString() & " " & MyTrack.info)
                    GetVideoTracks.Add(MyTrack)
                Next

            End If

        End If


        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing

    End Function


    ''' <summary>
    ''' Builds one MediaInfoAudioTrack per audio stream, including a summed delay, an AudioType
    ''' mapped from the codec name, and a StreamOrder fallback read from get_finfo lines.
    ''' </summary>
    Function GetAudioTracks(ByVal source As String) As List(Of MediaInfoAudioTrack)
        GetAudioTracks = Nothing
        '-[ M E D I A I N F O ]---------------------------------------------------------------------
        Dim MI As New MediaInfo
        MI.Option_("Info_Version", "0.7.0.0;MediaInfoDLL_Example_MSVB;0.7.0.0")
        '-[ I N F O ]---------------------------------------------------------------------
        MI.Open(source)

        If (GetAudioTracks Is Nothing) Then
            GetAudioTracks = New List(Of MediaInfoAudioTrack)
            Dim nbaudio As Integer = MI.Count_Get(StreamKind.Audio, UInteger.MaxValue)
            If nbaudio > 0 Then
                For index As Integer = 0 To nbaudio - 1
                    Dim MyTrack As New MediaInfoAudioTrack
                    MyTrack.stream = index
                    MyTrack.id = String.Format("{0}", Val(MI.Get_(StreamKind.Audio, index, "ID", InfoKind.Text, InfoKind.Name)))
                    MyTrack.Format = MI.Get_(StreamKind.Audio, index, "Format", InfoKind.Text, InfoKind.Name)
                    MyTrack.Format_Commercial = MI.Get_(StreamKind.Audio, index, "Format_Commercial", InfoKind.Text, InfoKind.Name)
                    MyTrack.Codec = MI.Get_(StreamKind.Audio, index, "Codec/String", InfoKind.Text, InfoKind.Name)
                    MyTrack.Title = MI.Get_(StreamKind.Audio, index, "Title", InfoKind.Text, InfoKind.Name)

                    ' Delay and Video_Delay are added together when each is numeric. For example,
                    ' "40" and "-24" give 16. A non-numeric value adds nothing.
                    Dim delay As String = MI.Get_(StreamKind.Audio, index, "Delay", InfoKind.Text, InfoKind.Name)
                    If IsNumeric(delay) Then
                        MyTrack.Delay = CInt(delay)
                    End If
                    delay = MI.Get_(StreamKind.Audio, index, "Video_Delay", InfoKind.Text, InfoKind.Name)
                    If IsNumeric(delay) Then
                        MyTrack.Delay += CInt(delay)
                    End If

                    ' The match is exact and case-sensitive on the codec string. Any name not
                    ' listed becomes Unknown.
                    Select Case MyTrack.Codec
                        Case "MPEG-1 Audio layer 3" 'MP3
                            ' For MP3, only "VBR" and "CBR" set a type. Any other bit-rate mode
                            ' leaves AudioType as it was.
                            Select Case MI.Get_(StreamKind.Audio, index, "BitRate_Mode", InfoKind.Text, InfoKind.Name)
                                Case "VBR"
                                    MyTrack.AudioType = MediaInfoAudioType.MP3VBR
                                Case "CBR"
                                    MyTrack.AudioType = MediaInfoAudioType.MP3CBR
                            End Select
                        Case "AC-3", "AC3"
                            MyTrack.AudioType = MediaInfoAudioType.AC3
                        Case "PCM"
                            MyTrack.AudioType = MediaInfoAudioType.WAV
                        Case "DTS"
                            MyTrack.AudioType = MediaInfoAudioType.DTS
                        Case "AAC LC-SBR", "AAC LC-SBR-PS"
                            MyTrack.AudioType = MediaInfoAudioType.AACHE
                        Case "AAC LC"
                            MyTrack.AudioType = MediaInfoAudioType.AACLC
                        Case "MPEG-1 Audio layer 2"
                            MyTrack.AudioType = MediaInfoAudioType.MP2
                        Case "AC3+"
                            MyTrack.AudioType = MediaInfoAudioType.EAC3
                        Case Else
                            MyTrack.AudioType = MediaInfoAudioType.Unknown
                    End Select

                    MyTrack.LanguageTwoLetter = MI.Get_(StreamKind.Audio, index, "Language", InfoKind.Text, InfoKind.Name)
                    MyTrack.LanguageInfo = MI.Get_(StreamKind.Audio, index, "Language_More", InfoKind.Text, InfoKind.Name)
                    MyTrack.Language = MI.Get_(StreamKind.Audio, index, "Language/String", InfoKind.Text, InfoKind.Name)
                    MyTrack.bitrate = MI.Get_(StreamKind.Audio, index, "BitRate", InfoKind.Text, InfoKind.Name)
                    MyTrack.bitrate_mode = MI.Get_(StreamKind.Audio, index, "BitRate_Mode", InfoKind.Text, InfoKind.Name)

                    MyTrack.SamplingRate = MI.Get_(StreamKind.Audio, index, "SamplingRate", InfoKind.Text, InfoKind.Name)
                    MyTrack.channels = MI.Get_(StreamKind.Audio, index, "Channel(s)", InfoKind.Text, InfoKind.Name)

                    MyTrack.StreamKind = MI.Get_(StreamKind.Audio, index, "StreamKind", InfoKind.Text, InfoKind.Name)
                    MyTrack.StreamKindID = CInt(Val(MI.Get_(StreamKind.Audio, index, "StreamKindID", InfoKind.Text, InfoKind.Name)))
                    MyTrack.StreamKindPos = CInt(Val(MI.Get_(StreamKind.Audio, index, "StreamKindPos", InfoKind.Text, InfoKind.Name)))
                    MyTrack.StreamOrder = New List(Of String)
                    MyTrack.StreamOrder.AddRange(MI.Get_(StreamKind.Audio, index, "StreamOrder", InfoKind.Text, InfoKind.Name).Split("-"))

                    ' The fallback runs only when StreamOrder came back empty, that is, as a
                    ' single blank entry.
                    If MyTrack.StreamOrder.Count = 1 Then
                        If MyTrack.StreamOrder(0).Trim = "" Then
                            For Each line As String In get_finfo(source)
                                ' The pattern includes the track id converted to lowercase hex.
                                ' For example, id "2" requires the line to start with "Stream
                                ' #x:y[0x12". The match is tested on the trimmed line.
                                If System.Text.RegularExpressions.Regex.IsMatch(line.Trim, "^Stream #([0-9]{1,3}):([0-9]{1,3})\[0x1" & Hex(MyTrack.id).Trim.ToLower) Then
                                    Dim MyRegex As New System.Text.RegularExpressions.Regex("^Stream #([0-9]{1,3}):([0-9]{1,3})")

                                    ' Regex.Split keeps captured groups, so "Stream #0:1[0x12]…"
                                    ' splits into the text before the match, "0", "1" and the
                                    ' rest. arr(2) is therefore the second number. If several
                                    ' lines match, the last one wins.
                                    Dim arr As String() = MyRegex.Split(line)
                                    wtrace(arr(0))
                                    MyTrack.StreamOrder(0) = arr(2)
                                End If
                            Next
                        End If

                    End If

                    ' The language is wrapped in parentheses only when it is not empty, and the
                    ' channel count is always in parentheses at the end.
                    MyTrack.info = String.Format("{0} {1} {2} {3} {4} {5} ({6})", MI.Get_(StreamKind.Audio, index, "ID/String", InfoKind.Text, InfoKind.Name), IIf(MyTrack.Language = "", "", String.Format("({0})", MyTrack.Language)), MyTrack.Format_Commercial, MI.Get_(StreamKind.Audio, index, "BitRate/String", InfoKind.Text, InfoKind.Name), MI.Get_(StreamKind.Audio, index, "BitRate_Mode", InfoKind.Text, InfoKind.Name), MI.Get_(StreamKind.Audio, index, "SamplingRate/String", InfoKind.Text, InfoKind.Name), MI.Get_(StreamKind.Audio, index, "Channel(s)/String", InfoKind.Text, InfoKind.Name))
                    wtrace(source & " Stream#" & index.ToString() & " " & MyTrack.info)

                    GetAudioTracks.Add(MyTrack)
                Next

            End If

        End If


        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing
    End Function

    ''' <summary>
    ''' Builds one MediaInfoTextTrack per menu stream and turns each line of the menu's Inform text
    ''' into a chapter with a time in seconds, a label and a frame number.
    ''' </summary>
    Function GetTextTracks(ByVal source As String) As List(Of MediaInfoTextTrack)
        GetTextTracks = Nothing
        '-[ M E D I A I N F O ]---------------------------------------------------------------------
        Dim MI As New MediaInfo
        MI.Option_("Info_Version", "0.7.0.0;MediaInfoDLL_Example_MSVB;0.7.0.0")
        '-[ I N F O ]---------------------------------------------------------------------
        MI.Open(source)

        If (GetTextTracks Is Nothing) Then
            GetTextTracks = New List(Of MediaInfoTextTrack)

            ' The frame rate always comes from visual stream 0. It is used for every menu to turn
            ' chapter times into frame numbers.
            Dim fps As String = String.Format("{0}", Val(MI.Get_(StreamKind.Visual, 0, "FrameRate", InfoKind.Text, InfoKind.Name)))
            Dim nbmenu As Integer = MI.Count_Get(StreamKind.Menu, UInteger.MaxValue)
            If nbmenu > 0 Then
                For index As Integer = 0 To nbmenu - 1
                    Dim TextTrack As New MediaInfoTextTrack
                    TextTrack.stream = index
                    TextTrack.id = String.Format("{0}", Val(MI.Get_(StreamKind.Menu, index, "ID", InfoKind.Text, InfoKind.Name)))

                    TextTrack.StreamKind = MI.Get_(StreamKind.Menu, index, "StreamKind", InfoKind.Text, InfoKind.Name)
                    TextTrack.StreamKindID = CInt(Val(MI.Get_(StreamKind.Menu, index, "StreamKindID", InfoKind.Text, InfoKind.Name)))
                    TextTrack.StreamKindPos = CInt(Val(MI.Get_(StreamKind.Menu, index, "StreamKindPos", InfoKind.Text, InfoKind.Name)))
                    TextTrack.StreamOrder = New List(Of String)
                    TextTrack.StreamOrder.AddRange(MI.Get_(StreamKind.Menu, index, "StreamOrder", InfoKind.Text, InfoKind.Name).Split("-"))

                    TextTrack.Inform = MI.Get_(StreamKind.Menu, index, "Inform", InfoKind.Text, InfoKind.Name)

                    ' The Inform text is split on CR only. Any LF left at the start of a line does
                    ' not affect Val, which skips whitespace.
                    Dim arr As String() = TextTrack.Inform.Split(vbCr)
                    Dim timearr As String()

                    Dim sec As Double = 0
                    Dim seq As Long = 0
                    For Each line As String In arr
                        timearr = line.Split(":")
                        Try
                            ' A line such as "00:05:30.120 : en:Chapter 2" splits on every colon
                            ' into "00", "05", "30.120 ", " en" and "Chapter 2", which gives
                            ' 0*3600 + 5*60 + 30.12 = 330.12 seconds.
                            sec = Val(timearr(0).Trim) * 60 * 60 + Val(timearr(1).Trim) * 60 + Val(timearr(2).Trim)
                            ' Dividing by the frame duration is the same as multiplying by fps. At
                            ' 25 fps, 330.12 s gives Ceiling(8253) = 8253. With no video stream
                            ' fps is 0, the divisor is infinite, and seq becomes 0.
                            seq = Math.Ceiling(sec / (1 / Val(fps)))
                            ' The fifth part is used as the label. A line that splits into fewer
                            ' than five parts throws here or above, is logged, and adds no
                            ' chapter.
                            TextTrack.chapter.Add(New MediaInfoTextChapterTrack(sec, timearr(4).Trim, seq))
                        Catch ex As Exception
                            wtrace("GetTextTracks :: " & ex.Message)
                        End Try
                    Next

                    GetTextTracks.Add(TextTrack)
                Next

            End If

        End If

        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing
    End Function

    ''' <summary>
    ''' Builds one MediaInfoSubtitleTrack per text stream, with codec, format, language and stream
    ''' position fields, and logs a summary for each.
    ''' </summary>
    Function GetSubtitleTracks(ByVal source As String) As List(Of MediaInfoSubtitleTrack)
        GetSubtitleTracks = Nothing
        '-[ M E D I A I N F O ]---------------------------------------------------------------------
        Dim MI As New MediaInfo
        MI.Option_("Info_Version", "0.7.0.0;MediaInfoDLL_Example_MSVB;0.7.0.0")
        '-[ I N F O ]---------------------------------------------------------------------
        MI.Open(source)

        If (GetSubtitleTracks Is Nothing) Then
            GetSubtitleTracks = New List(Of MediaInfoSubtitleTrack)
            Dim nbSubtitle As Integer = MI.Count_Get(StreamKind.Text, UInteger.MaxValue)
            If nbSubtitle > 0 Then
                For index As Integer = 0 To nbSubtitle - 1
                    Dim MyTrack As New MediaInfoSubtitleTrack
                    MyTrack.stream = index
                    MyTrack.id = String.Format("{0}", Val(MI.Get_(StreamKind.Text, index, "ID", InfoKind.Text, InfoKind.Name)))
                    MyTrack.Codec = MI.Get_(StreamKind.Text, index, "Codec/String", InfoKind.Text, InfoKind.Name)
                    MyTrack.Format = MI.Get_(StreamKind.Text, index, "Format/Info", InfoKind.Text, InfoKind.Name)
                    MyTrack.LanguageTwoLetter = MI.Get_(StreamKind.Text, index, "Language", InfoKind.Text, InfoKind.Name)
                    MyTrack.LanguageInfo = MI.Get_(StreamKind.Text, index, "Language_More", InfoKind.Text, InfoKind.Name)
                    MyTrack.StreamKind = MI.Get_(StreamKind.Text, index, "StreamKind", InfoKind.Text, InfoKind.Name)
                    MyTrack.StreamKindID = CInt(Val(MI.Get_(StreamKind.Text, index, "StreamKindID", InfoKind.Text, InfoKind.Name)))
                    MyTrack.StreamKindPos = CInt(Val(MI.Get_(StreamKind.Text, index, "StreamKindPos", InfoKind.Text, InfoKind.Name)))
                    MyTrack.StreamOrder = New List(Of String)
                    MyTrack.StreamOrder.AddRange(MI.Get_(StreamKind.Text, index, "StreamOrder", InfoKind.Text, InfoKind.Name).Split("-"))

                    ' The language is appended in parentheses only when it is not blank after
                    ' trimming. Otherwise the summary has just the ID, codec and format.
                    If MyTrack.LanguageTwoLetter.Trim <> "" Then
                        MyTrack.info = String.Format("{0} {1} {2} ({3})", MI.Get_(StreamKind.Text, index, "ID/String", InfoKind.Text, InfoKind.Name), MyTrack.Codec, MyTrack.Format, MyTrack.LanguageTwoLetter)
                    Else
                        MyTrack.info = String.Format("{0} {1} {2}", MI.Get_(StreamKind.Text, index, "ID/String", InfoKind.Text, InfoKind.Name), MyTrack.Codec, MyTrack.Format)
                    End If
                    wtrace(source & " Stream#" & index.ToString() & " " & MyTrack.info)

                    GetSubtitleTracks.Add(MyTrack)
                Next

            End If

        End If


        '-[ M E D I A    I N F O ]---------------------------------------------------------------------
        MI.Close()
        MI = Nothing
    End Function

End Module
