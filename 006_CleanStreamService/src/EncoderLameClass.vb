''' <summary>
''' Pairs a LameMP3FileWriter with a GUID and a LIVE or POST stream type set at construction.
''' </summary>
Public Class EncoderLameClass
	Public lame As LameMP3FileWriter
	Public guid As String
	Public client As String
	Enum StreamType
		LIVE = 0
		POST = 1
	End Enum
	Public _streamtype As StreamType = StreamType.LIVE
	Public Sub New(ByVal lame As LameMP3FileWriter, ByVal guid As String, ByVal type As StreamType)
        Me.lame = lame
        Me.guid = guid
		Me._streamtype = type
	End Sub
End Class
