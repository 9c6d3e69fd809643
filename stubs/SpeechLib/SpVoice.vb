' Stand-in for the Windows speech voice (COM ProgId "sapi.spvoice"), which Mono has no COM to create.
' CreateObject("sapi.spvoice") finds this class by its ProgId when its DLL sits beside the program.
' It has no speech engine: it writes the words it would speak to standard output.
Imports System.Runtime.InteropServices

<ProgId("sapi.spvoice")>
Public Class SpVoice
    ''' <summary>
    ''' Writes "spvoice: " and the text to standard output, in place of speaking it.
    ''' </summary>
    Public Sub Speak(text As String)
        Console.WriteLine("spvoice: " & text)
    End Sub
End Class
