' Reads parameter, radio-box, group, codec and list tables from the DataSet that
' XmlParamsReader.ReadTemplateXml returns, and merges "name=value" parameter text. Each read
' method loads the template again and returns Nothing when the DataSet or its table is missing.
' getGroupParams calls getGroups to turn a groupId into a row position, which it then uses as a
' key into the parameter table. overwriteParams splits both texts with paramsToArrayList, replaces
' values by key, appends new keys and rebuilds the text. Option Strict Off lets DataRow values be
' compared and assigned as strings without casts.
Option Strict Off

Imports System.Text


Namespace HelpersAutoprov
Public Class XmlParams2

#Region "read data"
    ''' <summary>
    ''' Returns the text after the first "=" of the first matching row, or "" when no row matches.
    ''' Example: the row value "Port=5060" with paramName "port" gives "5060".
    ''' </summary>
    Public Shared Function getParamValue(paramName As String) As String
        Dim ret As String = ""

        Dim createXmlIfNotFound As Boolean = False
        Dim err As String = ""

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, createXmlIfNotFound, err)
        If Not ds Is Nothing AndAlso ds.Tables.Contains("xwcg_param") Then
            ' The filter value>'' keeps only rows that have a non-empty value.
            Dim rows As DataRow() = ds.Tables("xwcg_param").Select("enabled=1 AND value>''")
            For Each row In rows

                ' Case-insensitive match of the name followed by "=", and the first hit wins.
                If CType(row("value"), String).ToLower.StartsWith(paramName.ToLower & "=") Then
                    ret = row("value")
                    Exit For
                End If
            Next
        End If

        ' Only the first "=" is cut, so "a=b=c" gives "b=c".
        If ret > "" AndAlso ret.IndexOf("=") > -1 Then ret = ret.Substring(ret.IndexOf("=") + 1)

        Return ret
    End Function


    ''' <summary>
    ''' err is handed by reference to the reader, so any message it sets reaches the caller.
    ''' </summary>
    Public Shared Function getRadios(ByRef err As String) As DataTable
        Dim dt As DataTable = Nothing

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If Not ds Is Nothing AndAlso ds.Tables.Contains("xwcg_baseparams_radiobox") Then dt = ds.Tables("xwcg_baseparams_radiobox")

        Return dt
    End Function

    Public Shared Function getGroups(ByVal brandingIsEnabled As Boolean, ByVal createXmlIfNotFound As Boolean, ByRef err As String) As DataTable

        Dim dt As DataTable = Nothing

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(brandingIsEnabled, createXmlIfNotFound, err)
        If Not ds Is Nothing AndAlso ds.Tables.Contains("xwcg_group") Then dt = ds.Tables("xwcg_group")

        ' Normalises isBrand to "1" or "0" and adds the column when the template lacks it, so
        ' callers can always read it.
        If Not dt Is Nothing Then
            '"isBrand" col
            If Not dt.Columns.Contains("isBrand") Then dt.Columns.Add(New DataColumn("isBrand", GetType(String)))
            For Each row As DataRow In dt.Rows
                ' Any exception while reading the value sets "0". An example is a null in a newly
                ' added column, which cannot be cast to String. Because Or is not
                ' short-circuiting, both tests run.
                Try
                    If row("isBrand") = "1" Or CType(row("isBrand"), String).ToLower = "true" Then
                        row("isBrand") = "1"
                    Else
                        row("isBrand") = "0"
                    End If
                Catch
                    row("isBrand") = "0"
                End Try
            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Returns copies of the enabled parameter rows of one group. It returns Nothing when either
    ''' table is missing.
    ''' </summary>
    Public Shared Function getGroupParams(ByVal groupId As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim dt_Temp As DataTable = Nothing

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, False, "")
        If Not ds Is Nothing AndAlso ds.Tables.Contains("xwcg_param") Then dt = ds.Tables("xwcg_param")

        Dim dt_groups As DataTable = getGroups(False, False, "")

        If Not dt_groups Is Nothing Then
            Dim index As Integer = -1
            For ind As Integer = 0 To dt_groups.Rows.Count - 1
                ' The match is the group's position in the groups table, and that position is
                ' compared with xwcg_group_Id below. An unknown groupId leaves index at -1, which
                ' matches no rows, so the result is an empty table.
                If dt_groups.Rows(ind)("groupId") = groupId Then
                    index = ind
                    Exit For
                End If
            Next

            If Not dt Is Nothing Then
                ' Clone copies the schema only. Matching rows are imported so the shared DataSet
                ' table stays untouched.
                dt_Temp = dt.Clone()

                Dim rows As DataRow() = dt.Select(String.Format("xwcg_group_Id={0} AND enabled=1", index))
                For Each row In rows
                    dt_Temp.ImportRow(row)
                Next

                ' Guarantees these columns exist even when no row in the template defined them.
                ' Add failures are ignored.
                Dim columns As String() = New String() {"enabled", "type", "value", "label", "xwcg_list"}

                For Each columnName In columns
                    If Not dt_Temp.Columns.Contains(columnName) Then
                        Try
                            dt_Temp.Columns.Add(New DataColumn(columnName, GetType(String)))
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        End If

        Return dt_Temp
    End Function

    ''' <summary>
    ''' Returns enabled codec rows, sorted by the position column.
    ''' </summary>
    Public Shared Function getAudioCodecs() As DataTable
        Dim dt As DataTable = Nothing

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, False, "")
        If Not ds Is Nothing AndAlso ds.Tables.Contains("xwcg_codec") Then
            Dim table As DataTable = ds.Tables("xwcg_codec")
            dt = table.Clone()
            For Each row As DataRow In table.Select("enabled=1", "position ASC")
                dt.ImportRow(row)
            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Works like getAudioCodecs, but reads the video codec table.
    ''' </summary>
    Public Shared Function getVideoCodecs() As DataTable
        Dim dt As DataTable = Nothing

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, False, "")
        If Not ds Is Nothing AndAlso ds.Tables.Contains("xwcg_video_codec") Then
            Dim table As DataTable = ds.Tables("xwcg_video_codec")
            dt = table.Clone()
            For Each row As DataRow In table.Select("enabled=1", "position ASC")
                dt.ImportRow(row)
            Next
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Returns copies of all list items, with the numeric list id replaced by the list's name. It
    ''' returns Nothing unless both tables exist.
    ''' </summary>
    Public Shared Function getLists() As DataTable
        Dim dt As DataTable = Nothing

        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, False, "")
        If Not ds Is Nothing AndAlso (ds.Tables.Contains("xwcg_list") And ds.Tables.Contains("list_item")) Then

            Dim pairs As New ArrayList
            For Each row As DataRow In ds.Tables("xwcg_list").Rows
                pairs.Add(New String() {row("xwcg_list_Id"), row("name")})
            Next

            Dim tb As DataTable = ds.Tables("list_item")
            dt = tb.Clone()
            ' The type is changed on the empty clone so that names can be stored in the id column.
            ' A column's type cannot be changed once it holds rows.
            dt.Columns("xwcg_list_Id").DataType = GetType(String)

            For Each row As DataRow In tb.Rows
                Dim listName As String = ""
                For Each pair As String() In pairs
                    ' If several lists share an id, the last one wins. An id with no list gives
                    ' "".
                    If pair(0) = row("xwcg_list_Id") Then
                        listName = pair(1)
                    End If
                Next
                dt.ImportRow(row)
                dt.Rows(dt.Rows.Count - 1)("xwcg_list_Id") = listName
            Next

        End If

        Return dt
    End Function

#End Region

#Region "overwriting params of vm"
    ''' <summary>
    ''' Example: orig "a=1", "b=2" and new "b=3", "c=4" give "a=1", "b=3", "c=4", each followed by a
    ''' newline. Keys match case-sensitively, unlike getParamValue. Lines without "=" are dropped.
    ''' </summary>
    Public Shared Function overwriteParams(ByVal origParams As String, ByVal newParams As String) As StringBuilder
        Dim newLine As String = Environment.NewLine
        Dim lstOrigParams As ArrayList = paramsToArrayList(origParams, newLine)
        Dim lstNewParams As ArrayList = paramsToArrayList(newParams, newLine)
        Dim lstReplacedNames As New ArrayList

        For Each origPair As String() In lstOrigParams
            For Each newPair As String() In lstNewParams
                If origPair(0) = newPair(0) Then
                    ' Changes the array held in lstOrigParams, so the update shows in the output.
                    ' When new keys repeat, the last one's value is used.
                    origPair(1) = newPair(1)
                    lstReplacedNames.Add(newPair(0))
                End If
            Next
        Next

        For Each newPair As String() In lstNewParams
            If Not lstReplacedNames.Contains(newPair(0)) Then
                lstOrigParams.Add(newPair)
            End If
        Next

        Dim sb As New StringBuilder
        For Each pair As String() In lstOrigParams
            sb.AppendFormat("{0}={1}{2}", pair(0), pair(1), newLine)
        Next

        Return sb
    End Function
    ''' <summary>
    ''' Splits on Environment.NewLine only, so text with other line endings stays one line. Empty
    ''' lines and lines without "=" are skipped.
    ''' </summary>
    Private Shared Function paramsToArrayList(ByVal params As String, ByVal paramsSeparator As String) As ArrayList

        Dim lst As New ArrayList
        Dim arr As String() = Split(params, paramsSeparator)

        For Each line As String In arr
            If line > "" AndAlso line.IndexOf("=") > -1 Then
                Dim key As String = Left(line, line.IndexOf("="))
                ' Takes everything after the first "=", so "x=y=z" becomes key "x" and value
                ' "y=z".
                Dim value As String = Right(line, line.Length - key.Length - 1)
                lst.Add(New String() {key, value})
            End If
        Next

        Return lst
    End Function

#End Region
End Class
End Namespace
