Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization


''' <summary>
''' An XmlTextWriter that always writes indented output.
''' </summary>
Public Class XTWFND
    Inherits XmlTextWriter

    Public Sub New(w As TextWriter)
        MyBase.New(w)
        Me.Formatting = System.Xml.Formatting.Indented
    End Sub

    ''' <summary>
    ''' Writes nothing, so the output never starts with an &lt;?xml ...?&gt; declaration.
    ''' </summary>
    Public Overrides Sub WriteStartDocument()
    End Sub

End Class


Public Enum GroupBy
    None = 0
    Name = 1
    Code = 2
    Role = 3
    Zone = 4
    Feature = 5
End Enum


Public Class PointValue


    Public Class SurveyChain

        ''' <summary>
        ''' XmlSerializer needs this class to stay public with a parameterless constructor.
        ''' </summary>
        Public Class SOLVETRANotes
            Private newComment As String               ' Instance variable to hold the text of the Comment element

            ' Constructors
            Sub New()
                ' Default constructor required for serialization 
            End Sub

            Public Property Comment() As String     ' Declare a Comment property to hold the value
                Get
                    Return newComment
                End Get
                Set(ByVal Value As String)
                    newComment = Value
                End Set
            End Property

        End Class

        Private _name As String = "", _sta As String = "", _zone As String = ""
        Private _attr As String = "", _code As String = ""
        Private _points As New List(Of String)
        Private _description As String = "", _comments As String = ""

        Public Sub New(ChainName As String)
            Name = ChainName
        End Sub

        Public Property Attr As String
            Get
                Return _attr
            End Get
            Set(value As String)
                _attr = value
            End Set
        End Property

        Public Property Code As String
            Get
                Return _code
            End Get
            Set(value As String)
                _code = value
            End Set
        End Property

        Public Property Comments As String
            Get
                Return _comments
            End Get
            Set(value As String)
                _comments = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                _description = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Property Points As List(Of String)
            Get
                Return _points
            End Get
            Set(value As List(Of String))
                _points = value
            End Set
        End Property

        Public Property Sta As String
            Get
                Return _sta
            End Get
            Set(value As String)
                _sta = value
            End Set
        End Property

        Public Property Zone As String
            Get
                Return _zone
            End Get
            Set(value As String)
                _zone = value
            End Set
        End Property


        Public Sub Write(sw As StreamWriter)
            ' Contents of CP* line can occupy multiple lines (dynamic chains; see p53)
            sw.WriteLine("*** SURVEY CHAIN ***")
            sw.WriteLine("CN: " & Name)
            sw.WriteLine("ST: " & Sta)
            sw.WriteLine("ZN: " & Zone)
            sw.WriteLine("JN: 0")
            sw.WriteLine("AT: " & Attr)
            sw.WriteLine("FC: " & Code)
            sw.WriteLine("AN: 0")
            ' Points are joined with ",,". Before each join, the text built so far loses its
            ' leading and trailing spaces and commas, so "A1, " and "A2" give "A1,,A2". The
            ' final Trim does the same for the last point, and an empty Points list writes
            ' "CP: " alone.
            Dim line, rmv As String : line = "" : rmv = " ,"
            For i As Integer = 0 To Points.Count - 1
                If i > 0 Then
                    If line <> "" Then line = line.Trim(rmv.ToCharArray)
                    line &= ",,"
                End If
                line &= Points(i)
            Next
            If line <> "" Then line = line.Trim(rmv.ToCharArray)
            sw.WriteLine("CP: " & line)
            ' InStr returns 0 when the text is absent, so a description containing "see
            ' comment", in any letter case, is left out of the block.
            If Description <> "" AndAlso InStr(Description, "see comment", CompareMethod.Text) < 1 Then
                sw.WriteLine("DS: " & Description)
            End If
            If Comments <> "" Then
                ' A comment stored as SOLVETRANotes XML is written as its inner Comment text.
                ' Anything else is written unchanged.
                sw.WriteLine("CM: " & StripXML(Comments))
            End If
        End Sub


        ''' <summary>
        ''' Returns text unchanged in three cases: it does not deserialize as SOLVETRANotes (root
        ''' element SOLVETRANotes with a Comment child), the Comment is blank, or any exception is
        ''' raised, since all of them are swallowed.
        ''' </summary>
        Private Function StripXML(text As String) As String
            Dim result As String = text
            Try
                ' Deserialize the comment in case it was exported from SOLVETRA
                Dim xmlNotes As SOLVETRANotes
                Dim xms As New XmlSerializer(GetType(SOLVETRANotes))
                Using xmStr As TextReader = New StringReader(text)
                    xmlNotes = CType(xms.Deserialize(xmStr), SOLVETRANotes)
                End Using
                ' Check the results
                If Not xmlNotes Is Nothing AndAlso Trim(xmlNotes.Comment) <> "" Then
                    result = xmlNotes.Comment
                End If
            Catch ex As Exception

            End Try
            Return result
        End Function

    End Class


    Public Enum PointStatus
        Normal2pt
        Normal3pt
        Warning
        [Error]
    End Enum


    Public Class ChainRange
        Private _prefix As String, _lo, _hi As Integer

        ''' <summary>
        ''' Hi keeps its default of 0 here.
        ''' </summary>
        Public Sub New()
            _prefix = "" : _lo = 0
        End Sub

        Public Sub New(ByVal p As String)
            _prefix = ""
            _lo = 0
            Lo = SplitPrefixNum(p)
            ' A new range holds a single point until Break extends Hi.
            Hi = Lo
            ' SplitPrefixNum splits the number from the end of any alphanumeric string, and returns the number split.
            ' Any prefix is returned with the string passed in, p. That's a weird way to do it.
            Prefix = p
        End Sub

        Public Property Prefix As String
            Get
                Return _prefix
            End Get
            Set(ByVal Value As String)
                _prefix = Value
            End Set
        End Property

        Public Property Lo As Integer
            Get
                Return _lo
            End Get
            Set(ByVal Value As Integer)
                _lo = Value
            End Set
        End Property

        Public Property Hi As Integer
            Get
                Return _hi
            End Get
            Set(ByVal Value As Integer)
                _hi = Value
            End Set
        End Property

        Private Function StartPoint() As String
            Return Prefix & Lo
        End Function

        Private Function EndPoint() As String
            Return Prefix & Hi
        End Function

        ''' <summary>
        ''' Empty while there is no prefix and no number. Gives "PT12-15" once Hi passes Lo, otherwise just
        ''' "PT12".
        ''' </summary>
        Public ReadOnly Property Range As String
            Get
                If Prefix <> "" OrElse Lo > 0 Then
                    If Hi > Lo Then
                        Return Prefix & Lo.ToString & "-" & Hi.ToString
                    Else
                        Return Prefix & Lo.ToString
                    End If
                Else
                    Return ""
                End If
            End Get
        End Property

        ' Returns True if the Lo or Hi values of the range were not changed
        Public Function Break(ByVal p As String) As Boolean
            ' p is ByVal here, so SplitPrefixNum cuts only this local copy down to its prefix.
            ' The caller's string is unchanged.
            Dim i As Integer = SplitPrefixNum(p)
            ' SplitPrefixNum splits the number from the end of any alphanumeric string, and returns the number split.
            ' Any prefix is returned with the string passed in, p. That's pretty weird.
            If p = Prefix AndAlso i = Hi + 1 Then
                Hi += 1
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Cuts the trailing digits off s1. It returns them as a number and leaves s1 holding
        ''' what came before them, so "PT12" leaves s1 = "PT" and returns 12. With no trailing
        ''' digits, as in "PT", s1 stays whole and CInt("") throws, so the result is -1. A
        ''' number too large for Integer also gives -1. A string of digits only leaves s1 empty
        ''' and returns its number. An empty one is left as it is and 0 is returned.
        ''' </summary>
        Private Function SplitPrefixNum(ByRef s1 As String) As Integer
            Dim s As String = s1
            Try
                For i As Integer = s.Length - 1 To 0 Step -1
                    If Not Char.IsDigit(s.Chars(i)) Then
                        s1 = s.Substring(0, i + 1)
                        Return CInt(s.Substring(i + 1))
                    End If
                Next
                If s <> "" Then
                    Dim n As Integer = CInt(s)
                    s1 = ""
                    Return n
                End If
            Catch ex As Exception
                ' Eat it
                Return -1
            End Try
        End Function

    End Class


    Public Class DCBucket

        Private _cm, _ds, _comments, _descriptions As String
        Private _slcm, _slds As SortedList


        Public Sub New()
            _cm = "" : _ds = ""
            _comments = "" : _descriptions = ""
            _slcm = New SortedList()
            _slds = New SortedList()
            _comments = "" : _descriptions = ""
        End Sub


        ''' <summary>
        ''' Text before the first tab is the description and text after it is the comment. Any
        ''' further tab-separated parts are dropped. Both values are trimmed, and both are reset
        ''' first so nothing from the previous call carries over.
        ''' </summary>
        Private Sub SplitDC(s As String)
            _cm = "" : _ds = ""
            Try
                Dim s2 As String() = Split(s, vbTab)
                _ds = Trim(s2(0))   ' old style: description only
                If s2.Length > 1 Then ' Have XML in Comment so...
                    _cm = Trim(s2(1))
                End If
            Catch
                ' Eat it
            End Try
        End Sub


        ''' <summary>
        ''' Descriptions and comments are collected separately, each kept once and joined with "
        ''' - ". For example, "Fence" + tab + "&lt;x/&gt;", then "Fence", then "Gate" give
        ''' Descriptions "Fence - Gate" and Comments "&lt;x/&gt;".
        ''' </summary>
        Public Sub Concatenate(s As String)
            ' Split the comment string into its components
            SplitDC(s)

            ' Build a list of unique descriptions for this point
            Try
                If _ds <> "" AndAlso Not _slds.Contains(_ds) Then
                    If Trim(_descriptions) = "" Then
                        _descriptions = _ds
                    Else
                        _descriptions &= " - " & _ds
                    End If
                    ' The SortedList serves only as the set of values already seen; the stored
                    ' index is never read.
                    _slds.Add(_ds, _slds.Count)
                End If
            Catch ex As Exception
                ' Eat it
            End Try

            ' Build a list of unique comments for this point
            Try
                If _cm <> "" AndAlso Not _slcm.Contains(_cm) Then
                    If Trim(_comments) = "" Then
                        _comments = _cm
                    Else
                        _comments &= " - " & _cm
                    End If
                    _slcm.Add(_cm, _slcm.Count)
                End If
            Catch ex As Exception
                ' Eat it
            End Try
        End Sub

        Public ReadOnly Property Comments As String
            Get
                Return Trim(_comments)
            End Get
        End Property

        Public ReadOnly Property Descriptions As String
            Get
                Return Trim(_descriptions)
            End Get
        End Property

    End Class


    Private _name, _point As String, _coors() As String = Nothing
    Private _status As PointValue.PointStatus = PointStatus.Normal2pt
    Private _command, _zone, _role, _code, _desc, _geometry, _attribute, _pd, _cm As String

    ''' <summary>
    ''' With this constructor SetStatus is not called, so Status stays Normal2pt and Coors stays
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        _name = "" : _point = "" : _command = "" : _zone = "" : _role = "" : _code = "" : _desc = "" : _geometry = "" : _attribute = ""
        _pd = "" : _cm = ""
    End Sub

    ''' <summary>
    ''' Status and Coors are worked out once here from PointString. Setting PointString later
    ''' updates neither.
    ''' </summary>
    Public Sub New(Pointname As String, Pointstr As String)
        _name = "" : _point = "" : _command = "" : _zone = "" : _role = "" : _code = "" : _desc = "" : _geometry = "" : _attribute = ""
        _pd = "" : _cm = ""
        PointString = Pointstr
        Name = Pointname
        SetStatus()
    End Sub

    ''' <summary>
    ''' Rates a point by how many space-separated values it holds. "X Y" is Normal2pt and "X Y
    ''' Z" is Normal3pt. A single value gives Warning, and none or more than three gives Error.
    ''' </summary>
    Private Sub SetStatus()
        Select Case numPoints()
            Case 0 : _status = PointStatus.Error
            Case 1 : _status = PointStatus.Warning
            Case 2 : _status = PointStatus.Normal2pt
            Case 3 : _status = PointStatus.Normal3pt
            Case Else : _status = PointStatus.Error
        End Select
    End Sub


#Region "Properties"

    Public Property Attribute As String
        Get
            Return _attribute
        End Get
        Set(ByVal Value As String)
            _attribute = Value
        End Set
    End Property

    Public Property Code As String
        Get
            Return _code
        End Get
        Set(ByVal Value As String)
            _code = Value
        End Set
    End Property

    Public Property Command As String
        Get
            Return _command
        End Get
        Set(ByVal Value As String)
            _command = Value
        End Set
    End Property

    Public ReadOnly Property Coors As String() ' Array of points in the cluster for Warning or Error status
        Get
            Return _coors
        End Get
    End Property

    Public Property Desc As String   ' keep the comment intact and split it in CM and PD
        Get
            Return _desc
        End Get
        Set(ByVal Value As String)
            ' The full string is kept in Desc. PD gets the part before the first tab and CM
            ' the part after it, both untrimmed, and parts after a second tab are dropped.
            ' Without a tab, PD is the whole string and CM is empty.
            _desc = Value
            _pd = _desc
            _cm = ""
            Try
                Dim s2 As String() = Split(_desc, vbTab)
                _pd = s2(0)   ' old style: description only
                If s2.Length > 1 Then ' Have XML in Comment so...
                    _cm = s2(1)
                End If
            Catch

            End Try

        End Set
    End Property

    Public Property Geometry As String
        Get
            Return _geometry
        End Get
        Set(ByVal Value As String)
            _geometry = Value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property PointString As String
        Get
            Return _point
        End Get
        Set(ByVal Value As String)
            _point = Value
        End Set
    End Property

    Public Property Role As String
        Get
            Return _role
        End Get
        Set(ByVal Value As String)
            _role = Value
        End Set
    End Property

    Public ReadOnly Property Status() As PointValue.PointStatus
        Get
            Return _status
        End Get
    End Property


    Private Function numPoints() As Integer
        Try
            ' Every single space is a separator, so two spaces in a row add an empty entry
            ' that still counts as a value.
            _coors = Split(PointString, " ")
            Return Coors.Length
        Catch ex As Exception
            Return 0
        End Try
    End Function


    Public Property Zone As String
        Get
            Return _zone
        End Get
        Set(ByVal Value As String)
            _zone = Value
        End Set
    End Property

    ' the Description part of the comm without the SOLVETRA comment
    Public ReadOnly Property PD() As String
        Get
            Return _pd
        End Get
    End Property

    ' the Comment part of the comm is SOLVETRA comment
    Public ReadOnly Property CM() As String
        Get
            Return _cm
        End Get
    End Property

#End Region


End Class
