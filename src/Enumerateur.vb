' Declares the enumerations for info kinds, audio types, subtitle sources and info options;
' InfoKind repeats MediaInfoInfoKind's members as UInteger values and adds Max, equal to 8, the
' count before it.
Option Explicit On
Option Strict On
Public Enum MediaInfoInfoKind
  Name
  Text
  Measure
  Options
  NameText
  MeasureText
  Info
  HowTo
End Enum
Public Enum MediaInfoAudioType
    Unknown
    AACHE
    AACLC
    MP3VBR
    MP3CBR
    AC3
    WAV
    DTS
    MP2
    EAC3
End Enum

Public Enum MediaInfoSubtitleType
    unknow
    source
    externe

End Enum
Public Enum InfoKind As UInteger
    Name
    Text
    Measure
    Options
    NameText
    MeasureText
    Info
    HowTo
    Max
End Enum

Public Enum InfoOptions As UInteger
    ShowInInform
    Reserved
    ShowInSupported
    TypeOfValue
    Max
End Enum
