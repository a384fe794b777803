''' <summary>
''' Script for the licence page's handler calls.
''' </summary>
Public Class jQuery

    ''' <summary>
    ''' A $.ajax GET of url that expects JSON, timeoutSeconds long. data is an object-literal
    ''' fragment ('data': …) sent as query items, or "". done runs with the answer in data, fail
    ''' with the request in xhr. The last argument is "" at every call and is not read.
    ''' </summary>
    Public Shared Function jQueryAjax(url As String, timeoutSeconds As Integer, data As String, done As String, fail As String, unused As String) As System.Text.StringBuilder
        Dim nl As String = Environment.NewLine
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat(nl & "$.ajax({{ url:'{0}', type:'GET', cache:false, dataType:'json', timeout:{1},", url, timeoutSeconds * 1000)
        sb.AppendFormat(nl & "  data:{{ {0} }},", data)
        sb.AppendFormat(nl & "  success:function(data){{ {0}", done)
        sb.Append(nl & "  },")
        sb.AppendFormat(nl & "  error:function(xhr){{ {0}", fail)
        sb.Append(nl & "  }")
        sb.Append(nl & "});")
        Return sb
    End Function

End Class
