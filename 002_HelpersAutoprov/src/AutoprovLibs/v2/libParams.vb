' Builds and edits a provisioning parameter set made of Name=Value params plus a skip list of
' per-name skip rules, parsed from newline-separated text in which a line starting "\skiplist="
' carries "::"-separated Name=Value skip entries. GetParams(schemeGUID, groupGUID) layers stored
' editor params, scheme params and group params in that order through OverrideParams, then reads
' base_params.xml through ReadBaseParams. ReadBaseParams deserializes the groups, expands the
' account group into MaxProxies numbered copies and collects their enabled params. Instance
' methods then look up, set or merge params and skip entries by name through StringsEqual.
' ConcatXmlParamsAndSkips reshapes both lists to the XML definitions, and ToString flattens them
' back to text.
Imports HelpersObnorelPublic.Common
Imports System.IO
Imports System.Xml.Serialization
Imports HelpersAutoprov

Namespace AutoprovLibs.v2
Public Class libParams

#Region "Properties"
    ''' <summary>
    ''' Stays Nothing until GetParams(schemeGUID, groupGUID) assigns the result of ReadBaseParams;
    ''' ConcatXmlParamsAndSkips reads it, so that call must come first.
    ''' </summary>
    Public Property BaseParams As Structures.BaseParams
    ''' <summary>
    ''' Lookups take the first match by name, and the constructors add each line without checking,
    ''' so duplicate names can exist.
    ''' </summary>
    Public Property AprParams As New List(Of AprParam)
    Public Property AprSkipList As New List(Of AprSkip)


#End Region


#Region "Constructors"
    ''' <summary>
    ''' Both lists start empty through their initializers and BaseParams stays Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' One entry per line: a line beginning "\skiplist=" (any case) feeds AprSkipList, and every
    ''' other non-empty line becomes an AprParam split at its first "=". Unlike GetParams, this
    ''' constructor does not skip lines starting with ";", so such lines become params.
    ''' </summary>
    Public Sub New(dbParams As String)
        Dim lines() As String = Split(dbParams, Environment.NewLine)
        For Each line As String In lines
            If line > "" Then
                If line.StartsWith("\skiplist=", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim skipList As String = line.Substring("\skiplist=".Length)
                    ' Example: "\skiplist=\A=always::\B" gives the pieces "\A=always" and "\B";
                    ' only the first contains "=", so one AprSkip named "\A" is added and "\B" is
                    ' dropped.
                    Dim paramSkipLines() As String = Split(skipList, "::")
                    For Each paramSkipLine As String In paramSkipLines
                        If paramSkipLine > "" Then
                            If paramSkipLine.IndexOf("=") > -1 Then
                                AprSkipList.Add(New AprSkip(paramSkipLine))
                            End If
                        End If
                    Next
                Else
                    AprParams.Add(New AprParam(line))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does the same split from name/value pairs that are already separated: the entry named
    ''' "\SkipList" holds the "::" list and is matched with "=" rather than with the
    ''' case-insensitive prefix test used for text. Other entries are copied into new AprParam
    ''' objects, and their Type stays at its default.
    ''' </summary>
    Public Sub New(PhoneParams_AprParams As List(Of HelpersAutoprov.PhoneParams.AprParam))
        For Each phoneParam As HelpersAutoprov.PhoneParams.AprParam In PhoneParams_AprParams
            If phoneParam.Name = "\SkipList" Then
                Dim skipList As String = phoneParam.Value
                Dim paramSkipLines() As String = Split(skipList, "::")
                For Each paramSkipLine As String In paramSkipLines
                    If paramSkipLine > "" Then
                        If paramSkipLine.IndexOf("=") > -1 Then
                            AprSkipList.Add(New AprSkip(paramSkipLine))
                        End If
                    End If
                Next
            Else
                AprParams.Add(New AprParam With {.Name = phoneParam.Name, .Value = phoneParam.Value})
            End If
        Next
    End Sub
#End Region


#Region "Shared Subs"
    ''' <summary>
    ''' Loads the parameter definitions from XML, fills the typed fields that deserialization leaves
    ''' raw, expands the account group into maxProxies copies and collects the usable params into
    ''' the result's AprParams.
    ''' </summary>
    Public Shared Function ReadBaseParams(maxProxies As Integer) As Structures.BaseParams

        Dim collectedTypes() As Structures.BaseParams.Enums.xwcg_param_type = _
            New Structures.BaseParams.Enums.xwcg_param_type() {Structures.BaseParams.Enums.xwcg_param_type.TextBox, Structures.BaseParams.Enums.xwcg_param_type.Password, Structures.BaseParams.Enums.xwcg_param_type.CheckBox, Structures.BaseParams.Enums.xwcg_param_type.DropDownList, Structures.BaseParams.Enums.xwcg_param_type.TextBoxFile, Structures.BaseParams.Enums.xwcg_param_type.TextArea}

        Dim filePath As String = Path.Combine("C:/NinjaAutoprovAppData/", "base_params.xml")
        Dim readError As Exception = Nothing
        Dim xmlString As String = HelpersObnorelPublic.InOut.ReadTextData(filePath, readError)
        Dim xmlError As Exception = Nothing
        Dim xwcg As Structures.BaseParams = HelpersObnorelPublic.Data.XMLtoGeneric(Of Structures.BaseParams)(xmlString, "xwcg", xmlError)
        ' A Nothing result raises an exception whose inner exception is readError if reading
        ' failed, otherwise xmlError.
        If xwcg Is Nothing Then Throw New System.Exception("Cannot read " & filePath, If(readError, xmlError))
        ' tempType holds the raw integer attribute; turning it into a string lets Enum.TryParse
        ' fill Type by numeric value, e.g. 9 becomes "9" and then TextArea. The group params below
        ' use the same pattern.
        For Each radioBox As Structures.BaseParams.xwcg_baseparams_radiobox In xwcg.Params.RadioBoxes
            Dim tempType As String = CStr(radioBox.tempType)
            [Enum].TryParse(tempType, radioBox.Type)
        Next
        For Each group As Structures.BaseParams.xwcg_group In xwcg.Params.Groups
            For Each param As Structures.BaseParams.xwcg_group.xwcg_param In group.Params
                Dim tempType As String = CType(param.tempType, String)
                [Enum].TryParse(tempType, param.Type)
                Dim tempDataType As String = CStr(param.tempDataType)
                [Enum].TryParse(tempDataType, param.DataType)
                ' The value attribute holds "name=value": "\Net\Port=5060" gives ParamName
                ' "\Net\Port" and ParamValue "5060". Split cuts at every "=", so only the text
                ' between the first and second "=" is kept, and a value without "=" leaves
                ' ParamValue unset.
                Dim valueParts() As String = Split(param.Value, "=")
                param.ParamName = valueParts(0)
                If param.Type = Structures.BaseParams.Enums.xwcg_param_type.TextArea Then
                    param.ParamValue = param.CDATA
                Else
                    If valueParts.Length > 1 Then
                        param.ParamValue = valueParts(1)
                    End If
                End If
            Next
        Next

        ' Every group except the account template gets an ID from NewGUID(16); this runs before
        ' cloning, so the copies made below are not touched.
        For Each group As Structures.BaseParams.xwcg_group In xwcg.Params.Groups.FindAll(Function(x) x.GroupId <> "AccountManagment")
            group.ID = NewGUID(16)
        Next

        ' The account template is replaced by maxProxies copies with GroupId "AccountManagment_0"
        ' upward and the index appended directly to the label, e.g. maxProxies 2 and label
        ' "Account" give "Account0" and "Account1". The copies are appended and the template is
        ' removed, so it never reaches the collection loop; maxProxies of 0 or less leaves no
        ' account group.
        Dim toRemoveGroup As Structures.BaseParams.xwcg_group = xwcg.Params.Groups.Find(Function(x) StringsEqual(x.GroupId, "AccountManagment"))
        If Not toRemoveGroup Is Nothing Then
            Dim groupId As String = toRemoveGroup.GroupId
            Dim groupLabel As String = toRemoveGroup.GroupLabel
            For i As Integer = 0 To maxProxies - 1
                ' Every copy carries its own index, but the param objects themselves come from the
                ' template.
                Dim newGroup As Structures.BaseParams.xwcg_group = CType(toRemoveGroup.Clone(), Structures.BaseParams.xwcg_group)
                newGroup.GroupId = String.Format("{0}_{1}", groupId, i)
                newGroup.GroupLabel = String.Format("{0}{1}", groupLabel, i)
                newGroup.IsAccountManagment = True
                newGroup.AccountManagmentIndex = i
                xwcg.Params.Groups.Add(newGroup)
            Next
            xwcg.Params.Groups.Remove(toRemoveGroup)
        End If

        For Each group As Structures.BaseParams.xwcg_group In xwcg.Params.Groups.FindAll(Function(x) x.Enabled)
            ' Only enabled params with a name and a type listed in collectedTypes are collected.
            ' NotSet and the separator and row types are left out.
            For Each _param As Structures.BaseParams.xwcg_group.xwcg_param In group.Params.FindAll(Function(x) x.Enabled And x.ParamName > "" And System.Array.IndexOf(Of Structures.BaseParams.Enums.xwcg_param_type)(collectedTypes, x.Type) > -1)
                ' In account copies the name is rewritten with the copy's index:
                ' "\Accounts\Account\User" in copy 2 becomes "\Accounts\Account_2\User". Substring
                ' drops as many characters as "\Accounts\Account\" has, so account params are
                ' expected to start with that prefix.
                Dim paramName As String = _param.ParamName
                If group.IsAccountManagment Then
                    paramName = String.Format("\Accounts\Account_{0}\", group.AccountManagmentIndex) &
                        _param.ParamName.Substring("\Accounts\Account\".Length)
                End If
                ' This list, not the instance's AprParams, receives the collected params with
                ' their types and the numbered account names.
                xwcg.AprParams.Add(New AprParam With {.Name = paramName, .Value = _param.ParamValue, .Type = _param.Type})
            Next
        Next
        Return xwcg

    End Function


    ''' <summary>
    ''' Merges by name: a match gets only its Value replaced (Name and Type stay), and an unmatched
    ''' overriding object is appended itself, not a copy. Example: params {\A=1} with overriding
    ''' {\A=2, \B=3} gives {\A=2, \B=3}; when a name repeats in overridingParams, the later value
    ''' wins because the first one is found by then.
    ''' </summary>
    Public Shared Sub OverrideParams(ByRef params As List(Of AprParam), overridingParams As List(Of AprParam))
        For Each oParam As AprParam In overridingParams
            Dim p As AprParam = params.Find(Function(x) StringsEqual(x.Name, oParam.Name))
            If p Is Nothing Then
                params.Add(oParam)
            Else
                p.Value = oParam.Value
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns "" when no param has that name; a param parsed from a line without "=" returns its
    ''' Value, which is Nothing.
    ''' </summary>
    Public Shared Function GetParamValue(params As List(Of AprParam), paramName As String) As String
        Dim foundParam As AprParam = params.Find(Function(x) StringsEqual(x.Name, paramName))
        If Not foundParam Is Nothing Then
            Return foundParam.Value
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' True only for the value "1" or for "true" as StringsEqual compares it; a missing param, an
    ''' empty value or any other text gives False.
    ''' </summary>
    Public Shared Function ParamValueIsTrue(params As List(Of AprParam), paramName As String) As Boolean
        Dim foundParam As AprParam = params.Find(Function(x) StringsEqual(x.Name, paramName))
        If Not foundParam Is Nothing Then
            Return foundParam.Value = "1" Or StringsEqual(foundParam.Value, "true")
        End If
        Return False
    End Function

#End Region


#Region "Class functions"
    ''' <summary>
    ''' Instance form of the shared lookup, searching this object's AprParams with the same ""
    ''' result on a miss.
    ''' </summary>
    Public Function GetParamValue(paramName As String) As String
        Dim foundParam As AprParam = AprParams.Find(Function(x) StringsEqual(x.Name, paramName))
        If Not foundParam Is Nothing Then
            Return foundParam.Value
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Instance form of the shared test, with the same "1" or "true" rule.
    ''' </summary>
    Public Function ParamValueIsTrue(paramName As String) As Boolean
        Dim foundParam As AprParam = AprParams.Find(Function(x) StringsEqual(x.Name, paramName))
        If Not foundParam Is Nothing Then
            Return foundParam.Value = "1" Or StringsEqual(foundParam.Value, "true")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Changes existing params only; an unknown name is ignored and nothing is appended.
    ''' </summary>
    Public Sub SetParamValue(paramName As String, value As String)
        Dim p As AprParam = AprParams.Find(Function(x) StringsEqual(x.Name, paramName))
        If Not p Is Nothing Then
            p.Value = value
        End If
    End Sub


    ''' <summary>
    ''' An existing name is updated only when overwriteIfExists is set, and a missing name is
    ''' appended only when appendIfNotExists is set; with both False the list is unchanged.
    ''' </summary>
    Public Sub SetParamValue(paramName As String, value As String, overwriteIfExists As Boolean, appendIfNotExists As Boolean)
        Dim p As AprParam = AprParams.Find(Function(x) StringsEqual(x.Name, paramName))
        If p Is Nothing Then
            If appendIfNotExists Then
                AprParams.Add(New AprParam With {.Name = paramName, .Value = value})
            End If
        Else
            If overwriteIfExists Then
                p.Value = value
            End If
        End If
    End Sub


    ''' <summary>
    ''' Follows the same flag rules on the skip list; Value is rewritten as the upper-case enum name
    ''' so it stays in step with ValueType, which is the form ToString writes.
    ''' </summary>
    Public Sub SetSkipValue(paramName As String, skipValueType As HelpersAutoprov.Enums.SkipListValue, overwriteIfExists As Boolean, appendIfNotExists As Boolean)
        Dim s As AprSkip = AprSkipList.Find(Function(x) StringsEqual(x.Name, paramName))
        If s Is Nothing Then
            If appendIfNotExists Then
                AprSkipList.Add(New AprSkip(paramName, skipValueType))
            End If
        Else
            If overwriteIfExists Then
                s.ValueType = skipValueType
                s.Value = [Enum].GetName(GetType(HelpersAutoprov.Enums.SkipListValue), skipValueType).ToUpper()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every entry whose name and type both match; an entry with the same name but a
    ''' different type stays.
    ''' </summary>
    Public Sub RemoveSkipItem(paramName As String, skipValueType As HelpersAutoprov.Enums.SkipListValue)
        AprSkipList.RemoveAll(Function(x) x.ValueType = skipValueType And StringsEqual(x.Name, paramName))
    End Sub


#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' Loads ErrorParams for one message type with empty scheme and group arguments; lines starting
    ''' ";" are treated as comments, and BaseParams is not read here.
    ''' </summary>
    Public Shared Function GetParams(messageType As AutoprovConsts.MessageTypes) As libParams
        Dim libParams As New libParams With {
            .AprParams = New List(Of AprParam)(),
            .AprSkipList = New List(Of AprSkip)()
        }
        Dim dbParams As String = Queries.Params.GetParams("", "", AutoprovConsts.ParamsTypes.ErrorParams, messageType)
        Dim lines() As String = Split(dbParams, Environment.NewLine)
        For Each line As String In lines
            If line > "" AndAlso Not line.StartsWith(";") Then
                If line.StartsWith("\skiplist=", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim skipList As String = line.Substring("\skiplist=".Length)
                    Dim paramSkipLines() As String = Split(skipList, "::")
                    For Each paramSkipLine As String In paramSkipLines
                        If paramSkipLine > "" Then
                            If paramSkipLine.IndexOf("=") > -1 Then
                                libParams.AprSkipList.Add(New AprSkip(paramSkipLine))
                            End If
                        End If
                    Next
                Else
                    libParams.AprParams.Add(New AprParam(line))
                End If
            End If
        Next
        Return libParams
    End Function

    ''' <summary>
    ''' Passes an empty group, so the group override layer is skipped.
    ''' </summary>
    Public Shared Function GetParams(schemeGUID As String) As libParams
        Return GetParams(schemeGUID, "")
    End Function

    ''' <summary>
    ''' An empty schemeGUID returns empty lists and a Nothing BaseParams without any query.
    ''' </summary>
    Public Shared Function GetParams(schemeGUID As String, groupGUID As String) As libParams
        Dim libParams As New libParams With {
            .AprParams = New List(Of AprParam)(),
            .AprSkipList = New List(Of AprSkip)()
        }
        If schemeGUID = "" Then
            Return libParams
        End If

        ' Layer one holds the editor custom params; only this layer can supply the skip list.
        Dim dbEditorCustomParams As String = Queries.Params.GetParams(schemeGUID, "", AutoprovConsts.ParamsTypes.EditorCustomParams, AutoprovConsts.MessageTypes.NotSet)
        Dim linesEditorCustomParams() As String = Split(dbEditorCustomParams, Environment.NewLine)
        For Each lineEditorCustomParams As String In linesEditorCustomParams
            If lineEditorCustomParams > "" AndAlso Not lineEditorCustomParams.StartsWith(";") Then
                If lineEditorCustomParams.StartsWith("\skiplist=", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim skipList As String = lineEditorCustomParams.Substring("\skiplist=".Length)
                    Dim paramSkipLines() As String = Split(skipList, "::")
                    For Each paramSkipLine As String In paramSkipLines
                        If paramSkipLine > "" Then
                            If paramSkipLine.IndexOf("=") > -1 Then
                                libParams.AprSkipList.Add(New AprSkip(paramSkipLine))
                            End If
                        End If
                    Next
                Else
                    libParams.AprParams.Add(New AprParam(lineEditorCustomParams))
                End If
            End If
        Next

        Dim _overrideParams As New List(Of AprParam)()
        ' Layer two holds the scheme params and goes through OverrideParams, so equal names
        ' replace editor values and new names are appended; a "\skiplist=" line here becomes an
        ' ordinary param.
        Dim dbOverrideParams As String = Queries.Params.GetParams(schemeGUID, "", AutoprovConsts.ParamsTypes.Params, AutoprovConsts.MessageTypes.NotSet)
        Dim linesOverrideParams() As String = Split(dbOverrideParams, Environment.NewLine)
        For Each linesOverrideParam As String In linesOverrideParams
            If linesOverrideParam > "" AndAlso Not linesOverrideParam.StartsWith(";") Then
                _overrideParams.Add(New AprParam(linesOverrideParam))
            End If
        Next
        OverrideParams(libParams.AprParams, _overrideParams)

        ' Group params are applied last, so they win over both earlier layers.
        If groupGUID > "" Then
            Dim _overrideGroupParams As New List(Of AprParam)()
            Dim dbGroupOverrideParams As String = Queries.Params.GetGroupParams(groupGUID)
            Dim linesGroupOverrideParams() As String = Split(dbGroupOverrideParams, Environment.NewLine)
            For Each linesGroupOverrideParam As String In linesGroupOverrideParams
                If linesGroupOverrideParam > "" AndAlso Not linesGroupOverrideParam.StartsWith(";") Then
                    _overrideGroupParams.Add(New AprParam(linesGroupOverrideParam))
                End If
            Next
            OverrideParams(libParams.AprParams, _overrideGroupParams)
        End If

        ' The number of account copies comes from "\System\MaxProxies" after all layers. A failed
        ' TryParse sets maxProxies to 0 and Math.Max lifts it to 1: "3" gives 3, while "abc", "-2"
        ' or a missing param give 1.
        Dim maxProxies As Integer = 1
        Dim maxProxiesParam As AprParam = libParams.AprParams.Find( _
                Function(x) StringsEqual(x.Name, "\System\MaxProxies"))
        If Not maxProxiesParam Is Nothing Then
            Integer.TryParse(maxProxiesParam.Value, maxProxies)
            maxProxies = Math.Max(maxProxies, 1)
        End If

        libParams.BaseParams = ReadBaseParams(maxProxies)
        Return libParams
    End Function
#End Region

#Region "Subs for ADMIN"
    ''' <summary>
    ''' Each entry is applied under its own flags; appended entries are new AprParam objects
    ''' carrying only Name and Value.
    ''' </summary>
    Public Sub ConcatParams(paramsExtended As List(Of AprParamExtended))
        For Each pExt As AprParamExtended In paramsExtended
            Dim p As AprParam = AprParams.Find(Function(x) StringsEqual(x.Name, pExt.Name))
            If p Is Nothing Then
                If pExt.AppendParamIfNotExists Then
                    AprParams.Add(New AprParam With {.Name = pExt.Name, .Value = pExt.Value})
                End If
            Else
                If pExt.OverwriteExistingValue Then
                    p.Value = pExt.Value
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Unlike ConcatParams this has no flags: unknown names are added as new AprSkip objects, and
    ''' known ones take the incoming type and its upper-case name.
    ''' </summary>
    Public Sub ConcatSkips(skips As List(Of AprSkip))
        For Each skip As AprSkip In skips
            Dim s As AprSkip = AprSkipList.Find(Function(x) StringsEqual(x.Name, skip.Name))
            If s Is Nothing Then
                AprSkipList.Add(New AprSkip(skip.Name, skip.ValueType))
            Else
                s.ValueType = skip.ValueType
                s.Value = [Enum].GetName(GetType(HelpersAutoprov.Enums.SkipListValue), skip.ValueType).ToUpper()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs BaseParams set. Walks every param of every group in XML order, enabled or not and of
    ''' any type; account copies yield template names such as "\Accounts\Account\User", not numbered
    ''' ones. Existing params are kept as the same objects with their current values, and missing
    ''' ones get the XML default plus an ALWAYS skip entry; params the XML does not define are
    ''' dropped, and the old skip list is discarded.
    ''' </summary>
    Public Sub ConcatXmlParamsAndSkips()
        Dim newAprParams As New List(Of AprParam)()
        Dim newSkipList As New List(Of AprSkip)()
        For Each group As Structures.BaseParams.xwcg_group In BaseParams.Params.Groups
            For Each param As Structures.BaseParams.xwcg_group.xwcg_param In group.Params
                ' Cloned account groups share their params: each name is taken once.
                If newAprParams.Exists(Function(x) StringsEqual(x.Name, param.ParamName)) Then Continue For
                Dim p As AprParam = AprParams.Find(Function(x) StringsEqual(x.Name, param.ParamName))
                If p Is Nothing Then
                    newAprParams.Add(New AprParam() With {.Name = param.ParamName, .Value = param.ParamValue})
                    newSkipList.Add(New AprSkip(param.ParamName, HelpersAutoprov.Enums.SkipListValue.ALWAYS))
                Else
                    newAprParams.Add(p)
                End If
            Next
        Next
        AprParams = newAprParams
        AprSkipList = newSkipList
    End Sub

    Public Overrides Function ToString() As String
        ' The sorted lists are assigned back, so calling ToString reorders this object's lists.
        AprSkipList = AprSkipList.OrderBy(Function(x) x.Name).ToList()
        AprParams = AprParams.OrderBy(Function(x) x.Name).ToList()
        Dim lines As New ArrayList
        Dim skips As New ArrayList
        For Each skipItem As AprSkip In AprSkipList
            skips.Add(String.Format("{0}={1}", skipItem.Name, skipItem.Value))
        Next
        ' The first segment is the skip entries joined with "::", added even when the list is
        ' empty; no "\skiplist=" prefix is written.
        lines.Add(ArrayToString(skips, "::"))
        For Each paramItem As AprParam In AprParams
            lines.Add(String.Format("{0}={1}", paramItem.Name, paramItem.Value))
        Next
        ' Example: skips {\B=ALWAYS, \A=ALWAYS} and params {\X=1} give the pieces
        ' "\A=ALWAYS::\B=ALWAYS" (from the "::" join) and "\X=1", passed to ArrayToString with
        ' "|".
        Return ArrayToString(lines, "|")
    End Function
#End Region


    ''' <summary>
    ''' These nested classes carry XmlSerializer attributes that match the base_params.xml layout
    ''' read by ReadBaseParams.
    ''' </summary>
    Public Class Structures
        Public Class BaseParams
            <XmlElement("xwcg_params")> Public Property Params As xwcg_params
            <XmlArray("xwcg_lists"), XmlArrayItem("xwcg_list")> Public Property Lists As List(Of xwcg_list)
            Public Property AprParams As List(Of AprParam)

            Public Class Enums
                ''' <summary>
                ''' XmlEnum maps the numeric attribute text to members; ReadBaseParams collects only
                ''' params whose type is in its collectedTypes array.
                ''' </summary>
                Enum xwcg_param_type
                    <XmlEnum("0")> NotSet = 0
                    <XmlEnum("1")> TextBox = 1
                    <XmlEnum("2")> CheckBox = 2
                    <XmlEnum("3")> DropDownList = 3
                    <XmlEnum("4")> Password = 4
                    <XmlEnum("5")> TextBoxFile = 5
                    <XmlEnum("9")> TextArea = 9
                    <XmlEnum("10")> DoesNotShowTheForObject = 10
                    <XmlEnum("11")> EmptySeparatorRow = 11
                    <XmlEnum("12")> LineSeparatorRow = 12
                    <XmlEnum("13")> TextSeperator = 13
                End Enum

                Enum xwcg_param_data_type
                    <XmlEnum("0")> NotSet = 0
                    <XmlEnum("1")> [String] = 1
                    <XmlEnum("2")> [Integer] = 2
                    <XmlEnum("3")> [Boolean] = 3
                End Enum

                Enum xwcg_baseparams_radiobox_type
                    <XmlEnum("1")> Always = 1
                    <XmlEnum("2")> DontUseIfExists = 2
                    <XmlEnum("3")> UseIfDoesNotExists = 3
                    <XmlEnum("4")> PhoneValue = 4
                    <XmlEnum("5")> DefaultValue = 5
                End Enum
            End Class

            Public Class xwcg_params
                <XmlArray("xwcg_baseparams"), XmlArrayItem("xwcg_baseparams_radiobox")> Public Property RadioBoxes As List(Of xwcg_baseparams_radiobox)
                <XmlElement("xwcg_group")> Public Property Groups As List(Of xwcg_group)
            End Class

            ''' <summary>
            ''' tempType is the raw attribute, and ReadBaseParams fills Type from it.
            ''' </summary>
            Public Class xwcg_baseparams_radiobox
                <XmlAttribute("enabled")> Public Property Enabled As Boolean
                <XmlAttribute("type")> Public Property tempType As Integer
                Public Property Type As Enums.xwcg_baseparams_radiobox_type
            End Class

            ''' <summary>
            ''' ID, IsAccountManagment and AccountManagmentIndex are set by ReadBaseParams, not read
            ''' from XML attributes.
            ''' </summary>
            Public Class xwcg_group
                Implements ICloneable

                ''' <summary>
                ''' MemberwiseClone is shallow, so a copy shares Params and both codec lists with
                ''' its source.
                ''' </summary>
                Public Function Clone() As Object Implements ICloneable.Clone
                    Return Me.MemberwiseClone()
                End Function

                Public Property ID As String
                <XmlAttribute("enabled")> Public Property Enabled As Boolean
                <XmlAttribute("isBrand")> Public Property IsBrand As Boolean
                <XmlAttribute("groupId")> Public Property GroupId As String
                <XmlAttribute("groupLabel")> Public Property GroupLabel As String
                <XmlElement("xwcg_param")> Public Property Params As List(Of xwcg_param)
                <XmlArray("xwcg_codecs"), XmlArrayItem("xwcg_codec")> Public Property AudioCodecs As List(Of xwcg_codec)
                <XmlArray("xwcg_video_codecs"), XmlArrayItem("xwcg_video_codec")> Public Property VideoCodecs As List(Of xwcg_codec)
                Public Property IsAccountManagment As Boolean
                Public Property AccountManagmentIndex As Integer

                ''' <summary>
                ''' The value attribute packs "name=value", and CDATA is the element text used as
                ''' the value for TextArea params.
                ''' </summary>
                Public Class xwcg_param
                    Public Property ID As String
                    <XmlAttribute("enabled")> Public Property Enabled As Boolean
                    <XmlAttribute("type")> Public Property tempType As UShort
                    <XmlAttribute("data_type")> Public Property tempDataType As Integer
                    <XmlAttribute("disable_radio")> Public Property DisableRadio As Integer
                    <XmlAttribute("xwcg_list")> Public Property XWCGList As String
                    <XmlAttribute("label")> Public Property Label As String
                    <XmlAttribute("value")> Public Property Value As String
                    <XmlAttribute("BitPattern")> Public Property BitPattern As String
                    <XmlText> Public Property CDATA As String
                    <XmlAttribute("width")> Public Property Width As Integer
                    <XmlAttribute("height")> Public Property Height As Integer
                    <XmlAttribute("maxLength")> Public Property MaxLength As Integer
                    ''' <summary>
                    ''' ParamName, ParamValue, Type and DataType are filled by ReadBaseParams from
                    ''' the raw attributes above.
                    ''' </summary>
                    Public Property ParamName As String
                    Public Property ParamValue As String
                    Public Property Type As Structures.BaseParams.Enums.xwcg_param_type
                    Public Property DataType As Structures.BaseParams.Enums.xwcg_param_data_type
                End Class


                Public Class xwcg_codec
                    <XmlAttribute("enabled")> Public Property Enabled As Boolean
                    <XmlAttribute("position")> Public Property Position As Integer
                    <XmlAttribute("code")> Public Property Code As Integer
                    <XmlAttribute("name")> Public Property Name As String
                End Class
            End Class

            Public Class xwcg_list
                <XmlAttribute("name")> Public Property Name As String
                <XmlElement("list_item")> Public Property ListItems As List(Of xwcg_list_item)

                Public Class xwcg_list_item
                    <XmlAttribute("value")> Public Property Value As String
                    <XmlAttribute("text")> Public Property Text As String
                End Class
            End Class

        End Class
    End Class

    ''' <summary>
    ''' Type is set only for params collected from the XML; params parsed from text keep the default
    ''' NotSet.
    ''' </summary>
    Public Class AprParam
        Public Property Name As String
        Public Property Value As String
        Public Property Type As Structures.BaseParams.Enums.xwcg_param_type

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Splits at the first "=": "\A\B=x=y" gives Name "\A\B" and Value "x=y"; without "=" the
        ''' whole line is the Name and Value stays Nothing, and empty input leaves both Nothing.
        ''' </summary>
        Public Sub New(dbParamLine As String)
            If dbParamLine > "" Then
                If dbParamLine.IndexOf("=") > -1 Then
                    Name = dbParamLine.Substring(0, dbParamLine.IndexOf("="))
                    Value = dbParamLine.Substring(dbParamLine.IndexOf("=") + 1)
                Else
                    Name = dbParamLine
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Input for ConcatParams, where each entry decides for itself whether it may overwrite or
    ''' append.
    ''' </summary>
    Public Class AprParamExtended

        Public Property Name As String
        Public Property Value As String
        Public Property OverwriteExistingValue As Boolean
        Public Property AppendParamIfNotExists As Boolean

        Public Sub New(_name As String, _value As String, _overwriteExistingValue As Boolean, _appendParamIfNotExists As Boolean)
            Name = _name
            Value = _value
            OverwriteExistingValue = _overwriteExistingValue
            AppendParamIfNotExists = _appendParamIfNotExists
        End Sub

    End Class

    ''' <summary>
    ''' Value keeps the text and ValueType the parsed enum; when the text matches a member name
    ''' ignoring case, Value is normalized to that name in upper case.
    ''' </summary>
    Public Class AprSkip

        Public Property Name As String
        Public Property Value As String
        Public Property ValueType As HelpersAutoprov.Enums.SkipListValue


        ''' <summary>
        ''' "always" gives ValueType ALWAYS and Value "ALWAYS"; text that does not parse is kept as
        ''' given and ValueType is left at its default.
        ''' </summary>
        Public Sub New(_name As String, _value As String)
            Name = _name
            Value = _value
            If [Enum].TryParse(Value, True, ValueType) Then
                Value = [Enum].GetName(GetType(HelpersAutoprov.Enums.SkipListValue), ValueType).ToUpper()
            End If
        End Sub

        ''' <summary>
        ''' Builds Value from the enum name, so Value and ValueType agree from the start.
        ''' </summary>
        Public Sub New(_name As String, _valueType As HelpersAutoprov.Enums.SkipListValue)
            Name = _name
            Value = [Enum].GetName(GetType(HelpersAutoprov.Enums.SkipListValue), _valueType).ToUpper()
            ValueType = _valueType
        End Sub

        ''' <summary>
        ''' Splits at the first "=": "\A=always" gives Name "\A" and Value "ALWAYS"; a line without
        ''' "=" leaves every property unset, which is why callers filter such lines first.
        ''' </summary>
        Public Sub New(dbParamSkipLine As String)
            If dbParamSkipLine > "" Then
                If dbParamSkipLine.IndexOf("=") > -1 Then
                    Name = dbParamSkipLine.Substring(0, dbParamSkipLine.IndexOf("="))
                    Value = dbParamSkipLine.Substring(dbParamSkipLine.IndexOf("=") + 1)
                    If [Enum].TryParse(Value, True, ValueType) Then
                        Value = [Enum].GetName(GetType(HelpersAutoprov.Enums.SkipListValue), ValueType).ToUpper()
                    End If
                End If
            End If
        End Sub

    End Class


End Class
End Namespace
