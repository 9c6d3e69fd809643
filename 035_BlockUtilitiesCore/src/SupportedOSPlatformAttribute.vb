Namespace Global.System.Runtime.Versioning
    ''' <summary>
    ''' The designers carry this .NET 5 attribute; .NET Framework 4.8 has no such type, so it is declared here.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, AllowMultiple:=True, Inherited:=False)>
    Friend NotInheritable Class SupportedOSPlatformAttribute
        Inherits Attribute

        Public Sub New(platformName As String)
        End Sub
    End Class
End Namespace
