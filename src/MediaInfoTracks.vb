''' <summary>
''' The tracks that mediainfotools builds from a file's MediaInfo report, with the fields that
''' every kind of track has.
''' </summary>
Public MustInherit Class MediaInfoTrack
    Public stream As Integer
    Public id As String
    Public StreamKind As String
    Public StreamKindID As Integer
    Public StreamKindPos As Integer
    ''' <summary>
    ''' Unlike the chapter list of MediaInfoTextTrack, this list is not created here, so it stays
    ''' Nothing until something assigns it.
    ''' </summary>
    Public StreamOrder As List(Of String)
End Class

Public Class MediaInfoVideoTrack
    Inherits MediaInfoTrack
    Public Codec As String
    Public format As String
    Public dar As Double
    Public par As Double
    Public framerate As Double
    Public width As Integer
    Public height As Integer
    Public framecount As Long
    Public duration As Double
    ''' <summary>
    ''' The base class has no info field, so each track kind that needs one declares its own, as the
    ''' audio and subtitle tracks also do.
    ''' </summary>
    Public info As String
End Class

Public Class MediaInfoAudioTrack
    Inherits MediaInfoTrack
    Public Format As String
    Public Format_Commercial As String
    Public Codec As String
    Public Title As String
    Public Delay As Integer
    Public AudioType As MediaInfoAudioType
    Public LanguageTwoLetter As String
    Public LanguageInfo As String
    Public Language As String
    Public bitrate As String
    Public bitrate_mode As String
    Public SamplingRate As String
    Public channels As String
    Public info As String
End Class

Public Class MediaInfoTextTrack
    Inherits MediaInfoTrack
    Public Inform As String
    ''' <summary>
    ''' Created with each text track, so chapters can be added at once without a null check; it
    ''' starts empty.
    ''' </summary>
    Public chapter As New List(Of MediaInfoTextChapterTrack)
End Class

''' <summary>
''' Does not inherit MediaInfoTrack, so it carries none of the shared stream fields and holds only
''' one chapter entry.
''' </summary>
Public Class MediaInfoTextChapterTrack
    Public seconds As Double
    Public text As String
    Public frame As Long

    ''' <summary>
    ''' Stores the three arguments as given, without checking that seconds and frame agree.
    ''' </summary>
    Public Sub New(ByVal seconds As Double, ByVal text As String, ByVal frame As Long)
        Me.seconds = seconds
        Me.text = text
        Me.frame = frame
    End Sub
End Class

Public Class MediaInfoSubtitleTrack
    Inherits MediaInfoTrack
    Public Codec As String
    Public Format As String
    Public LanguageTwoLetter As String
    Public LanguageInfo As String
    Public info As String
End Class
