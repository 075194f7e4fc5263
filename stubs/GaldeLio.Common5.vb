' STAND-IN for the maker's GaldeLio.Common5 library (logging and COM helpers), which no package
' registry serves. It writes the log the library asks for to a plain text file.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Global.GaldeLio.Common5

	''' <summary>
	''' How much is logged: a line is written when its level is not above the chosen mode.
	''' </summary>
	Public Enum DebugMode
		Off = 0
		Info = 1
		Normal = 5
		Maximum = 10
	End Enum

	Public Module ComHelpers
		''' <summary>
		''' Releases a real COM object; a managed one (the stand-ins) is only let go of. The
		''' reference is always cleared.
		''' </summary>
		Public Sub FinalReleaseComObject(Of T As Class)(ByRef obj As T, name As String)
			Try
				If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then
					Marshal.FinalReleaseComObject(obj)
				End If
			Catch ex As Exception
				___BRDebug.Append2(DebugMode.Maximum, $"FinalReleaseComObject({name}): {ex.Message}")
			Finally
				obj = Nothing
			End Try
		End Sub
	End Module

End Namespace

Namespace Global

	Public Module ___BRDebug
		Private ReadOnly _lock As New Object

		Public Property DebugMode As GaldeLio.Common5.DebugMode = GaldeLio.Common5.DebugMode.Off

		''' <summary>
		''' The log file: [temp]/GaldeLio/[name].log, Smx5.log when InitDebug is given no name.
		''' </summary>
		Public Property LogFile As String = Path.Combine(Path.GetTempPath(), "GaldeLio", "Smx5.log")

		Public Sub InitDebug(logName As String, args As List(Of String), mode As GaldeLio.Common5.DebugMode)
			LogFile = Path.Combine(Path.GetTempPath(), "GaldeLio", If(String.IsNullOrWhiteSpace(logName), "Smx5", logName) & ".log")
			Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
			DebugMode = mode
			Append2(mode, $"Logging at {mode}: {String.Join(" ", args)}")
		End Sub

		Public Sub Append(message As String)
			Append2(GaldeLio.Common5.DebugMode.Normal, message)
		End Sub

		Public Sub Append2(level As GaldeLio.Common5.DebugMode, message As String)
			If DebugMode = GaldeLio.Common5.DebugMode.Off OrElse level > DebugMode Then
				Return
			End If
			SyncLock _lock
				File.AppendAllText(LogFile, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} [{Thread.CurrentThread.ManagedThreadId}] {message}{Environment.NewLine}")
			End SyncLock
		End Sub

		Public Sub AppendException(level As GaldeLio.Common5.DebugMode, ex As Exception)
			Append2(level, $"EXCEPTION: {ex}")
		End Sub

		Public Sub AppendException2(ex As Exception)
			AppendException(GaldeLio.Common5.DebugMode.Normal, ex)
		End Sub

		Public Sub ReportError(context As String, ex As Exception, logStack As Boolean)
			Append2(GaldeLio.Common5.DebugMode.Normal, $"ERROR {context}: {If(logStack, ex.ToString(), ex.Message)}")
		End Sub

		Public Sub EnterMethod(Optional level As GaldeLio.Common5.DebugMode = GaldeLio.Common5.DebugMode.Normal, Optional args As String = "", <CallerMemberName> Optional method As String = "")
			Append2(level, $"> {method}({args})")
		End Sub

		Public Sub ExitMethod(Optional level As GaldeLio.Common5.DebugMode = GaldeLio.Common5.DebugMode.Normal, Optional result As String = "", <CallerMemberName> Optional method As String = "")
			Append2(level, $"< {method} {result}")
		End Sub

		Public Sub ExitMethod(message As String, <CallerMemberName> Optional method As String = "")
			ExitMethod(GaldeLio.Common5.DebugMode.Normal, message, method)
		End Sub

		Public Sub EnterMethod2(level As GaldeLio.Common5.DebugMode, args As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
			Append2(level, $"> {method}({args}) [{Path.GetFileName(file.Replace("\"c, "/"c))}:{line}]")
		End Sub

		Public Sub ExitMethod2(level As GaldeLio.Common5.DebugMode, result As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
			Append2(level, $"< {method} {result} [{Path.GetFileName(file.Replace("\"c, "/"c))}:{line}]")
		End Sub
	End Module

End Namespace

Namespace Global.GaldeLio.Multimedia5

	''' <summary>
	''' STAND-IN for the maker's GaldeLio.Multimedia5 audio format: rate, channels and bits.
	''' </summary>
	Public Class AudioFormat
		Public Enum FormatTypeEnum
			FormatTypeWav
		End Enum

		Public Enum SamplerateEnum
			Sr44100 = 44100
			Sr48000 = 48000
		End Enum

		Public Enum ChannelsEnum
			Mono = 1
			Stereo = 2
		End Enum

		Public Property FormatType As FormatTypeEnum
		Public Property SampleRate As SamplerateEnum
		Public Property Channels As ChannelsEnum
		Public Property BitsPerSample As Integer = 16

		Public Sub New(formatType As FormatTypeEnum, sampleRate As SamplerateEnum, channels As ChannelsEnum)
			Me.FormatType = formatType
			Me.SampleRate = sampleRate
			Me.Channels = channels
		End Sub
	End Class

End Namespace
