' Builds the whole licence page as a tree of controls. Fixed HTML text is held in LiteralControl
' objects, and these sit between server controls: hidden fields, labels, text boxes, an image, a
' hyperlink, buttons, server-side divs, table cells and an HtmlTable. FrameworkInitialize calls
' __BuildControlTree, which works down through one builder method per control. Each builder
' creates its control, stores it in the matching field inherited from license2, sets its ID and
' attributes, and returns it so the caller can append it to its parent in output order. Each
' builder also passes its control to __PageInspector_SetTraceData, which calls a tracing helper
' found by reflection and does nothing when that helper is missing. The shared fields hold state
' that is set once for the type: the file dependency list and that helper method.
Imports System.Reflection
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    ''' <summary>
    ''' The class derives from license2, and the builders below fill that class's control fields,
    ''' such as div_info, tbox_LicenseKey and btn_register. Code in license2 can only use those
    ''' fields after FrameworkInitialize has built the tree. Before that they are still unset.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class license2_aspx
        Inherits Global.license2

        ''' <summary>
        ''' Set to True by the first instance that is constructed, so later instances skip
        ''' rebuilding the dependency list. It is Shared, so the flag belongs to the type and is not
        ''' reset for each request or instance.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the two file paths in wrapped form. GetWrappedFileDependencies produces it in the
        ''' constructor, and FrameworkInitialize passes it to AddWrappedFileDependencies. It stays
        ''' Nothing until the first instance has been constructed, and after that every instance
        ''' shares the same object.
        ''' </summary>
        Private Shared __fileDependencies As Object
        ''' <summary>
        ''' A shared initializer resolves this once, when the type is first used. It is Nothing when
        ''' the tracing assembly, its type or its SetTraceData method cannot be found, and in that
        ''' case every trace call in the builders does nothing.
        ''' </summary>
        Private Shared __PageInspector_SetTraceDataMethod As MethodInfo = __PageInspector_LoadHelper("SetTraceData")

        <DebuggerNonUserCode()>
        Public Sub New()
            ' The base page constructor has to run before the members set below are touched.
            ' AppRelativeVirtualPath gives the page its own app-relative location, and the
            ' framework resolves the page's relative references against it.
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/license2.aspx"
            ' Only the first instance fills the shared list. Both entries are app-relative paths
            ' starting with ~. dependencies(0) names the page and dependencies(1) its VB code
            ' file, so the wrapped list covers both files.
            If Not __initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/license2.aspx"
                dependencies(1) = "~/license2.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' Runs in the constructor, so it is applied again for each new instance of the page.
            ' ScriptTimeout is measured in seconds, and this assignment replaces the timeout the
            ' request would otherwise have had.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops the framework from binding handlers by method name, such as
        ''' Page_Load or Page_Init. Only handlers that are attached explicitly run, for example
        ''' through a Handles clause in license2.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The first piece of fixed text: two blank lines, the doctype and the opening html tag
        ''' with the XHTML namespace. The matching closing body and html tags come from
        ''' __BuildControl__control56 at the far end of the tree.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            ' Every builder makes this call the same way. It passes an array of five items: the
            ' control, Nothing, two integers and a flag. The flag is True for LiteralControl text
            ' and False for all other controls in this class. The integers are passed on
            ' unchanged.
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 121, 68, True})
            Return literal
        End Function

        ''' <summary>
        ''' Looks up a type by its assembly-qualified name. Both throwOnError and ignoreCase are
        ''' False, so a missing assembly or type gives Nothing instead of an exception. If the type
        ''' is found, it returns the public method named helperName, or Nothing if the type has no
        ''' method of that name.
        ''' </summary>
        Private Shared Function __PageInspector_LoadHelper(ByVal helperName As String) As MethodInfo
            Dim helperType As Type = Type.GetType("Microsoft.WebTools.BrowserLink.Runtime.WebForms.TraceHelpers, Microsoft.WebTools.BrowserLink.Tracing, Version=16.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False, False)
            If helperType IsNot Nothing Then
                Return helperType.GetMethod(helperName)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Calls the shared helper as a static method, with Nothing as the target, and spreads the
        ''' parameters array out as its arguments. When the helper was not found the call is
        ''' skipped, so building the controls does not depend on the tracing assembly being present.
        ''' </summary>
        Private Sub __PageInspector_SetTraceData(ByVal parameters As Object())
            If __PageInspector_SetTraceDataMethod IsNot Nothing Then
                __PageInspector_SetTraceDataMethod.Invoke(Nothing, parameters)
            End If
        End Sub

        ''' <summary>
        ''' A meta element with http-equiv set to expires and content set to 0, which tells browsers
        ''' to treat the page as already expired. http-equiv is set through IAttributeAccessor,
        ''' which stores it as a plain attribute and writes it out under exactly that name.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlMeta
            Dim meta As New HtmlMeta()
            CType(meta, IAttributeAccessor).SetAttribute("http-equiv", "expires")
            meta.Content = "0"
            Me.__PageInspector_SetTraceData(New Object() {meta, Nothing, 216, 39, False})
            Return meta
        End Function

        ''' <summary>
        ''' The title element gets no text here, so it renders empty unless something sets the page
        ''' title later in the request.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlTitle
            Dim title As New HtmlTitle()
            Me.__PageInspector_SetTraceData(New Object() {title, Nothing, 261, 15, False})
            Return title
        End Function

        ''' <summary>
        ''' The head holds two children, the meta element first and then the title. Both are added
        ''' through IParserAccessor, the same path used for every parent in this class, so the order
        ''' of the AddParsedSubObject calls is the order in which they render.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim meta As HtmlMeta = __BuildControl__control4()
            Dim title As HtmlTitle
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(meta)
            title = __BuildControl__control5()
            parser.AddParsedSubObject(title)
            Me.__PageInspector_SetTraceData(New Object() {head, Nothing, 189, 96, False})
            Return head
        End Function

        ''' <summary>
        ''' Opens the body and a noscript element. div_noscript is placed inside it next, and
        ''' __BuildControl__control7 closes the noscript. These three pieces must stay together or
        ''' the noscript tag is left unbalanced.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    <noscript>" & vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 285, 34, True})
            Return literal
        End Function

        ''' <summary>
        ''' A server-side div inside noscript, so browsers show it only when script is off. It is
        ''' stored in div_noscript, so code can put a message into it. Its inline style centres the
        ''' text and adds 64px of padding above and below.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_noscript() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_noscript = div
            div.ID = "div_noscript"
            CType(div, IAttributeAccessor).SetAttribute("style", "text-align:center; padding:64px 0px; line-height:36px")
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 319, 102, False})
            Return div
        End Function

        ''' <summary>
        ''' Closes the noscript element and adds a script that switches #div_formContent from
        ''' display:none to block once the document is ready. The script needs a jQuery-style $
        ''' function to exist when it runs. If script does not run, the form content stays hidden
        ''' and only the noscript block is shown.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    </noscript>" & vbCrLf & "    <script type=""text/javascript"" language=""javascript"">" & vbCrLf & "        $(function () {" & vbCrLf & "            $('#div_formContent').css('display','block');" & vbCrLf & "        });" & vbCrLf & "    </script>" & vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 421, 196, True})
            Return literal
        End Function

        ''' <summary>
        ''' Opens div_formContent, with display:none, as plain text inside the form. Its closing tag
        ''' is in __BuildControl__control55. Because both halves are literals placed around the
        ''' server controls, changing or removing either one leaves the rendered div unbalanced.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    <div id=""div_formContent"" style=""display:none;"">" & vbCrLf & "        " & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 649, 70, True})
            Return literal
        End Function

        ''' <summary>
        ''' A hidden field keeps a value across postbacks without showing it. hid_SoftphoneApi and
        ''' the five hidden fields built after it all follow this pattern: create the field, store
        ''' it in the inherited field, then set its ID.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_SoftphoneApi() As HiddenField
            Dim hidden As New HiddenField()
            Me.hid_SoftphoneApi = hidden
            hidden.ID = "hid_SoftphoneApi"
            Me.__PageInspector_SetTraceData(New Object() {hidden, Nothing, 719, 56, False})
            Return hidden
        End Function

        ''' <summary>
        ''' A whitespace-only literal. It keeps the line break and indentation between two hidden
        ''' fields in the rendered HTML and affects nothing else. __BuildControl__control10 to
        ''' __BuildControl__control13 do the same job.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 775, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds hid_License. Inside form1 it is rendered second among the hidden fields, after
        ''' hid_SoftphoneApi.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_License() As HiddenField
            Dim hidden As New HiddenField()
            Me.hid_License = hidden
            hidden.ID = "hid_License"
            Me.__PageInspector_SetTraceData(New Object() {hidden, Nothing, 781, 51, False})
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control10() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 832, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds hid_SoftphoneSession, the third hidden field in rendered order.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_SoftphoneSession() As HiddenField
            Dim hidden As New HiddenField()
            Me.hid_SoftphoneSession = hidden
            hidden.ID = "hid_SoftphoneSession"
            Me.__PageInspector_SetTraceData(New Object() {hidden, Nothing, 838, 60, False})
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control11() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 898, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds hid_req_aid, the fourth hidden field. The field name and its ID are the same
        ''' text, like every other control in this class that has an ID.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_req_aid() As HiddenField
            Dim hidden As New HiddenField()
            Me.hid_req_aid = hidden
            hidden.ID = "hid_req_aid"
            Me.__PageInspector_SetTraceData(New Object() {hidden, Nothing, 904, 51, False})
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control12() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 955, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds hid_CustomerNumber, the fifth hidden field. The separate tbox_CustomerNumber text
        ''' box in div_inputs is a different control.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_CustomerNumber() As HiddenField
            Dim hidden As New HiddenField()
            Me.hid_CustomerNumber = hidden
            hidden.ID = "hid_CustomerNumber"
            Me.__PageInspector_SetTraceData(New Object() {hidden, Nothing, 961, 58, False})
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control13() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1019, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds hid_LicenseKey, the last hidden field. The visible text box tbox_LicenseKey is a
        ''' separate control.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_LicenseKey() As HiddenField
            Dim hidden As New HiddenField()
            Me.hid_LicenseKey = hidden
            hidden.ID = "hid_LicenseKey"
            Me.__PageInspector_SetTraceData(New Object() {hidden, Nothing, 1025, 54, False})
            Return hidden
        End Function

        ''' <summary>
        ''' A blank line plus indentation that separates the hidden fields from the header div in
        ''' the output.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control14() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    " & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1079, 12, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds a server div that has both class and ID set to div_header. Here the class is set
        ''' before the ID, and other builders use the opposite order. Both values are simply stored
        ''' on the control, so the order does not change the rendered tag.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_header() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_header = div
            CType(div, IAttributeAccessor).SetAttribute("class", "div_header")
            div.ID = "div_header"
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 1091, 57, False})
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control15() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    " & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1148, 12, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds div_subheader, which has both class and ID set to that name. It has no children
        ''' here, so any content it shows has to be added through the div_subheader field.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_subheader() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_subheader = div
            CType(div, IAttributeAccessor).SetAttribute("class", "div_subheader")
            div.ID = "div_subheader"
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 1160, 63, False})
            Return div
        End Function

        ''' <summary>
        ''' Two line breaks before div_info, which is the next child of the form.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control16() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1223, 8, True})
            Return literal
        End Function

        ''' <summary>
        ''' The indentation before the first child inside div_info.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control17() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1282, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' An empty server div with no class or style. Whatever it shows must be added through
        ''' div_activationStatus.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_activationStatus() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_activationStatus = div
            div.ID = "div_activationStatus"
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 1292, 48, False})
            Return div
        End Function

        ''' <summary>
        ''' Whitespace between the two status divs inside div_info.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control18() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1340, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' Like div_activationStatus, this div has no attributes and no children, so its content
        ''' comes only from code that holds div_activationStatusText.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_activationStatusText() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_activationStatusText = div
            div.ID = "div_activationStatusText"
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 1350, 52, False})
            Return div
        End Function

        ''' <summary>
        ''' Whitespace before tbl_licInfo inside div_info.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control19() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 1402, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' ApplyStyleSheetSkin(Me) applies the Label skin from the page's StyleSheetTheme, if there
        ''' is one, before any other property is set. Values assigned later, such as the ID here or
        ''' the Text set by code, therefore take priority over the skin. Every Label, TextBox,
        ''' Image, HyperLink and Button in this class uses the same pattern.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllbl_LicenseCounter() As Label
            Dim lbl As New Label()
            Me.lbl_LicenseCounter = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "lbl_LicenseCounter"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 1491, 52, False})
            Return lbl
        End Function

        ''' <summary>
        ''' A caption cell with no attributes. It wraps the lbl_LicenseCounter label and is added
        ''' through IParserAccessor like every other parent in this class.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control23() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Dim lbl As Label = __BuildControllbl_LicenseCounter()
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(lbl)
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 1487, 61, False})
            Return cell
        End Function

        ''' <summary>
        ''' The value label that goes with lbl_LicenseCounter. The lbl_ and val_ labels come in
        ''' pairs that hold a caption and its value.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlval_LicenseCounter() As Label
            Dim lbl As New Label()
            Me.val_LicenseCounter = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "val_LicenseCounter"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 1594, 52, False})
            Return lbl
        End Function

        ''' <summary>
        ''' The value cell for the licence counter, with class td_LicInfo blue. The three value
        ''' cells share td_LicInfo and differ only in their colour class: blue, red and green.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control24() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            CType(cell, IAttributeAccessor).SetAttribute("class", "td_LicInfo blue")
            Dim lbl As Label = __BuildControlval_LicenseCounter()
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(lbl)
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 1566, 85, False})
            Return cell
        End Function

        ''' <summary>
        ''' The caption label for registered phones, which goes in the third cell of the row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllbl_RegisteredPhones() As Label
            Dim lbl As New Label()
            Me.lbl_RegisteredPhones = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "lbl_RegisteredPhones"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 1673, 54, False})
            Return lbl
        End Function

        ''' <summary>
        ''' A plain caption cell that holds lbl_RegisteredPhones.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control25() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Dim lbl As Label = __BuildControllbl_RegisteredPhones()
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(lbl)
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 1669, 63, False})
            Return cell
        End Function

        ''' <summary>
        ''' The value label for registered phones.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlval_RegisteredPhones() As Label
            Dim lbl As New Label()
            Me.val_RegisteredPhones = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "val_RegisteredPhones"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 1777, 54, False})
            Return lbl
        End Function

        ''' <summary>
        ''' The value cell for registered phones, with class td_LicInfo red.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control26() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            CType(cell, IAttributeAccessor).SetAttribute("class", "td_LicInfo red")
            Dim lbl As Label = __BuildControlval_RegisteredPhones()
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(lbl)
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 1750, 86, False})
            Return cell
        End Function

        ''' <summary>
        ''' The caption label for available seats, which goes in the fifth cell.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllbl_AvailableSeats() As Label
            Dim lbl As New Label()
            Me.lbl_AvailableSeats = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "lbl_AvailableSeats"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 1858, 52, False})
            Return lbl
        End Function

        ''' <summary>
        ''' A plain caption cell that holds lbl_AvailableSeats.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control27() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Dim lbl As Label = __BuildControllbl_AvailableSeats()
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(lbl)
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 1854, 61, False})
            Return cell
        End Function

        ''' <summary>
        ''' The value label for available seats.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlval_AvailableSeats() As Label
            Dim lbl As New Label()
            Me.val_AvailableSeats = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "val_AvailableSeats"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 1962, 52, False})
            Return lbl
        End Function

        ''' <summary>
        ''' The value cell for available seats, with class td_LicInfo green. It is the last of the
        ''' six cells.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control28() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            CType(cell, IAttributeAccessor).SetAttribute("class", "td_LicInfo green")
            Dim lbl As Label = __BuildControlval_AvailableSeats()
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(lbl)
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 1933, 86, False})
            Return cell
        End Function

        ''' <summary>
        ''' Adds the six cells to the row in caption and value pairs: licence counter, registered
        ''' phones, then available seats. The order of the Add calls is the left-to-right order in
        ''' the browser, so moving a call swaps columns. The cells go into the row's typed Cells
        ''' collection and not through IParserAccessor.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control22(ByVal cells As HtmlTableCellCollection)
            Dim cell1 As HtmlTableCell = __BuildControl__control23()
            cells.Add(cell1)
            Dim cell2 As HtmlTableCell = __BuildControl__control24()
            cells.Add(cell2)
            Dim cell3 As HtmlTableCell = __BuildControl__control25()
            cells.Add(cell3)
            Dim cell4 As HtmlTableCell = __BuildControl__control26()
            cells.Add(cell4)
            Dim cell5 As HtmlTableCell = __BuildControl__control27()
            cells.Add(cell5)
            Dim cell6 As HtmlTableCell = __BuildControl__control28()
            cells.Add(cell6)
        End Sub

        ''' <summary>
        ''' Builds the only row of the licence table. Its cells are filled by
        ''' __BuildControl__control22 directly through row.Cells.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control21() As HtmlTableRow
            Dim row As New HtmlTableRow()
            __BuildControl__control22(row.Cells)
            Me.__PageInspector_SetTraceData(New Object() {row, Nothing, 1465, 573, False})
            Return row
        End Function

        ''' <summary>
        ''' Adds exactly one row, so tbl_licInfo renders a single row of six cells unless code adds
        ''' more rows later.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control20(ByVal rows As HtmlTableRowCollection)
            Dim row As HtmlTableRow = __BuildControl__control21()
            rows.Add(row)
        End Sub

        ''' <summary>
        ''' The table is stored in tbl_licInfo before its rows are built. Its rows go into
        ''' table.Rows, which is HtmlTable's typed row collection.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltbl_licInfo() As HtmlTable
            Dim table As New HtmlTable()
            Me.tbl_licInfo = table
            table.ID = "tbl_licInfo"
            __BuildControl__control20(table.Rows)
            Me.__PageInspector_SetTraceData(New Object() {table, Nothing, 1412, 644, False})
            Return table
        End Function

        ''' <summary>
        ''' Whitespace between tbl_licInfo and div_subInfo.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control29() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2056, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' The indentation before the hyperlink inside div_subInfo.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control30() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2123, 14, True})
            Return literal
        End Function

        ''' <summary>
        ''' A HyperLink with only a skin and an ID. No NavigateUrl or Text is set here, so the link
        ''' shows nothing until code fills lnk_showTrialLicense.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllnk_showTrialLicense() As HyperLink
            Dim link As New HyperLink()
            Me.lnk_showTrialLicense = link
            link.ApplyStyleSheetSkin(Me)
            link.ID = "lnk_showTrialLicense"
            Me.__PageInspector_SetTraceData(New Object() {link, Nothing, 2137, 58, False})
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control31() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2195, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds a classed div that contains, in order, whitespace, lnk_showTrialLicense and more
        ''' whitespace. It is the last content child of div_info.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_subInfo() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_subInfo = div
            CType(div, IAttributeAccessor).SetAttribute("class", "div_subInfo")
            div.ID = "div_subInfo"
            Dim literal1 As LiteralControl = __BuildControl__control30()
            Dim link As HyperLink
            Dim literal2 As LiteralControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(literal1)
            link = __BuildControllnk_showTrialLicense()
            parser.AddParsedSubObject(link)
            literal2 = __BuildControl__control31()
            parser.AddParsedSubObject(literal2)
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 2066, 145, False})
            Return div
        End Function

        ''' <summary>
        ''' The closing indentation before div_info's end tag.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control32() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2211, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds the info panel in output order: status div, status text div, licence table and
        ''' sub-info div, with whitespace text before each one and after the last. Each child is
        ''' built just before it is added, so the order of the builder calls decides the order on
        ''' the page.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_info() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_info = div
            CType(div, IAttributeAccessor).SetAttribute("class", "div_info")
            div.ID = "div_info"
            Dim literal1 As LiteralControl = __BuildControl__control17()
            Dim statusDiv As HtmlGenericControl
            Dim literal2 As LiteralControl
            Dim statusTextDiv As HtmlGenericControl
            Dim literal3 As LiteralControl
            Dim table As HtmlTable
            Dim literal4 As LiteralControl
            Dim subInfoDiv As HtmlGenericControl
            Dim literal5 As LiteralControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(literal1)
            statusDiv = __BuildControldiv_activationStatus()
            parser.AddParsedSubObject(statusDiv)
            literal2 = __BuildControl__control18()
            parser.AddParsedSubObject(literal2)
            statusTextDiv = __BuildControldiv_activationStatusText()
            parser.AddParsedSubObject(statusTextDiv)
            literal3 = __BuildControl__control19()
            parser.AddParsedSubObject(literal3)
            table = __BuildControltbl_licInfo()
            parser.AddParsedSubObject(table)
            literal4 = __BuildControl__control29()
            parser.AddParsedSubObject(literal4)
            subInfoDiv = __BuildControldiv_subInfo()
            parser.AddParsedSubObject(subInfoDiv)
            literal5 = __BuildControl__control32()
            parser.AddParsedSubObject(literal5)
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 1231, 992, False})
            Return div
        End Function

        ''' <summary>
        ''' Three line breaks separate div_info from div_inputs in the output.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control33() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2223, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' Opens a plain, non-server div with class div_text. lbl_text goes inside it, and
        ''' __BuildControl__control35 closes it.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control34() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        <div class=""div_text"">" & vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2288, 46, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds lbl_text, the only server control inside the div_text block.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllbl_text() As Label
            Dim lbl As New Label()
            Me.lbl_text = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "lbl_text"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 2334, 42, False})
            Return lbl
        End Function

        ''' <summary>
        ''' Closes div_text and opens a plain table, its first row and a no-wrap cell for the
        ''' customer number caption. The table is raw text spread across several literals, so a tag
        ''' opened in one literal is closed in a later one.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control35() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "        <table>" & vbCrLf & "            <tr>" & vbCrLf & "                <td style=""white-space:nowrap"">")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2376, 100, True})
            Return literal
        End Function

        ''' <summary>
        ''' The customer number caption label, which sits in the no-wrap first cell of row one.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllbl_CustomerNumber() As Label
            Dim lbl As New Label()
            Me.lbl_CustomerNumber = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "lbl_CustomerNumber"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 2476, 52, False})
            Return lbl
        End Function

        ''' <summary>
        ''' Closes the caption cell, adds a cell holding only a colon, and opens a 64px-wide cell
        ''' for the customer number text box.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control36() As LiteralControl
            Dim literal As New LiteralControl("</td>" & vbCrLf & "                <td>:</td>" & vbCrLf & "                <td style=""width:64px"">")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2528, 74, True})
            Return literal
        End Function

        ''' <summary>
        ''' The customer number text box. Its posted value can be read through tbox_CustomerNumber
        ''' on postback.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltbox_CustomerNumber() As TextBox
            Dim box As New TextBox()
            Me.tbox_CustomerNumber = box
            box.ApplyStyleSheetSkin(Me)
            box.ID = "tbox_CustomerNumber"
            Me.__PageInspector_SetTraceData(New Object() {box, Nothing, 2602, 55, False})
            Return box
        End Function

        ''' <summary>
        ''' Closes the text box cell, adds an empty fourth cell, ends row one and opens row two with
        ''' a no-wrap caption cell.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control37() As LiteralControl
            Dim literal As New LiteralControl("</td>" & vbCrLf & "                <td></td>" & vbCrLf & "            </tr>" & vbCrLf & "            <tr>" & vbCrLf & "                <td style=""white-space:nowrap"">")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2657, 118, True})
            Return literal
        End Function

        ''' <summary>
        ''' The licence key caption label in row two.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControllbl_LicenseKey() As Label
            Dim lbl As New Label()
            Me.lbl_LicenseKey = lbl
            lbl.ApplyStyleSheetSkin(Me)
            lbl.ID = "lbl_LicenseKey"
            Me.__PageInspector_SetTraceData(New Object() {lbl, Nothing, 2775, 48, False})
            Return lbl
        End Function

        ''' <summary>
        ''' Closes the caption cell, adds the colon cell and opens a cell without a width for the
        ''' licence key box.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control38() As LiteralControl
            Dim literal As New LiteralControl("</td>" & vbCrLf & "                <td>:</td>" & vbCrLf & "                <td>")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2823, 55, True})
            Return literal
        End Function

        ''' <summary>
        ''' The licence key text box. Like the customer number box, it has only a skin and an ID set
        ''' here.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltbox_LicenseKey() As TextBox
            Dim box As New TextBox()
            Me.tbox_LicenseKey = box
            box.ApplyStyleSheetSkin(Me)
            box.ID = "tbox_LicenseKey"
            Me.__PageInspector_SetTraceData(New Object() {box, Nothing, 2878, 51, False})
            Return box
        End Function

        ''' <summary>
        ''' Closes the licence key cell and opens the fourth cell of row two, which holds
        ''' img_PhoneStatus.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control39() As LiteralControl
            Dim literal As New LiteralControl("</td>" & vbCrLf & "                <td>")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 2929, 27, True})
            Return literal
        End Function

        ''' <summary>
        ''' An Image with no URL set here. code that holds img_PhoneStatus has to set the picture it
        ''' shows.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlimg_PhoneStatus() As Image
            Dim img As New Image()
            Me.img_PhoneStatus = img
            img.ApplyStyleSheetSkin(Me)
            img.ID = "img_PhoneStatus"
            Me.__PageInspector_SetTraceData(New Object() {img, Nothing, 2956, 49, False})
            Return img
        End Function

        ''' <summary>
        ''' Closes row two and opens row three with two empty cells. The third cell is the
        ''' server-side td_alertAnchor, added next, so this literal, that cell and
        ''' __BuildControl__control41 together make up one row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control40() As LiteralControl
            Dim literal As New LiteralControl("</td>" & vbCrLf & "            </tr>" & vbCrLf & "            <tr>" & vbCrLf & "                <td></td>" & vbCrLf & "                <td></td>" & vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3005, 114, True})
            Return literal
        End Function

        ''' <summary>
        ''' An HtmlTableCell added directly among a div's children and not into an HtmlTableRow. It
        ''' renders as a td in the right place only because the literals around it supply the table
        ''' and tr tags.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltd_alertAnchor() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Me.td_alertAnchor = cell
            cell.ID = "td_alertAnchor"
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 3119, 41, False})
            Return cell
        End Function

        ''' <summary>
        ''' Adds the last empty cell of row three and closes the row and the table.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control41() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "                <td></td>" & vbCrLf & "            </tr>" & vbCrLf & "        </table>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3160, 70, True})
            Return literal
        End Function

        ''' <summary>
        ''' Lays out a three-row table. Row one holds the customer number caption, a colon, a 64px
        ''' text box and an empty cell. Row two holds the licence key caption, a colon, a text box
        ''' and the phone status image. Row three holds two empty cells, td_alertAnchor and an empty
        ''' cell. The local variables are declared out of order, but the Add calls follow the
        ''' rendered order.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_inputs() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_inputs = div
            CType(div, IAttributeAccessor).SetAttribute("class", "div_inputs")
            div.ID = "div_inputs"
            Dim literal1 As LiteralControl = __BuildControl__control34()
            Dim licenseKeyBox As TextBox
            Dim literal6 As LiteralControl
            Dim phoneStatusImage As Image
            Dim literal7 As LiteralControl
            Dim alertAnchorCell As HtmlTableCell
            Dim literal8 As LiteralControl
            Dim textLabel As Label
            Dim literal2 As LiteralControl
            Dim customerNumberLabel As Label
            Dim literal3 As LiteralControl
            Dim customerNumberBox As TextBox
            Dim literal4 As LiteralControl
            Dim licenseKeyLabel As Label
            Dim literal5 As LiteralControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(literal1)
            textLabel = __BuildControllbl_text()
            parser.AddParsedSubObject(textLabel)
            literal2 = __BuildControl__control35()
            parser.AddParsedSubObject(literal2)
            customerNumberLabel = __BuildControllbl_CustomerNumber()
            parser.AddParsedSubObject(customerNumberLabel)
            literal3 = __BuildControl__control36()
            parser.AddParsedSubObject(literal3)
            customerNumberBox = __BuildControltbox_CustomerNumber()
            parser.AddParsedSubObject(customerNumberBox)
            literal4 = __BuildControl__control37()
            parser.AddParsedSubObject(literal4)
            licenseKeyLabel = __BuildControllbl_LicenseKey()
            parser.AddParsedSubObject(licenseKeyLabel)
            literal5 = __BuildControl__control38()
            parser.AddParsedSubObject(literal5)
            licenseKeyBox = __BuildControltbox_LicenseKey()
            parser.AddParsedSubObject(licenseKeyBox)
            literal6 = __BuildControl__control39()
            parser.AddParsedSubObject(literal6)
            phoneStatusImage = __BuildControlimg_PhoneStatus()
            parser.AddParsedSubObject(phoneStatusImage)
            literal7 = __BuildControl__control40()
            parser.AddParsedSubObject(literal7)
            alertAnchorCell = __BuildControltd_alertAnchor()
            parser.AddParsedSubObject(alertAnchorCell)
            literal8 = __BuildControl__control41()
            parser.AddParsedSubObject(literal8)
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 2233, 1003, False})
            Return div
        End Function

        ''' <summary>
        ''' Two line breaks between div_inputs and div_alert.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control42() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3236, 8, True})
            Return literal
        End Function

        ''' <summary>
        ''' Opens a plain table and row inside div_alert, followed by the indentation for the first
        ''' cell.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control43() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        <table>" & vbCrLf & "            <tr>" & vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3279, 53, True})
            Return literal
        End Function

        ''' <summary>
        ''' A server cell for the alert image. Like td_alertAnchor, it renders as a td only because
        ''' the table and tr tags around it come from literals.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltd_alert_image() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Me.td_alert_image = cell
            cell.ID = "td_alert_image"
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 3332, 41, False})
            Return cell
        End Function

        ''' <summary>
        ''' Whitespace between the two alert cells.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control44() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3373, 18, True})
            Return literal
        End Function

        ''' <summary>
        ''' A server cell for the alert message. It has no children here, so code holding
        ''' td_alert_message has to fill it.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltd_alert_message() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Me.td_alert_message = cell
            cell.ID = "td_alert_message"
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 3391, 43, False})
            Return cell
        End Function

        ''' <summary>
        ''' Closes the alert row and the alert table.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control45() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "            </tr>" & vbCrLf & "        </table>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3434, 43, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds the alert box, which has an ID but no class. It holds one raw table row with the
        ''' image cell followed by the message cell.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_alert() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_alert = div
            div.ID = "div_alert"
            Dim literal1 As LiteralControl = __BuildControl__control43()
            Dim imageCell As HtmlTableCell
            Dim literal2 As LiteralControl
            Dim messageCell As HtmlTableCell
            Dim literal3 As LiteralControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(literal1)
            imageCell = __BuildControltd_alert_image()
            parser.AddParsedSubObject(imageCell)
            literal2 = __BuildControl__control44()
            parser.AddParsedSubObject(literal2)
            messageCell = __BuildControltd_alert_message()
            parser.AddParsedSubObject(messageCell)
            literal3 = __BuildControl__control45()
            parser.AddParsedSubObject(literal3)
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 3244, 239, False})
            Return div
        End Function

        ''' <summary>
        ''' Two line breaks before div_register.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control46() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3483, 8, True})
            Return literal
        End Function

        ''' <summary>
        ''' The indentation before btn_register.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control47() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3550, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' A Button with only a skin and an ID. No Text or click handler is attached here, and
        ''' since SupportAutoEvents is False, a click is only handled if a handler is attached
        ''' explicitly.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlbtn_register() As Button
            Dim btn As New Button()
            Me.btn_register = btn
            btn.ApplyStyleSheetSkin(Me)
            btn.ID = "btn_register"
            Me.__PageInspector_SetTraceData(New Object() {btn, Nothing, 3560, 47, False})
            Return btn
        End Function

        ''' <summary>
        ''' Whitespace between the two buttons, so they render on separate lines of HTML but next to
        ''' each other in the browser.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control48() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3607, 10, True})
            Return literal
        End Function

        ''' <summary>
        ''' The second button of the register panel, built the same way as btn_register.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlbtn_unregister() As Button
            Dim btn As New Button()
            Me.btn_unregister = btn
            btn.ApplyStyleSheetSkin(Me)
            btn.ID = "btn_unregister"
            Me.__PageInspector_SetTraceData(New Object() {btn, Nothing, 3617, 49, False})
            Return btn
        End Function

        ''' <summary>
        ''' The closing indentation before div_register's end tag.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control49() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3666, 6, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds a classed div that holds btn_register, then btn_unregister, with whitespace
        ''' before, between and after them.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_register() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_register = div
            div.ID = "div_register"
            CType(div, IAttributeAccessor).SetAttribute("class", "div_register")
            Dim literal1 As LiteralControl = __BuildControl__control47()
            Dim registerButton As Button
            Dim literal2 As LiteralControl
            Dim unregisterButton As Button
            Dim literal3 As LiteralControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(literal1)
            registerButton = __BuildControlbtn_register()
            parser.AddParsedSubObject(registerButton)
            literal2 = __BuildControl__control48()
            parser.AddParsedSubObject(literal2)
            unregisterButton = __BuildControlbtn_unregister()
            parser.AddParsedSubObject(unregisterButton)
            literal3 = __BuildControl__control49()
            parser.AddParsedSubObject(literal3)
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 3491, 187, False})
            Return div
        End Function

        ''' <summary>
        ''' Two line breaks before div_footer.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control50() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3678, 8, True})
            Return literal
        End Function

        ''' <summary>
        ''' Opens a table with cellpadding and cellspacing set to 0, so the three footer cells sit
        ''' flush against each other, then opens its row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control51() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "        <table cellpadding=""0"" cellspacing=""0"">" & vbCrLf & "            <tr>" & vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3741, 85, True})
            Return literal
        End Function

        ''' <summary>
        ''' An empty server cell for the buy control, stored in td_btn_buy. None of the three footer
        ''' cells gets children here, so any content comes from code that holds them.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltd_btn_buy() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Me.td_btn_buy = cell
            cell.ID = "td_btn_buy"
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 3826, 40, False})
            Return cell
        End Function

        ''' <summary>
        ''' Whitespace between the buy and terminate cells.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control52() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3866, 18, True})
            Return literal
        End Function

        ''' <summary>
        ''' An empty server cell stored in td_btn_terminate, the middle cell of the footer row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltd_btn_terminate() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Me.td_btn_terminate = cell
            cell.ID = "td_btn_terminate"
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 3884, 46, False})
            Return cell
        End Function

        ''' <summary>
        ''' Whitespace between the terminate and start cells.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control53() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3930, 18, True})
            Return literal
        End Function

        ''' <summary>
        ''' An empty server cell stored in td_btn_start, the last cell of the footer row.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControltd_btn_start() As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            Me.td_btn_start = cell
            cell.ID = "td_btn_start"
            Me.__PageInspector_SetTraceData(New Object() {cell, Nothing, 3948, 42, False})
            Return cell
        End Function

        ''' <summary>
        ''' The three leading spaces come straight after td_btn_start and are written out as they
        ''' are, then the row and table are closed.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control54() As LiteralControl
            Dim literal As New LiteralControl("   " & vbCrLf & "            </tr>" & vbCrLf & "        </table>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 3990, 46, True})
            Return literal
        End Function

        ''' <summary>
        ''' Builds the footer div. Its three server cells sit inside a table whose markup comes
        ''' entirely from the literals __BuildControl__control51 to __BuildControl__control54.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_footer() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            Me.div_footer = div
            div.ID = "div_footer"
            CType(div, IAttributeAccessor).SetAttribute("class", "div_footer")
            Dim literal1 As LiteralControl = __BuildControl__control51()
            Dim buyCell As HtmlTableCell
            Dim literal2 As LiteralControl
            Dim terminateCell As HtmlTableCell
            Dim literal3 As LiteralControl
            Dim startCell As HtmlTableCell
            Dim literal4 As LiteralControl
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(literal1)
            buyCell = __BuildControltd_btn_buy()
            parser.AddParsedSubObject(buyCell)
            literal2 = __BuildControl__control52()
            parser.AddParsedSubObject(literal2)
            terminateCell = __BuildControltd_btn_terminate()
            parser.AddParsedSubObject(terminateCell)
            literal3 = __BuildControl__control53()
            parser.AddParsedSubObject(literal3)
            startCell = __BuildControltd_btn_start()
            parser.AddParsedSubObject(startCell)
            literal4 = __BuildControl__control54()
            parser.AddParsedSubObject(literal4)
            Me.__PageInspector_SetTraceData(New Object() {div, Nothing, 3686, 356, False})
            Return div
        End Function

        ''' <summary>
        ''' Closes the div_formContent div that __BuildControl__control8 opened. HtmlForm writes its
        ''' own end tag after this last child, so this closing div stays inside the form.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control55() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "    " & vbCrLf & "    </div>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 4042, 24, True})
            Return literal
        End Function

        ''' <summary>
        ''' HtmlForm renders the form tag, with its state and postback fields, around these
        ''' children. Its children come in this order: the six hidden fields, then the header,
        ''' subheader, info, inputs, alert, register and footer divs. Only one server-side form may
        ''' be visible on a page, so every control that posts back has to stay under form1.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim form As New HtmlForm()
            Me.form1 = form
            form.ID = "form1"
            Dim literal1 As LiteralControl = __BuildControl__control8()
            Dim customerNumberField As HiddenField
            Dim literal6 As LiteralControl
            Dim licenseKeyField As HiddenField
            Dim literal7 As LiteralControl
            Dim headerDiv As HtmlGenericControl
            Dim literal8 As LiteralControl
            Dim subheaderDiv As HtmlGenericControl
            Dim literal9 As LiteralControl
            Dim infoDiv As HtmlGenericControl
            Dim literal10 As LiteralControl
            Dim softphoneApiField As HiddenField
            Dim inputsDiv As HtmlGenericControl
            Dim literal11 As LiteralControl
            Dim alertDiv As HtmlGenericControl
            Dim literal12 As LiteralControl
            Dim registerDiv As HtmlGenericControl
            Dim literal13 As LiteralControl
            Dim footerDiv As HtmlGenericControl
            Dim literal14, literal2 As LiteralControl
            Dim licenseField As HiddenField
            Dim literal3 As LiteralControl
            Dim softphoneSessionField As HiddenField
            Dim literal4 As LiteralControl
            Dim reqAidField As HiddenField
            Dim literal5 As LiteralControl
            ' The hidden fields render in this order: SoftphoneApi, License, SoftphoneSession,
            ' req_aid, CustomerNumber, LicenseKey. This differs from the order of the local
            ' declarations above, because only the AddParsedSubObject calls decide the rendered
            ' order.
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(literal1)
            softphoneApiField = __BuildControlhid_SoftphoneApi()
            parser.AddParsedSubObject(softphoneApiField)
            literal2 = __BuildControl__control9()
            parser.AddParsedSubObject(literal2)
            licenseField = __BuildControlhid_License()
            parser.AddParsedSubObject(licenseField)
            literal3 = __BuildControl__control10()
            parser.AddParsedSubObject(literal3)
            softphoneSessionField = __BuildControlhid_SoftphoneSession()
            parser.AddParsedSubObject(softphoneSessionField)
            literal4 = __BuildControl__control11()
            parser.AddParsedSubObject(literal4)
            reqAidField = __BuildControlhid_req_aid()
            parser.AddParsedSubObject(reqAidField)
            literal5 = __BuildControl__control12()
            parser.AddParsedSubObject(literal5)
            customerNumberField = __BuildControlhid_CustomerNumber()
            parser.AddParsedSubObject(customerNumberField)
            literal6 = __BuildControl__control13()
            parser.AddParsedSubObject(literal6)
            licenseKeyField = __BuildControlhid_LicenseKey()
            parser.AddParsedSubObject(licenseKeyField)
            literal7 = __BuildControl__control14()
            parser.AddParsedSubObject(literal7)
            headerDiv = __BuildControldiv_header()
            parser.AddParsedSubObject(headerDiv)
            literal8 = __BuildControl__control15()
            parser.AddParsedSubObject(literal8)
            subheaderDiv = __BuildControldiv_subheader()
            parser.AddParsedSubObject(subheaderDiv)
            literal9 = __BuildControl__control16()
            parser.AddParsedSubObject(literal9)
            infoDiv = __BuildControldiv_info()
            parser.AddParsedSubObject(infoDiv)
            literal10 = __BuildControl__control33()
            parser.AddParsedSubObject(literal10)
            inputsDiv = __BuildControldiv_inputs()
            parser.AddParsedSubObject(inputsDiv)
            literal11 = __BuildControl__control42()
            parser.AddParsedSubObject(literal11)
            alertDiv = __BuildControldiv_alert()
            parser.AddParsedSubObject(alertDiv)
            literal12 = __BuildControl__control46()
            parser.AddParsedSubObject(literal12)
            registerDiv = __BuildControldiv_register()
            parser.AddParsedSubObject(registerDiv)
            literal13 = __BuildControl__control50()
            parser.AddParsedSubObject(literal13)
            footerDiv = __BuildControldiv_footer()
            parser.AddParsedSubObject(footerDiv)
            literal14 = __BuildControl__control55()
            parser.AddParsedSubObject(literal14)
            Me.__PageInspector_SetTraceData(New Object() {form, Nothing, 617, 3456, False})
            Return form
        End Function

        ''' <summary>
        ''' The last fixed text: it closes body and html. It pairs with __BuildControl__control6,
        ''' which opens the body, and __BuildControl__control2, which opens html.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control56() As LiteralControl
            Dim literal As New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 4073, 20, True})
            Return literal
        End Function

        ''' <summary>
        ''' Fills pageControl with seven top-level children: the opening text, the head, the body
        ''' and noscript opening text, div_noscript, the script text, form1 and the closing text.
        ''' FrameworkInitialize passes Me, so the tree ends up under this page.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal pageControl As license2_aspx)
            ' InitializeCulture runs before any control is created, so any culture it sets is
            ' already in place while the tree is built.
            Me.InitializeCulture()
            Dim literal1 As LiteralControl = __BuildControl__control2()
            Dim head As HtmlHead
            Dim literal2 As LiteralControl
            Dim noscriptDiv As HtmlGenericControl
            Dim literal3 As LiteralControl
            Dim form As HtmlForm
            Dim literal4 As LiteralControl
            Dim parser As IParserAccessor = pageControl
            parser.AddParsedSubObject(literal1)
            head = __BuildControl__control3()
            parser.AddParsedSubObject(head)
            literal2 = __BuildControl__control6()
            parser.AddParsedSubObject(literal2)
            noscriptDiv = __BuildControldiv_noscript()
            parser.AddParsedSubObject(noscriptDiv)
            literal3 = __BuildControl__control7()
            parser.AddParsedSubObject(literal3)
            form = __BuildControlform1()
            parser.AddParsedSubObject(form)
            literal4 = __BuildControl__control56()
            parser.AddParsedSubObject(literal4)
        End Sub

        ''' <summary>
        ''' Base initialisation runs first and the control tree is built after it. Because of that
        ''' order, the inherited control fields are set before the later page events where license2
        ''' would use them.
        ''' </summary>
        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            __BuildControlTree(Me)
            ' __fileDependencies was filled the first time the constructor ran, and every instance
            ' adds this same shared list.
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Request validation is off (web.config, as Mono's System.Web has no ValidateRequestMode).
            ' Posted text, such as the customer number, the licence key or the hidden field
            ' values, reaches the code without being checked for markup.
        End Sub

        ''' <summary>
        ''' Returns a fixed value, the same for every instance. The framework mixes this value into
        ''' view state checks, so changing it can make view state posted by an already rendered page
        ''' fail validation.
        ''' </summary>
        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -221857426
        End Function

        ''' <summary>
        ''' Only forwards to the base Page, which runs FrameworkInitialize and then the rest of the
        ''' page lifecycle for this request.
        ''' </summary>
        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
