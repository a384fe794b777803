' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.

Public NotInheritable Class Enums

    ''' <summary>Agent levels; values below 2 are the super-admin levels.</summary>
    Public Enum AgentType
        SuperAdmin = 0
        Admin = 1
        Agent = 2
    End Enum

    Public Enum CheckInputType
        Phone
    End Enum

End Class
