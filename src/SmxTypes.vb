''' <summary>
''' Types shared by the players and the readers. A module, so its members are reachable
''' unqualified wherever the project imports it.
''' </summary>
Public Module SmxTypes

	Public Enum AudioSourceTypeEnum
		AudioFile = 0
		AudioStream = 1
		LineIn = 2
	End Enum

	''' <summary>
	''' The stereo pair of a multichannel device that a player renders to: channel n is heard on
	''' output channels 2n and 2n+1.
	''' </summary>
	Public Enum SmxChannelsEnum
		Channel0 = 0
		Channel1 = 1
		Channel2 = 2
		Channel3 = 3
	End Enum

	<StructLayout(LayoutKind.Sequential, Pack:=2)>
	Public Structure WAVEFORMATEX
		Public wFormatTag As UShort
		Public nChannels As UShort
		Public nSamplesPerSec As UInteger
		Public nAvgBytesPerSec As UInteger
		Public nBlockAlign As UShort
		Public wBitsPerSample As UShort
		Public cbSize As UShort
	End Structure

	<StructLayout(LayoutKind.Sequential, Pack:=2)>
	Public Structure WAVEFORMATEXTENSIBLE
		Public Format As WAVEFORMATEX
		Public wValidBitsPerSample As UShort
		Public dwChannelMask As UInteger
		Public SubFormat As Guid
	End Structure

End Module
