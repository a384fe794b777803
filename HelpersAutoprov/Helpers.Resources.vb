Imports System.Resources

Namespace Helpers

    ''' <summary>
    ''' Localized texts of the licence page from the Resources assembly. A key is
    ''' "license_" followed by the name, the control's ID, or an enum member's Description.
    ''' </summary>
    Public Class Resources

        Private Const KeyPrefix As String = "license_"

        ''' <summary>
        ''' res_1031 (German) and res_1036 (French) have their own texts; every other LCID gets
        ''' res_&lt;defaultLcid&gt;, which is res_1033 (English) for the licence page. The page passes
        ''' "" as resourceSet.
        ''' </summary>
        Public Shared Function GetResourceManager(ByVal defaultLcid As Integer, ByVal lcid As Integer, ByVal resourceSet As String) As ResourceManager
            Select Case lcid
                Case 1031
                    Return Global.Resources.res_1031.ResourceManager
                Case 1036
                    Return Global.Resources.res_1036.ResourceManager
                Case Else
                    Return New ResourceManager("Resources.res_" & defaultLcid, GetType(Global.Resources.res_1031).Assembly)
            End Select
        End Function

        ''' <summary>
        ''' Writes the text of "license_" &amp; key (or of key alone when addPrefix is False) into
        ''' target. The texts are written as they are unless htmlEncode is set.
        ''' </summary>
        Public Shared Sub SetString(ByVal rm As ResourceManager, ByVal htmlEncode As Boolean, ByVal addPrefix As Boolean, ByVal key As String, ByRef target As String)
            target = GetText(rm, htmlEncode, IIf(addPrefix, KeyPrefix & key, key))
        End Sub

        ''' <summary>
        ''' Writes the text of "license_" &amp; the control's ID into a Label's Text or into the
        ''' InnerHtml of an HTML control (div, span, td).
        ''' </summary>
        Public Shared Sub SetControlString(ByVal rm As ResourceManager, ByVal htmlEncode As Boolean, ByVal control As System.Web.UI.Control)
            Dim text As String = GetText(rm, htmlEncode, KeyPrefix & control.ID)

            If TypeOf control Is System.Web.UI.WebControls.Label Then
                CType(control, System.Web.UI.WebControls.Label).Text = text
            Else
                CType(control, System.Web.UI.HtmlControls.HtmlContainerControl).InnerHtml = text
            End If
        End Sub

        Private Shared Function GetText(ByVal rm As ResourceManager, ByVal htmlEncode As Boolean, ByVal key As String) As String
            Dim text As String = rm.GetString(key)
            If htmlEncode Then text = HttpUtility.HtmlEncode(text)
            Return text
        End Function

    End Class

End Namespace
