' Declares an empty class with no members and no behaviour.
Imports System.Web

Public Class INI___OBSOLETE
End Class
