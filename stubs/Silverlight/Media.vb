' Stands in for Silverlight 5's System.Windows.Media namespace: the media stream source that a
' MediaElement drives, and the types it reports with, with only the members that the project uses.

Namespace System.Windows.Media

    Public MustInherit Class MediaStreamSource
        ''' <summary>What the source last reported, read by the media element that drives it.</summary>
        Friend Sample As MediaStreamSample
        ''' <summary>The error that the source last reported, if any.</summary>
        Friend ErrorDescription As String

        Protected Friend MustOverride Sub OpenMediaAsync()
        Protected Friend MustOverride Sub GetSampleAsync(ByVal mediaStreamType As MediaStreamType)
        Protected Friend MustOverride Sub SeekAsync(ByVal seekToTime As Long)
        Protected Friend MustOverride Sub GetDiagnosticAsync(ByVal diagnosticKind As MediaStreamSourceDiagnosticKind)
        Protected Friend MustOverride Sub SwitchMediaStreamAsync(ByVal mediaStreamDescription As MediaStreamDescription)
        Protected Friend MustOverride Sub CloseMedia()

        ''' <summary>Each sample carries its stream's description, so nothing more is kept.</summary>
        Protected Sub ReportOpenMediaCompleted(ByVal mediaStreamAttributes As IDictionary(Of MediaSourceAttributesKeys, String), ByVal availableMediaStreams As IEnumerable(Of MediaStreamDescription))
        End Sub

        Protected Sub ReportSeekCompleted(ByVal timeSeekedTo As Long)
        End Sub

        Protected Sub ReportGetSampleCompleted(ByVal mediaStreamSample As MediaStreamSample)
            Sample = mediaStreamSample
        End Sub

        Protected Sub ReportErrorOccurred(ByVal errorDescription As String)
            Me.ErrorDescription = errorDescription
        End Sub
    End Class

    Public Class MediaStreamDescription
        Public Sub New(ByVal type As MediaStreamType, ByVal mediaStreamAttributes As IDictionary(Of MediaStreamAttributeKeys, String))
            MediaAttributes = mediaStreamAttributes
        End Sub

        Public ReadOnly Property MediaAttributes As IDictionary(Of MediaStreamAttributeKeys, String)
    End Class

    Public Class MediaStreamSample
        Friend ReadOnly Description As MediaStreamDescription
        Friend ReadOnly Stream As Stream
        Friend ReadOnly Offset As Long
        Friend ReadOnly Timestamp As Long

        Public Sub New(ByVal mediaStreamDescription As MediaStreamDescription, ByVal stream As Stream, ByVal offset As Long, ByVal count As Long, ByVal timestamp As Long, ByVal attributes As IDictionary(Of MediaSampleAttributeKeys, String))
            Description = mediaStreamDescription
            Me.Stream = stream
            Me.Offset = offset
            Me.Timestamp = timestamp
        End Sub
    End Class

    Public Enum MediaStreamType
        Audio
        Video
    End Enum

    Public Enum MediaStreamAttributeKeys
        VideoFourCC
        Height
        Width
    End Enum

    Public Enum MediaSourceAttributesKeys
        Duration
        CanSeek
    End Enum

    Public Enum MediaSampleAttributeKeys
        KeyFrameFlag
    End Enum

    Public Enum MediaStreamSourceDiagnosticKind
        BufferLevelInMilliseconds
    End Enum

End Namespace
