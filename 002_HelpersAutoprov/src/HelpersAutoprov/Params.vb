' Builds and edits the parameter strings of the provisioning setup, which come in two shapes: one
' entry per line, or entries joined by "|". In both shapes an entry is "name=value". The one
' special entry, "\SkipList=", carries "\name=mode" pairs joined by "::". Most flows go through
' getParams, which cleans raw text with GetCleanParams, lays one set over another with
' OverwriteParams, and finishes with ReorderAndConcatSkipList. That last step pulls group
' parameters from XmlParams through GetXmlParams and merges them into the skip list. Every parser
' here relies on GetParamsArray, which splits on a given delimiter and drops entries without "="
' or starting with ";".
Imports System.Text
Imports System.Web

Namespace HelpersAutoprov
Public Class Params
    'enum paramsListDelimiter serve a indicare il tipo di delimitatore nella stringa dei parametri
    Public Enum paramsListDelimiter
        ''' <summary>
        ''' GetParamValue and SetParamValue turn ParamsSeparator into "|" and LineBreak into
        ''' Environment.NewLine.
        ''' </summary>
        ParamsSeparator = 0
        LineBreak = 1
    End Enum

    ''' <summary>
    ''' GetParamString turns each member name into a parameter name by turning "__" into "\", so
    ''' NotSet has no counterpart in the parameter text.
    ''' </summary>
    Public Enum Parameter
        NotSet = 0
        OutlookPlugin__MaxVersion
        OutlookPlugin__IsLicensed
        Tapi__Enabled
        P2PEncryption__Enabled
        DesktopSharing__Enabled
        System__Codecs__1080
        System__Codecs__1080LicenseCount
        System__Videocodecs__1001
        System__Videocodecs__1002
    End Enum

    ''' <summary>
    ''' Each constant has the same name as a member of the Parameter enum, but no code here links
    ''' the two by value.
    ''' </summary>
    Public Class DefaultValues

        Public Const OutlookPlugin__MaxVersion As Integer = 12
        Public Const OutlookPlugin__IsLicensed As Integer = 0

        Public Const Tapi__Enabled As Integer = 0

        Public Const P2PEncryption__Enabled As Integer = 0

        Public Const DesktopSharing__Enabled As Integer = 0


        Public Const System__Codecs__1080 As Integer = 0
        Public Const System__Codecs__1080LicenseCount As Integer = 2

        Public Const System__Videocodecs__1001 As Integer = 0
        Public Const System__Videocodecs__1002 As Integer = 0

    End Class

    ''' <summary>
    ''' A name/value pair produced by GetParamsArray and GetXmlParams; for the "\SkipList" entry,
    ''' paramValue holds the whole "::"-joined list.
    ''' </summary>
    Public Structure STRUCT_PARAM
        Public paramName As String
        Public paramValue As String

        Public Sub New(inParamName As String, inParamValue As String)
            Me.paramName = inParamName
            Me.paramValue = inParamValue
        End Sub
    End Structure

#Region "Public Functions"

    ''' <summary>
    ''' Precedence is editor params first, then user params laid over them; errorParams is used only
    ''' when both of those are empty. Example: editor "\A=1" and user "\A=2" give "\A=2|".
    ''' </summary>
    Public Shared Function getParams(editorParams As String, params As String, errorParams As String) As String
        Dim CleanParams As String = "" 'parametri nel formato per il report

        ' A string that is only an empty line still counts as non-empty here, so errorParams is
        ' skipped and the empty input flows on to GetCleanParams.
        If editorParams = "" And params = "" Then
            'esecuzione nessun profilo utente associato e senza editor, uso params predefiniti dal gest.credenziali
            If errorParams > "" Then
                CleanParams = GetCleanParams(errorParams)
            End If
        Else
            'trasformo i parametri dell'editor predefiniti dal gest. credenziali (come per il report)
            'verifico se ci sono parametri dell'utente registrato , li formatto per il report e sostituisco quelli
            'gia valorizzati dall'editor di creazione profilo utente
            'aggiungendo al file param l'eventuale skip list, ordinata e senza duplicati, senza nessuna modifica
            If editorParams = "" Then
                CleanParams = GetCleanParams(params)
            Else
                CleanParams = GetCleanParams(editorParams)
                If params <> "" Then
                    ' The user's values win for matching names, and the two skip lists are merged
                    ' by ConcatSkipList inside OverwriteParams.
                    CleanParams = OverwriteParams(CleanParams, GetCleanParams(params))
                End If
            End If
        End If

        ' Runs even when CleanParams is empty, in which case ReorderAndConcatSkipList returns "".
        CleanParams = ReorderAndConcatSkipList(CleanParams)

        Return CleanParams

    End Function

    ''' <summary>
    ''' Gets the clean params.
    ''' </summary>
    ''' <param name="inParams">The in params.</param>
    ''' <param name="isGroupParam">if set to <c>true</c> [is group param].</param>
    ''' <returns>System.String.</returns>
    Public Shared Function GetCleanParams(ByRef inParams As String, Optional isGroupParam As Boolean = False) As String
        ' Get the clean params for usage in the generic params file '

        inParams = Replace(inParams, "|", "#")

        ' Because inParams is ByRef, the caller's string itself gets "|" turned into "#" before
        ' splitting, so a literal "|" can never be mistaken for the entry separator of the result.
        Dim parArray As New ArrayList

        If isGroupParam Then
            If inParams > "" Then
                ' In group mode a skip list written over several lines, each ending in "::", is
                ' first joined back into one line so it survives the line split.
                inParams = Replace(inParams, "::" & Environment.NewLine, "::")

                Dim parString() As String
                parString = inParams.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

                For Each s As String In parString
                    ' Group mode keeps only lines beginning with "\", so bare text and ";" comment
                    ' lines are dropped.
                    If s > "" AndAlso s.StartsWith("\") AndAlso s.StartsWith(";") = False Then
                        'Replace autoprov url variables
                        ReplaceParamsVariables(s)

                        parArray.Add(s)
                    End If
                Next
            End If
        Else
            ' Non-group mode keeps every non-empty line that is not a ";" comment, with or without
            ' a leading "\".
            Dim parString() As String = Split(inParams, Environment.NewLine)
            For Each s As String In parString
                If s > "" AndAlso s.StartsWith(";") = False Then
                    'Replace autoprov url variables
                    ReplaceParamsVariables(s)

                    parArray.Add(s)
                End If
            Next
        End If

        ' The kept lines are handed to HelpersObnorelPublic.Common.ArrayToString with "|" as the
        ' separator, giving the report form that OverwriteParams and ReorderAndConcatSkipList
        ' parse.
        Return (HelpersObnorelPublic.Common.ArrayToString(parArray, "|"))

    End Function

    ''' <summary>
    ''' The name match ignores case and the first match wins; an absent name and an empty value both
    ''' come back as "".
    ''' </summary>
    Public Shared Function GetParamValue(ByVal params As String, ByVal paramName As String, Optional ByVal delimiter As paramsListDelimiter = paramsListDelimiter.LineBreak) As String
        'trova il parametro paramName e ne restituisce il valore
        Dim delimiterString As String = Environment.NewLine
        If delimiter = paramsListDelimiter.ParamsSeparator Then
            delimiterString = "|"
        End If

        For Each p As STRUCT_PARAM In GetParamsArray(params, delimiterString)
            If String.Compare(paramName, p.paramName, True) = 0 Then
                Return p.paramValue
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Sets the value of the paramName in the params string
    ''' </summary>
    ''' <param name="params">The params.</param>
    ''' <param name="paramName">Name of the parameter.</param>
    ''' <param name="paramValue">The parameter value.</param>
    ''' <param name="forceAddParam">if paramName is not in params, then force the addition of paramName.</param>
    ''' <param name="delimiter">The delimiter.</param>
    Public Shared Sub SetParamValue(ByRef params As StringBuilder, paramName As String, paramValue As String, forceAddParam As Boolean, delimiter As paramsListDelimiter)

        ' Rebuilds the whole list, so entries without "=" and ";" comments are dropped. Every
        ' entry, the last included, ends with the delimiter.
        Dim delimiterString As String = Environment.NewLine
        If delimiter = paramsListDelimiter.ParamsSeparator Then
            delimiterString = "|"
        End If

        Dim paramFound As Boolean = False
        Dim stringParams As String = params.ToString

        ' params is ByRef, so the caller receives this new StringBuilder instance rather than the
        ' one it passed in.
        params = New StringBuilder
        For Each p As STRUCT_PARAM In GetParamsArray(stringParams, delimiterString)
            ' Unlike GetParamValue, this match is case-sensitive, and every entry with the name
            ' gets the new value, not only the first.
            If p.paramName = paramName Then
                paramFound = True
                params.AppendFormat("{0}={1}{2}", p.paramName, paramValue, delimiterString)
            Else
                ' Leading "=" signs left over from values such as "\A==x" are trimmed, giving
                ' "\A=x"; the value of the replaced entry is not trimmed.
                While p.paramValue > "" AndAlso p.paramValue.StartsWith("=")
                    p.paramValue = p.paramValue.Substring(1)
                End While
                params.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, delimiterString)
            End If
        Next
        ' The name is appended only when forceAddParam is set; otherwise a missing name leaves the
        ' list unchanged apart from the rebuild.
        If paramFound = False And forceAddParam Then
            params.AppendFormat("{0}={1}{2}", paramName, paramValue, delimiterString)
        End If

    End Sub

    ''' <summary>
    ''' skipParams may come with or without the "\SkipList=" prefix, and the result always has it.
    ''' Example: "\SkipList=\A=X::\B=Y" with \B set to Z gives "\SkipList=\A=X::\B=Z::", with a
    ''' trailing "::".
    ''' </summary>
    Public Shared Sub SetSkipValue(ByRef skipParams As String, skipParamName As String, skipParamValue As String, forceAddParam As Boolean)

        Dim paramFound As Boolean = False

        Dim skipString As New StringBuilder
        skipString.Append("\SkipList=")
        ' Skips "\SkipList" plus one more character, the "=", so only the "::"-joined pairs are
        ' parsed.
        If skipParams > "" AndAlso skipParams.StartsWith("\SkipList") Then
            skipParams = skipParams.Substring("\SkipList".Length + 1)
        End If
        For Each p As STRUCT_PARAM In GetParamsArray(skipParams, "::")
            If p.paramName = skipParamName Then
                paramFound = True
                skipString.AppendFormat("{0}={1}{2}", p.paramName, skipParamValue, "::")
            Else
                skipString.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "::")
            End If
        Next
        If paramFound = False And forceAddParam Then
            skipString.AppendFormat("{0}={1}{2}", skipParamName, skipParamValue, "::")
        End If

        ' With empty input and no forced add, the result is the bare "\SkipList=".
        skipParams = skipString.ToString

    End Sub

    ''' <summary>
    ''' Looks for "%Name%" for each member of AutoprovConsts.paramsVariables; other placeholders are
    ''' left in place as written.
    ''' </summary>
    Private Shared Sub ReplaceParamsVariables(ByRef inParam As String)
        'Replace autoprov url variables
        For Each i As AutoprovConsts.paramsVariables In [Enum].GetValues(GetType(AutoprovConsts.paramsVariables))
            Dim variableName As String = String.Format("%{0}%", [Enum].GetName(GetType(AutoprovConsts.paramsVariables), i))
            If inParam.IndexOf(variableName) > -1 Then
                Select Case i
                    Case AutoprovConsts.paramsVariables.AutoprovBaseURL
                        ' Outside a web request there is no application state, so the placeholder
                        ' stays unreplaced.
                        If HttpContext.Current IsNot Nothing Then
                            Dim lic As XLicense.Lic = HttpContext.Current.Application.Item("AppVarName_License")
                            inParam = Replace(inParam, variableName, lic.autoprovURL)
                        End If
                        ' Leaves the loop once the base URL placeholder has been handled, whether
                        ' or not a request was present.
                        Exit For
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Result order is the merged skip list, then the newParams entries in their own order, then
    ''' the origParams entries whose names newParams lacks; each entry ends with "|". Example: orig
    ''' "\A=1|\B=2" and new "\B=3" give "\B=3|\A=1|".
    ''' </summary>
    Public Shared Function OverwriteParams(origParams As String, newParams As String) As String
        Dim origSkipList As String = ""
        Dim newSkipList As String = ""

        Dim filterParams As New ArrayList

        Dim origParamsArray As ArrayList = GetParamsArray(origParams, "|")
        Dim newParamsArray As ArrayList = GetParamsArray(newParams, "|")

        'mantiene l'ultima skiplist trovata
        'mantiene tutti i parametri che non sono nella skiplist e i parametri nuovi
        For Each p As STRUCT_PARAM In newParamsArray
            ' Only the last "\SkipList" in each input is kept; earlier ones are overwritten here
            ' and below.
            If p.paramName = "\SkipList" Then
                newSkipList = p.paramValue
            Else
                filterParams.Add(p)
            End If
        Next


        For Each p1 As STRUCT_PARAM In origParamsArray

            Dim paramFound As Boolean = False

            If p1.paramName = "\SkipList" Then
                origSkipList = p1.paramValue
            Else

                'aggiunge i parametri presenti in origParams che non sono in newParams
                For Each p2 As STRUCT_PARAM In filterParams
                    ' Names are compared case-sensitively. Since filterParams grows as orig
                    ' entries are added, a name repeated in origParams keeps only its first
                    ' occurrence.
                    If p1.paramName = p2.paramName Then
                        paramFound = True
                    End If
                Next
                If Not paramFound Then
                    filterParams.Add(p1)
                End If
            End If
        Next

        'creo una nuova stringa di parametri 
        Dim returnedParams As New StringBuilder

        'aggiungo la skiplist (concatenata) se esiste o se esiste una skiplist in newParams
        If origSkipList > "" Or newSkipList > "" Then
            ' ConcatSkipList already returns the "\SkipList=" prefix, so only the separator is
            ' added here.
            Dim returnedSkipList As String = Params.ConcatSkipList(origSkipList, newSkipList)
            returnedParams.AppendFormat("{0}{1}", returnedSkipList, "|")
        End If

        'aggiungo i parametri
        For Each p As STRUCT_PARAM In filterParams
            returnedParams.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "|")
        Next
        Return returnedParams.ToString

    End Function

    ''' <summary>
    ''' Each piece must be non-empty, contain "=", and not start with ";". The name is cut at the
    ''' first "=", so "\A=x=y" gives name "\A" and value "x=y".
    ''' </summary>
    Public Shared Function GetParamsArray(inParams As String, delimiter As String) As ArrayList
        Dim parsArray As New ArrayList
        For Each sPar As String In HelpersObnorelPublic.Common.StringToArrayList(inParams, delimiter, GetType(String))
            ' Splitting is done by HelpersObnorelPublic.Common.StringToArrayList with the given
            ' delimiter, so the caller chooses between "|", line breaks and "::".
            If sPar > "" AndAlso (sPar.IndexOf("=") > -1 And Not sPar.StartsWith(";")) Then  'excludes comments
                If sPar.StartsWith("\SkipList") Then
                    'in the SkipList is possible to replace "=". In this case the content in the param is lost.
                    'param es. \SkipList=S1=def::S2=MAC::S3=XP
                    parsArray.Add(New STRUCT_PARAM("\SkipList", Right(sPar, sPar.Length - "\SkipList".Length - 1)))
                Else
                    Dim parName As String = Left(sPar, sPar.IndexOf("="))
                    Dim parValue As String = Right(sPar, sPar.Length - sPar.IndexOf("=") - 1)
                    parsArray.Add(New STRUCT_PARAM(parName, parValue))
                End If
            End If
        Next
        Return parsArray
    End Function

    ''' <summary>
    ''' Returns "" for empty input. Otherwise the output is the skip list first, then XML default
    ''' values for DEFAULTVALUE names, then the other params. Example:
    ''' "\A=1|\SkipList=\B=DEFAULTVALUE" with XML entry (\B, 5) gives
    ''' "\SkipList=\B=NEVER|\B=5|\A=1|".
    ''' </summary>
    Public Shared Function ReorderAndConcatSkipList(params As String) As String
        Dim returnValue As String = ""
        If params > "" Then
            Dim returnedParams As New Text.StringBuilder

            Dim xmlParamsList As ArrayList = GetXmlParams()
            Dim skipList As String = ""
            Dim paramsArray As ArrayList = GetParamsArray(params, "|")
            For Each p As STRUCT_PARAM In paramsArray
                If p.paramName = "\SkipList" Then
                    skipList = p.paramValue
                Else
                    returnedParams.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "|")
                End If
            Next

            ' Adds "\name=ALWAYS" for every XML parameter not yet named anywhere in params, so the
            ' skip list may come back non-empty even when params had none.
            Dim newSkipList As String = AddSkipListFromXML(params, skipList, xmlParamsList)

            ' With no skip list at all, the params go back without one, each followed by "|".
            If newSkipList = "" Then
                returnValue = returnedParams.ToString
            Else

                'try reordering the skiplist     
                Dim stringSkipList As New Text.StringBuilder
                Dim skipListElementsWithDefaultValue As New ArrayList
                ' The empty piece after a trailing "::" (as SetSkipValue writes it) is dropped.
                Dim skipListElements() As String = newSkipList.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)
                For Each p As String In skipListElements
                    Dim parName As String = Left(p, p.IndexOf("="))
                    Dim parValue As String = Right(p, p.Length - p.IndexOf("=") - 1)
                    ' A DEFAULTVALUE entry is rewritten as NEVER in the skip list, and its name is
                    ' remembered so the XML default value is written out as a real parameter
                    ' instead.
                    If parValue = "DEFAULTVALUE" Then
                        skipListElementsWithDefaultValue.Add(parName)
                        stringSkipList.AppendFormat("{0}={1}{2}", parName, "NEVER", "::")
                    Else
                        stringSkipList.AppendFormat("{0}{1}", p, "::")
                    End If
                Next

                ' Drops the trailing "::" before adding the prefix, so the list reads
                ' "\SkipList=a::b|".
                If stringSkipList.Length > 0 Then
                    stringSkipList.Remove(stringSkipList.Length - "::".Length, "::".Length)
                    stringSkipList.Insert(0, "\SkipList=", 1)
                    stringSkipList.Append("|")
                End If

                'adding at end of params weight 0 params needs to be addedd at the end or in the skiplist
                Dim stringXmlParams As New Text.StringBuilder
                ' Every XML entry whose name matches is added, in XML list order.
                If skipListElementsWithDefaultValue.Count > 0 Then
                    For Each p As STRUCT_PARAM In xmlParamsList
                        If skipListElementsWithDefaultValue.Contains(p.paramName) Then
                            stringXmlParams.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "|")
                        End If
                    Next
                End If

                ' The XML defaults are passed as the new side, so they replace any existing value
                ' for the same name and come before the remaining params.
                returnValue = stringSkipList.ToString + OverwriteParams(returnedParams.ToString, stringXmlParams.ToString)
            End If


        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Its result is the output of the closing OverwriteParams call, which lays the cleaned input
    ''' params over the list rebuilt in the loop.
    ''' </summary>
    Public Shared Function __________ReorderAndConcatSkipList_OLD(params As String) As String

        Dim returnValue As String = "" 'parametri nel formato per il report
        Dim returnedParams As New Text.StringBuilder

        If params > "" Then

            Dim xmlParamsList As ArrayList = GetXmlParams()

            Dim skipList As String = ""
            Dim skipListExists As Boolean = False
            Dim paramsArray As ArrayList = GetParamsArray(params, "|")
            For Each p As STRUCT_PARAM In paramsArray
                If p.paramName = "\SkipList" Then
                    skipList = AddSkipListFromXML(params, p.paramValue, xmlParamsList)
                    returnedParams.AppendFormat("{0}{1}{2}", "\SkipList", skipList, "|")
                    skipListExists = True
                Else
                    returnedParams.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "|")
                End If
            Next

            If skipListExists Then
                'try reordering the skiplist     
                If skipList > "" AndAlso skipList.IndexOf("DEFAULTVALUE") > -1 Then
                    Dim stringSkipList As New Text.StringBuilder
                    Dim skipListElementsWithDefaultValue As New ArrayList
                    Dim skipListElements() As String = Split(skipList, "::")
                    For Each p As String In skipListElements
                        Dim parName As String = Left(p, p.IndexOf("="))
                        Dim parValue As String = Right(p, p.Length - p.IndexOf("=") - 1)
                        If parValue = "DEFAULTVALUE" Then
                            skipListElementsWithDefaultValue.Add(parName)
                        Else
                            stringSkipList.AppendFormat("{0}{1}", p, "::")
                        End If
                    Next

                    If stringSkipList.Length > 0 Then
                        stringSkipList.Remove(stringSkipList.Length - "::".Length, "::".Length)
                        stringSkipList.Insert(0, "\SkipList", 1)
                        stringSkipList.Append("|")
                    End If

                    'adding at end of params weight 0 params needs to be addedd at the end or in the skiplist
                    Dim stringXmlParams As New Text.StringBuilder
                    For Each p As STRUCT_PARAM In xmlParamsList
                        If skipListElementsWithDefaultValue.Contains(p.paramName) Then
                            stringXmlParams.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "|")
                        End If
                    Next

                    Dim updatedSkipList As String = String.Format("{0}{1}", stringSkipList, stringXmlParams)

                    returnValue = OverwriteParams(returnedParams.ToString, GetCleanParams(updatedSkipList.ToString))
                End If
            Else
                ' Without a skip list in params, one is built only from the XML entries and placed
                ' first.
                skipList = String.Format("{0}{1}{2}", "\SkipList", AddSkipListFromXML(params, "", xmlParamsList), "|")
                returnedParams.Insert(0, skipList)
            End If
        End If
        returnValue = OverwriteParams(returnedParams.ToString, GetCleanParams(params))
        Return returnValue
    End Function

    ''' <summary>
    ''' Names are compared with their "=" attached, so inParamName is expected in the form "\name=".
    ''' The result uses "|" separators without a trailing one. Example: "\A=1" and "\B=" on two
    ''' lines, with inParamName "\B=", value "7" and overwriteParam False, give "\A=1|\B=7".
    ''' </summary>
    Public Shared Sub serializeParams(ByRef params As String, inParamName As String, inParamValue As String, overwriteParam As Boolean, forceAddParam As Boolean)

        Dim serializedParams As New Text.StringBuilder

        'params nel formato per Autoprov (inpar separati da "a capo")
        params = Replace(params, Environment.NewLine, "|")

        'params nel formato per tabresult (inpar separati da |)
        Dim arrayParams() As String = Split(params, "|")
        Dim paramFounded As Boolean = False
        For Each par As String In arrayParams
            If par > "" Then
                Dim ipn As String = ""
                'legge l'inparname
                If par.IndexOf("=") > -1 Then
                    ' An entry without "=" yields an empty name, so it never matches and is copied
                    ' through unchanged.
                    ipn = par.Substring(0, par.IndexOf("=")) & "="
                End If
                If ipn <> inParamName Then
                    'aggiunge al nuovo file degli inpar (senza modificare l'eventuale carattere "|" senza valore iniziale)
                    serializedParams.AppendFormat("{0}{1}", par, "|")
                Else
                    paramFounded = True
                    ' An entry that is exactly the name with no value, such as "\B=", is filled in
                    ' even when overwriteParam is False.
                    If overwriteParam Or par.Length = inParamName.Length Then
                        'questo serve nell'importare gli inpar da tabresult (altrimenti arriva solo l'inpname senza "=" con inval = "")
                        serializedParams.AppendFormat("{0}{1}{2}", par.Substring(0, inParamName.Length), inParamValue, "|")
                    Else
                        serializedParams.AppendFormat("{0}{1}", par, "|")
                    End If
                End If
            End If
        Next

        'add inParamName if not founded.
        If forceAddParam And Not paramFounded Then
            ' Matching covers every entry with the name, so repeated entries are all updated and
            ' nothing is added.
            serializedParams.AppendFormat("{0}{1}{2}", inParamName, inParamValue, "|")
        End If

        ' If nothing was kept, params stays as its line-break-to-"|" conversion, so an empty input
        ' stays "".
        If serializedParams.ToString > "" Then
            'togle l'ultimo carattere | 
            params = Left(serializedParams.ToString, serializedParams.ToString.Length - 1)
        End If

    End Sub

#End Region

#Region "Private Functions"


    ''' <summary>
    ''' Each group is handled in turn, and within a group its default-value entries come before its
    ''' skip entries. Both kinds end up in the same list of name/value pairs.
    ''' </summary>
    Public Shared Function GetXmlParams() As ArrayList
        Dim xmlParamsList As New ArrayList

        Dim paramTypes As String() = New String() {"1", "4", "2", "3", "5"}
        ' The String array fills the five placeholders, giving "type=1 OR type=4 OR type=2 OR
        ' type=3 OR type=5".
        Dim filterGroupParams As String = String.Format("type={0} OR type={1} OR type={2} OR type={3} OR type={4}", paramTypes)
        Dim filterParams As String = String.Format("type={0}", 9)

        Dim brandingIsEnabled As Boolean = False
        Dim createXmlIfNotFound As Boolean = False

        Dim dtGroups As DataTable = XmlParams.getGroups(brandingIsEnabled, createXmlIfNotFound, "")
        If dtGroups IsNot Nothing Then
            ' Groups are read from the template without branding and then restricted here to
            ' rows with enabled=1.
            For Each rwGroup As DataRow In dtGroups.Select("enabled=1")
                'legge tutti i parametri dei gruppi
                Dim dtParams As DataTable = XmlParams.getGroupParams(rwGroup("groupId"))

                ' For these types the value column holds "\name=default", which is split at the
                ' first "=" into name and default value.
                For Each rwParam As DataRow In dtParams.Select(filterGroupParams)
                    'value = \inpname=default, default value
                    Dim value As String = rwParam("value")
                    If value > "" AndAlso value.IndexOf("=") > -1 Then
                        Dim parName As String = Left(value, value.IndexOf("="))
                        Dim parValue As String = Right(value, value.Length - value.IndexOf("=") - 1)
                        xmlParamsList.Add(New STRUCT_PARAM(parName, parValue))
                    End If
                Next

                ' For type 9 rows the pair's value is not a default but the skip mode text from
                ' xwcg_param_Text.
                For Each rwParam As DataRow In dtParams.Select(filterParams)
                    'value = \inpname 
                    Dim parName As String = rwParam("value")
                    'xwcg_param_Text is the skiplist afterMD12: power user note 
                    Dim parSkip As String = rwParam("xwcg_param_Text")
                    If parName > "" AndAlso parName.IndexOf("=") > -1 Then
                        parName = Left(parName, parName.IndexOf("="))
                    End If
                    xmlParamsList.Add(New STRUCT_PARAM(parName, parSkip))
                Next
            Next
        End If

        Return xmlParamsList
    End Function

    ''' <summary>
    ''' Returns skipList unchanged when nothing is added, including "" when both are empty.
    ''' </summary>
    Private Shared Function AddSkipListFromXML(params As String, skipList As String, xmlParamsList As ArrayList) As String

        Dim updatedSkipList As New Text.StringBuilder
        updatedSkipList.Append(skipList)

        For Each p As STRUCT_PARAM In xmlParamsList
            ' Presence is a plain substring test on the skip list and on the raw params, so a name
            ' contained in a longer name counts as present. The growing skip list stops the same
            ' XML name from being added twice.
            If updatedSkipList.ToString.IndexOf(p.paramName) < 0 And params.IndexOf(p.paramName) < 0 Then
                updatedSkipList.AppendFormat("{0}{1}={2}", "::", p.paramName, "ALWAYS")
            End If
        Next

        ' When the starting skip list was empty, the first append left a leading "::", which is
        ' removed here.
        If updatedSkipList.ToString.StartsWith("::") Then
            updatedSkipList.Remove(0, "::".Length)
        End If

        Return updatedSkipList.ToString
    End Function


    ''' <summary>
    ''' Both inputs are bare "::"-joined pairs without the "\SkipList=" prefix, and the result has
    ''' the prefix. Entries from newSkipList come first and win on matching names. Example: orig
    ''' "\A=X::\B=Y" and new "\B=Z" give "\SkipList=\B=Z::\A=X".
    ''' </summary>
    Public Shared Function ConcatSkipList(origSkipList As String, newSkipList As String) As String
        'parameters = \inpname=skipPar1::\inpname2=skipPar2::...
        'concatena le stringhe della skiplist
        Dim origSkipListParams As ArrayList = GetParamsArray(origSkipList, "::")
        Dim newSkipListParams As ArrayList = GetParamsArray(newSkipList, "::")

        ' Names are compared case-sensitively; only orig entries whose names are missing from the
        ' new list are appended.
        For Each p1 As STRUCT_PARAM In origSkipListParams
            Dim paramFounded As Boolean = False
            For Each p2 As STRUCT_PARAM In newSkipListParams
                If p1.paramName = p2.paramName Then
                    paramFounded = True
                End If
            Next
            If paramFounded = False Then
                newSkipListParams.Add(p1)
            End If
        Next

        Dim strSkipList As New Text.StringBuilder
        strSkipList.Append("\SkipList=")
        For Each p As STRUCT_PARAM In newSkipListParams
            strSkipList.AppendFormat("{0}={1}{2}", p.paramName, p.paramValue, "::")
        Next
        ' Relies on at least one entry having been written, which leaves a final "::" to remove.
        strSkipList.Remove(strSkipList.ToString.LastIndexOf("::"), "::".Length)  'tolgo l'ultimo delimitatore finale
        Return strSkipList.ToString

    End Function

    ''' <summary>
    ''' Example: OutlookPlugin__MaxVersion with appendEquals gives "\OutlookPlugin\MaxVersion=", the
    ''' "name=" form that serializeParams compares against.
    ''' </summary>
    Public Shared Function GetParamString(param As Parameter, appendEquals As Boolean) As String
        Dim pname As String = [Enum].GetName(GetType(Parameter), param)
        pname = Replace(pname, "__", "\")
        pname = pname.Insert(0, "\")
        If appendEquals Then
            pname &= "="
        End If

        Return pname
    End Function

#End Region

End Class
End Namespace
