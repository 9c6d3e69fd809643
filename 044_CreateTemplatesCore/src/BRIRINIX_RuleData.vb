''' <summary>
''' Holds three text values (rule file, file format and description) and a critical flag, each
''' behind a property that reads and writes its own private field without checks, so any string,
''' including Nothing, is stored as given and a new instance starts with empty strings and False.
''' </summary>
Public Class BRIRINIX_RuleData
    Private m_ruleFile As String = ""
    Private m_fileFormat As String = ""
    Private m_description As String = ""
    Private m_isCritical As Boolean = False

    Public Sub New()

    End Sub

    Public Property RuleFile As String
        Get
            Return m_ruleFile
        End Get
        Set(value As String)
            m_ruleFile = value
        End Set
    End Property

    Public Property FileFormat As String
        Get
            Return m_fileFormat
        End Get
        Set(value As String)
            m_fileFormat = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_description
        End Get
        Set(value As String)
            m_description = value
        End Set
    End Property

    Public Property IsCritical As Boolean
        Get
            Return m_isCritical
        End Get
        Set(value As Boolean)
            m_isCritical = value
        End Set
    End Property
End Class
