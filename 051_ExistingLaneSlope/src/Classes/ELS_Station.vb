' Groups the pavement structures found at one station of an alignment, keeping one left-side and
' one right-side structure next to the station value, and adds a typed collection of such
' stations. The constructors differ only in how the two side structures are filled. They are left
' unset, picked from a collection by their Side text, or passed in directly.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Classes
    Public Class ELS_Station
        Private _els_Station As Double
        Private _els_StationPavementStructures As PavementStructures
        Private _els_StationLeftPavementStructure As PavementStructure
        Private _els_StationRightPavementStructure As PavementStructure

        Public Property Station As Double
            Get
                Return _els_Station
            End Get
            Set(ByVal value As Double)
                _els_Station = value
            End Set
        End Property

        Public Property StationPavementStructures As PavementStructures
            Get
                Return _els_StationPavementStructures
            End Get
            Set(ByVal value As PavementStructures)
                _els_StationPavementStructures = value
            End Set
        End Property

        Public Property ELS_StationLeftPavementStructure As PavementStructure
            Get
                Return _els_StationLeftPavementStructure
            End Get
            Set(ByVal value As PavementStructure)
                _els_StationLeftPavementStructure = value
            End Set
        End Property

        Public Property ELS_StationRightPavementStructure As PavementStructure
            Get
                Return _els_StationRightPavementStructure
            End Get
            Set(ByVal value As PavementStructure)
                _els_StationRightPavementStructure = value
            End Set
        End Property

        ''' <summary>
        ''' Every constructor creates an empty StationPavementStructures collection, so the property
        ''' does not start out as Nothing.
        ''' </summary>
        Public Sub New()
            _els_StationPavementStructures = New PavementStructures
        End Sub

        Public Sub New(ByVal s As Double)
            _els_StationPavementStructures = New PavementStructures
            _els_Station = s
        End Sub

        ''' <summary>
        ''' Sorts the given structures by Side, which PavementStructure sets to "Left" or "Right",
        ''' and lower-casing makes the test match either spelling. When two structures share a side,
        ''' the later one wins, and a structure with any other Side text is ignored. The passed
        ''' collection itself is not stored, so StationPavementStructures stays empty.
        ''' </summary>
        Public Sub New(ByVal s As Double, ByVal pavementStructs As PavementStructures)
            _els_StationPavementStructures = New PavementStructures
            _els_Station = s
            For Each pvmtStruct As PavementStructure In pavementStructs
                If pvmtStruct.Side.ToLower = "left" Then
                    _els_StationLeftPavementStructure = pvmtStruct
                ElseIf pvmtStruct.Side.ToLower = "right" Then
                    _els_StationRightPavementStructure = pvmtStruct
                End If
            Next
        End Sub


        ''' <summary>
        ''' The two structures are stored as given, without checking their Side values.
        ''' </summary>
        Public Sub New(ByVal s As Double, ByVal leftPaveStruct As PavementStructure, ByVal rightPaveStruct As PavementStructure)
            _els_StationPavementStructures = New PavementStructures
            _els_Station = s
            _els_StationLeftPavementStructure = leftPaveStruct
            _els_StationRightPavementStructure = rightPaveStruct
        End Sub

    End Class

    ''' <summary>
    ''' Typed wrapper over CollectionBase. IndexOf returns -1 and Contains returns False for a
    ''' station not in the list, and both compare by reference because ELS_Station does not override
    ''' Equals.
    ''' </summary>
    Public Class ELS_Stations
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As ELS_Station
            Get
                Return CType(List.Item(index), ELS_Station)
            End Get
            Set(ByVal value As ELS_Station)
                List.Item(index) = value
            End Set
        End Property

        Public Function Add(ByVal value As ELS_Station) As Integer
            Return (List.Add(value))
        End Function

        Public Sub Remove(ByVal value As ELS_Station)
            List.Remove(value)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal value As ELS_Station)
            List.Insert(index, value)
        End Sub

        Public Function Contains(ByVal value As ELS_Station) As Boolean
            Return (List.Contains(value))
        End Function

        Public Function IndexOf(ByVal value As ELS_Station) As Integer
            Return (List.IndexOf(value))
        End Function

    End Class

End Namespace
