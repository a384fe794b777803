Partial Public Class XmlParams

    ''' <summary>
    ''' Values of the type column of the xwcg_param rows in base_params.xml.
    ''' </summary>
    Public Enum XmlParamsTypes
        PARAM_BOOL = 1
        PARAM_SELECT = 2
        PARAM_TEXT = 3
        PARAM_NUMERIC = 4
        PARAM_PASSWORD = 5
        LINK_NEW_GROUP = 6
    End Enum

End Class
