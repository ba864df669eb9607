Imports System.Text

Namespace HelpersObnorelPublic
    Public Class jQuery

        ''' <summary>
        ''' A jQuery $.ajax(...) statement (no script tags) that POSTs to url and expects JSON.
        ''' timeoutSeconds is in seconds. data is the body of the data object literal, e.g.
        ''' "'form_data': JSON.stringify({...})" ("" sends an empty object). onSuccess runs with
        ''' data (the parsed JSON), textStatus and xhr in scope; onError with xhr, textStatus and
        ''' errorThrown; onComplete with xhr and textStatus.
        ''' </summary>
        Public Shared Function jQueryAjax(ByVal url As String, ByVal timeoutSeconds As Integer, ByVal data As String, ByVal onSuccess As String, ByVal onError As String, ByVal onComplete As String) As StringBuilder
            Dim nl As String = Environment.NewLine
            Dim sb As New StringBuilder
            sb.Append("$.ajax({").Append(nl)
            sb.AppendFormat("    url: '{0}',", If(url, "").Replace("\", "\\").Replace("'", "\'")).Append(nl)
            sb.Append("    type: 'POST',").Append(nl)
            sb.Append("    dataType: 'json',").Append(nl)
            sb.Append("    cache: false,").Append(nl)
            sb.AppendFormat("    timeout: {0},", Math.Max(timeoutSeconds, 0) * 1000).Append(nl)
            sb.AppendFormat("    data: {{ {0} }},", If(data, "")).Append(nl)
            sb.AppendFormat("    success: function (data, textStatus, xhr) {{ {0}{1}    }},", onSuccess, nl).Append(nl)
            sb.AppendFormat("    error: function (xhr, textStatus, errorThrown) {{ {0}{1}    }},", onError, nl).Append(nl)
            sb.AppendFormat("    complete: function (xhr, textStatus) {{ {0}{1}    }}", onComplete, nl).Append(nl)
            sb.Append("});").Append(nl)
            Return sb
        End Function

    End Class
End Namespace
