' Reads the base_params.xml template from the fixed data folder into a DataSet and hands out its
' tables. XmlParamsReader.ReadTemplateXml can first refresh that copy from the site's App_Data
' folder, which needs a current HTTP request. It always returns a DataSet, which is empty when
' reading fails. XmlParams then picks tables by name: groups with a normalized isBrand flag, the
' parameters of one group, and the enabled audio or video codecs in position order. Each call
' rereads the file, so callers never share a DataSet.
Imports System.Web

Namespace HelpersAutoprov
Friend Class XmlParamsReader

    ''' <summary>
    ''' The App_Data copy replaces the data-folder copy when that copy is missing or older, and only
    ''' when createXmlIfNotFound is set and branding is off. Problems are reported through err
    ''' rather than thrown, and a failed copy still lets the older file be read.
    ''' </summary>
    Friend Shared Function ReadTemplateXml(ByVal brandingIsEnabled As Boolean, ByVal createXmlIfNotFound As Boolean, ByRef err As String) As System.Data.DataSet
        Dim fn As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "base_params.xml")

        If createXmlIfNotFound And Not brandingIsEnabled Then
            Dim sfn As String = IO.Path.Combine(System.Web.HttpContext.Current.Request.PhysicalApplicationPath, "App_Data", "base_params.xml")

            Dim fi As New System.IO.FileInfo(fn)
            Dim sfi As New System.IO.FileInfo(sfn)

            If sfi.Exists Then
                If fi.Exists = False OrElse sfi.LastWriteTime > fi.LastWriteTime Then
                    Try
                        IO.File.Copy(sfn, fn, True)
                    Catch ex As Exception
                        err = String.Format("Cannot write file: {0}", fn)
                    End Try
                End If
            Else
                err = String.Format("File {0} does not exist!", fn)
            End If
        End If

        Dim ds As New DataSet
        Try
            ds.ReadXml(Common.System_GetFilePath(fn))
        Catch ex As Exception
            err = ex.Message
            'Return a dataset even if the xml file is not found
        End Try


        Return ds
    End Function

End Class

Public Class XmlParams

    ''' <summary>
    ''' Returns Nothing when the radio box table is absent from the template.
    ''' </summary>
    Public Shared Function getRadios(ByRef err As String) As System.Data.DataTable
        Dim ret As DataTable = Nothing
        Dim ds As System.Data.DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If Not (ds Is Nothing) AndAlso ds.Tables.Contains("xwcg_baseparams_radiobox") Then
            ret = ds.Tables("xwcg_baseparams_radiobox")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Guarantees an isBrand column and rewrites each cell to 1 or 0. The value 1 and any casing of
    ''' true give 1, anything else gives 0, and a value whose test throws is set to 0.
    ''' </summary>
    Public Shared Function getGroups(ByVal brandingIsEnabled As Boolean, ByVal createXmlIfNotFound As Boolean, ByRef err As String) As System.Data.DataTable
        Dim ret As DataTable = Nothing
        Dim ds As System.Data.DataSet = XmlParamsReader.ReadTemplateXml(brandingIsEnabled, createXmlIfNotFound, err)

        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_group") Then
            ret = ds.Tables("xwcg_group")
        End If

        If ret IsNot Nothing Then
            If ret.Columns.Contains("isBrand") = False Then
                ret.Columns.Add(New DataColumn("isBrand", GetType(String)))
            End If
            For Each dr As DataRow In ret.Rows
                Try
                    If dr("isBrand") = "1" Or CStr(dr("isBrand")).ToLower = "true" Then
                        dr("isBrand") = "1"
                    Else
                        dr("isBrand") = "0"
                    End If
                Catch
                    dr("isBrand") = "0"
                End Try
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' ReadXml links nested elements through generated xwcg_group_Id keys numbered from 0 in load
    ''' order, so the position of the matching group row serves as that key. An unknown groupId
    ''' leaves -1, which makes the result an empty copy of the parameter table. Only rows with
    ''' enabled=1 are kept, and the enabled, type, value and label columns are added when the file
    ''' lacks them.
    ''' </summary>
    Public Shared Function getGroupParams(ByVal groupId As String) As System.Data.DataTable
        Dim dt_params As DataTable = Nothing
        Dim dt_groups As DataTable = Nothing

        Dim err As String = ""
        Dim ds_params As System.Data.DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If Not (ds_params Is Nothing) AndAlso ds_params.Tables.Contains("xwcg_param") Then
            dt_params = ds_params.Tables("xwcg_param")
        End If

        err = ""
        dt_groups = getGroups(False, False, err)

        Dim ret As DataTable = Nothing

        If dt_groups IsNot Nothing Then
            Dim xwcg_group_id As Int32 = -1
            For i As Int32 = 0 To dt_groups.Rows.Count - 1
                If dt_groups.Rows(i)("groupId") = groupId Then
                    xwcg_group_id = i
                    Exit For
                End If
            Next

            If Not (dt_params Is Nothing) Then
                ' Clone copies only the structure, so ImportRow fills a separate table and the
                ' DataSet that was read stays unchanged.
                ret = dt_params.Clone
                For Each row As DataRow In dt_params.Select(String.Format("xwcg_group_Id={0} AND enabled=1", xwcg_group_id))
                    ret.ImportRow(row)
                Next

                Dim add_columns() As String = {"enabled", "type", "value", "label"}
                For Each add_col As String In add_columns
                    If Not ret.Columns.Contains(add_col) Then
                        ret.Columns.Add(New DataColumn(add_col, GetType(String)))
                    End If
                Next
            End If

        End If


        Return ret
    End Function

    ''' <summary>
    ''' Returns a new table with only the enabled codec rows, ordered by the position column, or
    ''' Nothing when the table is absent.
    ''' </summary>
    Public Shared Function getAudioCodecs() As System.Data.DataTable
        Dim ret As DataTable = Nothing

        Dim err As String = ""

        'createXmlIfNotFound = should be False for codecs, because root tag is not correct
        Dim ds As System.Data.DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)

        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_codec") Then
            Dim dt As DataTable = ds.Tables("xwcg_codec")
            ret = dt.Clone

            Dim drs As DataRow() = dt.Select("enabled=1", "position ASC")
            For Each row As DataRow In drs
                ret.ImportRow(row)
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Works like getAudioCodecs, but for the video codec table.
    ''' </summary>
    Public Shared Function getVideoCodecs() As System.Data.DataTable
        Dim ret As DataTable = Nothing

        Dim err As String = ""

        'createXmlIfNotFound = should be False for codecs, because root tag is not correct
        Dim ds As System.Data.DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)

        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_video_codec") Then
            Dim dt As DataTable = ds.Tables("xwcg_video_codec")
            ret = dt.Clone

            Dim drs As DataRow() = dt.Select("enabled=1", "position ASC")
            For Each row As DataRow In drs
                ret.ImportRow(row)
            Next
        End If

        Return ret
    End Function

End Class
End Namespace
