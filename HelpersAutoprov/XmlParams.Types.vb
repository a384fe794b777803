Partial Public Class XmlParams

    ''' <summary>
    ''' Values of the type column of the xwcg_param rows in base_params.xml. Integer constants:
    ''' Params.GetXmlParams formats them into Select filters such as "type=6".
    ''' </summary>
    Public Class XmlParamsTypes
        Public Const PARAM_BOOL As Integer = 1
        Public Const PARAM_SELECT As Integer = 2
        Public Const PARAM_TEXT As Integer = 3
        Public Const PARAM_NUMERIC As Integer = 4
        Public Const PARAM_PASSWORD As Integer = 5
        Public Const LINK_NEW_GROUP As Integer = 6
    End Class

End Class
