' Turns parameter strings of the form name=value|name=value into lists of AprParam, merges three
' such layers, reads and writes single entries, and serializes a list back to the same form. In a
' merge, a name found in the third (group) layer wins over the second, which wins over the first,
' and names are compared without regard to case. One entry, "\SkipList", holds its own list in the
' form name=VALUE::name=VALUE. SetAprSkipValue parses that list into AprSkipParam objects, edits
' it and writes it back.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Web

Namespace HelpersAutoprov
Public Class PhoneParams
#Region " Classes "
    Public Class AprParam
        Public Name As String
        Public Value As String

        ''' <summary>
        ''' Drops one trailing "=" from the name, so "\SkipList=" and "\SkipList" name the same
        ''' entry. An empty or Nothing name is kept as is.
        ''' </summary>
        Sub New(ByVal _name As String, ByVal _value As String)
            Name = _name
            Value = _value
            If Name > "" AndAlso Name.EndsWith("=") Then
                Name = Name.Substring(0, Name.Length - 1)
            End If
        End Sub
    End Class
	Public Class AprSkipParam
		Public Name As String
        Public SkipValueString As String
        Public SkipValueType As Enums.SkipListValue

		''' <summary>
		''' SkipValueString keeps the text as given. SkipValueType is set to the enum member whose
		''' name matches that text without regard to case, and stays at the enum's default when
		''' nothing matches or the text is empty.
		''' </summary>
		Sub New(ByVal _name As String, ByVal _value As String)
			Name = _name
            If Name > "" AndAlso Name.EndsWith("=") Then Name = Name.Substring(0, Name.Length - 1)

            SkipValueString = _value
            If SkipValueString > "" Then
				For Each skipValue As Enums.SkipListValue In [Enum].GetValues(GetType(Enums.SkipListValue))
					If SkipValueString.ToUpper = [Enum].GetName(GetType(Enums.SkipListValue), skipValue).ToUpper Then
                        SkipValueType = skipValue
                        Exit For
                    End If
                Next
            End If
        End Sub
    End Class
#End Region
#Region " Get Params "
    Public Shared Function GetDbAprParams(ByVal params01 As String, ByVal params02 As String, ByVal params03 As String) As List(Of AprParam)
        Return MergeParams(params01, params02, params03)
    End Function
    ''' <summary>
    ''' A missing row contributes an empty string, which yields an empty layer in the merge.
    ''' </summary>
    Public Shared Function GetDbAprParams(ByVal drParams01 As DataRow, ByVal drParams02 As DataRow, ByVal drParams03 As DataRow) As List(Of AprParam)
        Dim params01 As String = ""
        Dim params02 As String = ""
        Dim params03 As String = ""

        If drParams01 IsNot Nothing Then params01 = drParams01("params")
        If drParams02 IsNot Nothing Then params02 = drParams02("params")
        If drParams03 IsNot Nothing Then params03 = drParams03("params")

        Return MergeParams(params01, params02, params03)
    End Function
    Public Shared Function StringToAprParams(ByVal strParams As String, Optional ByVal isGroupParams As Boolean = False) As List(Of AprParam)
        Dim aprParams As New List(Of AprParam)

        ' The string goes through Params.GetCleanParams first, with the isGroupParams flag that
        ' MergeParams sets only for the third layer.
        strParams = Params.GetCleanParams(strParams, isGroupParams)
        Dim arrParams As String() = Split(strParams, "|")
		For Each strTempParam As String In arrParams
			' Entries that are empty, lack "=" or start with ";" are skipped. The name is the text
			' before the first "=" and the value is everything after it, so a cleaned string
			' "a=1|;b=2|c=x=y" gives a=1 and c with value "x=y".
			If strTempParam > "" AndAlso strTempParam.IndexOf("=") > -1 And strTempParam.StartsWith(";") = False Then
				Dim tempParamName As String = strTempParam.Substring(0, strTempParam.IndexOf("="))
				Dim tempParamValue As String = strTempParam.Substring(strTempParam.IndexOf("=") + 1)
				aprParams.Add(New AprParam(tempParamName, tempParamValue))
			End If
		Next

		Return aprParams
    End Function

#End Region
#Region " Merge Params "
    Public Shared Function MergeParams(ByVal params01 As String, ByVal params02 As String, ByVal params03 As String) As List(Of AprParam)
        Dim aprParams01 As List(Of AprParam) = StringToAprParams(params01)
        Dim aprParams02 As List(Of AprParam) = StringToAprParams(params02)
        Dim aprParams03 As List(Of AprParam) = StringToAprParams(params03, True)

        Return MergeParams(aprParams01, aprParams02, aprParams03)
    End Function
    ''' <summary>
    ''' Output holds the first layer's names in their order, then third-layer names not yet present,
    ''' then second-layer names not yet present. Example: layer 1 a=1,b=2; layer 2 b=5,c=6; layer 3
    ''' a=9 gives a=9, b=5, c=6. Entries for first-layer names are new objects, while appended ones
    ''' are the input objects themselves.
    ''' </summary>
    Public Shared Function MergeParams(ByVal aprParams01 As List(Of AprParam), ByVal aprParams02 As List(Of AprParam), ByVal aprParams03 As List(Of AprParam)) As List(Of AprParam)
        Dim aprParams As New List(Of AprParam)
        For Each apr_param01 As AprParam In aprParams01
            Dim tempParamValue As String = apr_param01.Value
            Dim apr_param03 As AprParam = PhoneParams.GetAprParam(aprParams03, apr_param01.Name)
            Dim apr_param02 As AprParam = PhoneParams.GetAprParam(aprParams02, apr_param01.Name)

            If apr_param03 IsNot Nothing Then
                tempParamValue = apr_param03.Value
            ElseIf apr_param02 IsNot Nothing Then
                tempParamValue = apr_param02.Value
            End If

            aprParams.Add(New AprParam(apr_param01.Name, tempParamValue))
        Next
        For Each apr_param03 As AprParam In aprParams03
            ' A name repeated within the third or second layer is appended once, and its first
            ' occurrence wins. Repeats in the first layer are all kept.
            If GetAprParam(aprParams, apr_param03.Name) Is Nothing Then aprParams.Add(apr_param03)
        Next
        For Each apr_param02 As AprParam In aprParams02
            If GetAprParam(aprParams, apr_param02.Name) Is Nothing Then aprParams.Add(apr_param02)
        Next

        Return aprParams
    End Function
    ''' <summary>
    ''' Returns the first entry whose name matches once both sides are lower-cased, skipping entries
    ''' with an empty name. Returns Nothing when none matches.
    ''' </summary>
    Friend Shared Function GetAprParam(ByVal aprParams As List(Of AprParam), ByVal paramName As String) As AprParam
        Dim returnParam As AprParam = Nothing
        For Each apr_param As AprParam In aprParams
            If apr_param.Name > "" AndAlso apr_param.Name.ToLower = paramName.ToLower Then
                returnParam = apr_param
                Exit For
            End If
        Next
        Return returnParam
    End Function
    ''' <summary>
    ''' Returns "" both when the name is absent and when its value is empty, so callers cannot tell
    ''' these apart.
    ''' </summary>
    Public Shared Function GetAprParamValue(ByVal aprParams As List(Of AprParam), ByVal paramName As String) As String
        Dim apr_param As AprParam = aprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, paramName))
        If apr_param IsNot Nothing Then Return apr_param.Value
        Return ""
    End Function
    ''' <summary>
    ''' Changes the first matching entry in place, so the caller's AprParam object is updated. An
    ''' absent name is appended at the end.
    ''' </summary>
    Public Shared Sub SetAprParamValue(ByRef aprParams As List(Of AprParam), ByVal paramName As String, ByVal paramValue As String)
        Dim apr_param As AprParam = aprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, paramName))
        If apr_param Is Nothing Then
            aprParams.Add(New AprParam(paramName, paramValue))
        Else
            apr_param.Value = paramValue
        End If
    End Sub
#End Region
#Region " Serialize Params "
    ''' <summary>
    ''' Inverse of StringToAprParams for a cleaned string: entries are joined by "|" and the
    ''' trailing separator is removed. So [a=1, b=2] becomes "a=1|b=2", and an empty list becomes
    ''' "".
    ''' </summary>
    Public Shared Function SerializeAprParams(ByVal aprParams As List(Of AprParam)) As String
        Dim result As New System.Text.StringBuilder
        For Each apr_param As AprParam In aprParams
            result.AppendFormat("{0}={1}{2}", apr_param.Name, apr_param.Value, "|")
        Next
        If result.Length > 0 Then result.Remove(result.Length - "|".Length, "|".Length)
        Return result.ToString
    End Function
#End Region
#Region " Skip List "
    Friend Shared Function StringToAprSkipParams(ByVal SkipListValue As String) As List(Of AprSkipParam)
		Dim aprParams As New List(Of AprSkipParam)

		' Entries are separated by "::" and need an "=", so "vol=no::bad::tone=yes" yields two
		' skip entries.
		Dim arrParams As String() = Split(SkipListValue, "::")
		For Each strTempParam As String In arrParams
			If strTempParam > "" AndAlso strTempParam.IndexOf("=") > -1 Then
				Dim tempParamName As String = strTempParam.Substring(0, strTempParam.IndexOf("="))
				Dim tempParamValue As String = strTempParam.Substring(strTempParam.IndexOf("=") + 1)
				aprParams.Add(New AprSkipParam(tempParamName, tempParamValue))
			End If
		Next

        Return aprParams
    End Function
    ''' <summary>
    ''' NotSet means no change. Only entries already in the skip list are updated, each to the
    ''' upper-case name of skipValue; others keep their original text, and entries without "=" are
    ''' dropped on rewrite. When "\SkipList" is absent, it is added with an empty value.
    ''' </summary>
    Public Shared Sub SetAprSkipValue(ByRef aprParams As List(Of AprParam), ByVal paramName As String, ByVal skipValue As Enums.SkipListValue)
        If skipValue = Enums.SkipListValue.NotSet Then Exit Sub
        Dim aprSkipParams As List(Of AprSkipParam) = PhoneParams.StringToAprSkipParams(PhoneParams.GetAprParamValue(aprParams, "\SkipList"))
        Dim tempListValue As New System.Text.StringBuilder
		For Each apr_sparam As AprSkipParam In aprSkipParams
			If String.Equals(apr_sparam.Name, paramName, StringComparison.OrdinalIgnoreCase) Then
				apr_sparam.SkipValueString = [Enum].GetName(GetType(Enums.SkipListValue), skipValue).ToUpper
				apr_sparam.SkipValueType = skipValue
			End If
			tempListValue.AppendFormat("{0}={1}{2}", apr_sparam.Name, apr_sparam.SkipValueString, "::")
		Next
        If tempListValue.Length > 0 Then tempListValue.Remove(tempListValue.Length - "::".Length, "::".Length)
        PhoneParams.SetAprParamValue(aprParams, "\SkipList", tempListValue.ToString)
    End Sub
#End Region

End Class
End Namespace
