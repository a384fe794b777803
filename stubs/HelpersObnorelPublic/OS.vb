' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.
' Imported only (Imports HelpersObnorelPublic.OS); no member of it is used.
Public NotInheritable Class OS
End Class
