' Stand-in for System.Speech, the Windows speech engine (a device that Mono does not have).
' It speaks nothing: each phrase is written as one line to standard output, and the recognition
' engine is only constructed, as the program does when it starts.
Namespace Global.System.Speech.Synthesis
    Public Class SpeechSynthesizer
        Public Sub Speak(ByVal textToSpeak As String)
            Console.WriteLine(textToSpeak)
        End Sub

        Public Sub SpeakAsync(ByVal textToSpeak As String)
            Console.WriteLine(textToSpeak)
        End Sub
    End Class
End Namespace

Namespace Global.System.Speech.Recognition
    Public Class SpeechRecognitionEngine
    End Class
End Namespace
