''' <summary>Debugging aids of the subassemblies (imported as DBG by 020; nothing of it is used yet).</summary>
Public Class Debugging
End Class
