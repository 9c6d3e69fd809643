Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>Runs REBUILDCORRIDOR and LIST on road.xml in the host, once, and finds a subassembly's listing in it.</summary>
Public Module Corridor
    Private ReadOnly Listing As New Lazy(Of String)(
        Function()
            Dim session As New Host.Session()
            session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "road.xml"))
            Return session.Run("REBUILDCORRIDOR", "LIST", "ALL", "")
        End Function)

    ''' <summary>The lines listed for one subassembly at one station of one corridor.</summary>
    Public Function Section(corridorName As String, station As String, subassembly As String) As String
        Dim corridorText As String = Listing.Value.Substring(Listing.Value.IndexOf("name=" & corridorName & " baseline"))
        Dim sectionText As String = corridorText.Substring(corridorText.IndexOf("section station=" & station & vbLf) + 1)
        Dim start As Integer = sectionText.IndexOf("subassembly name=" & subassembly & " offset")
        Dim m As Match = Regex.Match(sectionText.Substring(start + 1), "\n      (subassembly|error)|\n    \S|\n  \S")
        Return sectionText.Substring(start, If(m.Success, m.Index + 1, sectionText.Length - start))
    End Function

    ''' <summary>The errors listed in one corridor.</summary>
    Public Function Errors(corridorName As String) As String
        Dim corridorText As String = Listing.Value.Substring(Listing.Value.IndexOf("name=" & corridorName & " baseline"))
        Dim m As Match = Regex.Match(corridorText, "\n  \S")
        Return String.Join(vbLf, corridorText.Substring(0, If(m.Success, m.Index, corridorText.Length)).Split(ChrW(10)).Where(Function(l) l.Trim().StartsWith("error ")))
    End Function

    ''' <summary>The errors listed at one station of one corridor.</summary>
    Public Function Errors(corridorName As String, station As String) As String
        Dim corridorText As String = Listing.Value.Substring(Listing.Value.IndexOf("name=" & corridorName & " baseline"))
        Dim sectionText As String = corridorText.Substring(corridorText.IndexOf("section station=" & station & vbLf) + 1)
        Dim m As Match = Regex.Match(sectionText, "\n    \S|\n  \S")
        Return String.Join(vbLf, sectionText.Substring(0, If(m.Success, m.Index, sectionText.Length)).Split(ChrW(10)).Where(Function(l) l.Trim().StartsWith("error ")))
    End Function
End Module
