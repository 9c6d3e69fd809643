Namespace CodesSpecific

    ''' <summary>One corridor code: a point, link or shape code string.</summary>
    Public Class CodeItem
        Public ReadOnly Property Code As String

        Public Sub New(value As String)
            Code = value
        End Sub
    End Class

    ''' <summary>The codes the subassemblies put on their points, links and shapes; each code string is its own name.</summary>
    Public NotInheritable Class Codes
        Public Shared ReadOnly BackCurb As New CodeItem("BackCurb")
        Public Shared ReadOnly Barrier As New CodeItem("Barrier")
        Public Shared ReadOnly Base As New CodeItem("Base")
        Public Shared ReadOnly Base_Inside As New CodeItem("Base_Inside")
        Public Shared ReadOnly Base_Outside As New CodeItem("Base_Outside")
        Public Shared ReadOnly BottomCurb As New CodeItem("BottomCurb")
        Public Shared ReadOnly BSWK_Bottom As New CodeItem("BSWK_Bottom")
        Public Shared ReadOnly CIPCoping As New CodeItem("CIPCoping")
        Public Shared ReadOnly Crown As New CodeItem("Crown")
        Public Shared ReadOnly Curb As New CodeItem("Curb")
        Public Shared ReadOnly Datum As New CodeItem("Datum")
        Public Shared ReadOnly Ditch As New CodeItem("Ditch")
        Public Shared ReadOnly DitchBottom As New CodeItem("DitchBottom")
        Public Shared ReadOnly DitchIn As New CodeItem("DitchIn")
        Public Shared ReadOnly DitchOut As New CodeItem("DitchOut")
        Public Shared ReadOnly DitchTop As New CodeItem("DitchTop")
        Public Shared ReadOnly EPS As New CodeItem("EPS")
        Public Shared ReadOnly ETW As New CodeItem("ETW")
        Public Shared ReadOnly ETWBase As New CodeItem("ETWBase")
        Public Shared ReadOnly ExistingGround As New CodeItem("ExistingGround")
        Public Shared ReadOnly Face_Curb As New CodeItem("Face_Curb")
        Public Shared ReadOnly FaceL As New CodeItem("FaceL")
        Public Shared ReadOnly FaceR As New CodeItem("FaceR")
        Public Shared ReadOnly Flange As New CodeItem("Flange")
        Public Shared ReadOnly Flowline_Gutter As New CodeItem("Flowline_Gutter")
        Public Shared ReadOnly FlowlineDitch As New CodeItem("FlowlineDitch")
        Public Shared ReadOnly Footing As New CodeItem("Footing")
        Public Shared ReadOnly FrictionCourse As New CodeItem("FrictionCourse")
        Public Shared ReadOnly Guardrail As New CodeItem("Guardrail")
        Public Shared ReadOnly GuardRail_FeatureLine As New CodeItem("GuardRail_FeatureLine")
        Public Shared ReadOnly Lane As New CodeItem("Lane")
        Public Shared ReadOnly Mill As New CodeItem("Mill")
        Public Shared ReadOnly Overbuild As New CodeItem("Overbuild")
        Public Shared ReadOnly Overlay As New CodeItem("Overlay")
        Public Shared ReadOnly Pave As New CodeItem("Pave")
        Public Shared ReadOnly Pave1 As New CodeItem("Pave1")
        Public Shared ReadOnly Pave2 As New CodeItem("Pave2")
        Public Shared ReadOnly Pave3 As New CodeItem("Pave3")
        Public Shared ReadOnly Rail As New CodeItem("Rail")
        Public Shared ReadOnly RWall As New CodeItem("RWall")
        Public Shared ReadOnly RWBack As New CodeItem("RWBack")
        Public Shared ReadOnly RWFront As New CodeItem("RWFront")
        Public Shared ReadOnly RWHinge As New CodeItem("RWHinge")
        Public Shared ReadOnly RWTop As New CodeItem("RWTop")
        Public Shared ReadOnly Sidewalk As New CodeItem("Sidewalk")
        Public Shared ReadOnly SidewalkIn As New CodeItem("SidewalkIn")
        Public Shared ReadOnly SidewalkOut As New CodeItem("SidewalkOut")
        Public Shared ReadOnly Slab As New CodeItem("Slab")
        Public Shared ReadOnly SlopeLabel As New CodeItem("SlopeLabel")
        Public Shared ReadOnly Sod As New CodeItem("Sod")
        Public Shared ReadOnly SubBase As New CodeItem("SubBase")
        Public Shared ReadOnly Subgrade As New CodeItem("Subgrade")
        Public Shared ReadOnly Top As New CodeItem("Top")
        Public Shared ReadOnly TopC As New CodeItem("TopC")
        Public Shared ReadOnly TopCurb As New CodeItem("TopCurb")
        Public Shared ReadOnly TopL As New CodeItem("TopL")
        Public Shared ReadOnly TopR As New CodeItem("TopR")
        Public Shared ReadOnly Wall As New CodeItem("Wall")
    End Class

End Namespace
