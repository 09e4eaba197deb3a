' Builds and renders the Diabetic Passport page: the head with its meta tag, title, style sheets
' and a long inline script, then a form with a script manager, a progress indicator, an update
' panel around a details area, a hidden doctor area and the Save and Load buttons. The constructor
' loads a shared string resource once, and FrameworkInitialize points the page at it before
' building the control tree. Literal markup and script are read from that resource by offset and
' length. Several request values are escaped and written into the script as quoted JavaScript
' strings.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP

    <Global.System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class emr_diabeticpassport_aspx
        Inherits Global.EMR_DiabeticPassport
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Shared by every instance: the first constructed page fills the resource and dependency
        ''' fields, and later instances reuse them instead of reading them again.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            ' Gives the page its own path, which the framework uses to resolve relative references
            ' such as the "../css" links in the head.
            Me.AppRelativeVirtualPath = "~/EMR/DiabeticPassport.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' Two slots, for the markup file and its code file, so a change to either one
                ' marks the page as dependent on it.
                Dim dependencies(1) As String
                dependencies(0) = "~/EMR/DiabeticPassport.aspx"
                dependencies(1) = "~/EMR/DiabeticPassport.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds, so requests to this page are allowed to run
            ' far longer than the default limit.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False means Page_Load and similar handlers are not hooked up by name, so page
        ''' events must be wired explicitly in the base class.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlMeta
            Dim meta As New HtmlMeta()
            ' The http-equiv attribute is not a typed property of HtmlMeta, so it is set through
            ' the generic attribute accessor.
            CType(meta, IAttributeAccessor).SetAttribute("http-equiv", "Content-Type")
            meta.Content = "text/html; charset=utf-8"
            Return meta
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlTitle
            Dim pageTitle As New HtmlTitle()
            Dim parser As IParserAccessor = pageTitle
            parser.AddParsedSubObject(New LiteralControl("Diabetic Passport"))
            Return pageTitle
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRStyle.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRPatientRecord.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/jquery.datetimepicker.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        ''' <summary>
        ''' Children are added in a fixed order (meta, title, then four style sheets at indexes 2 to
        ''' 5), and __Render__control2 renders them by index. Reordering or inserting a child here
        ''' shifts those indexes.
        ''' </summary>
        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim pageHead As New HtmlHead("head")
            Dim parser As IParserAccessor = pageHead
            parser.AddParsedSubObject(__BuildControl__control3())
            parser.AddParsedSubObject(__BuildControl__control4())
            parser.AddParsedSubObject(__BuildControl__control5())
            parser.AddParsedSubObject(__BuildControl__control6())
            parser.AddParsedSubObject(__BuildControl__control7())
            parser.AddParsedSubObject(__BuildControl__control8())
            ' Replaces the head's normal child rendering, so resource text and script can be
            ' placed between specific children.
            pageHead.SetRenderMethodDelegate(New RenderMethod(AddressOf __Render__control2))
            Return pageHead
        End Function

        ''' <summary>
        ''' Writes the head by interleaving child controls with slices of the string resource. The
        ''' slices run back to back: 0+604=604, 604+2055=2659, 2659+485=3144, and so on up to
        ''' 9084+1579=10663, where the form's first literal begins. Any change to a slice length
        ''' must shift every later offset.
        ''' </summary>
        Private Sub __Render__control2(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            parameterContainer.Controls(0).RenderControl(__w)
            parameterContainer.Controls(1).RenderControl(__w)
            parameterContainer.Controls(2).RenderControl(__w)
            parameterContainer.Controls(3).RenderControl(__w)
            parameterContainer.Controls(4).RenderControl(__w)
            ' The first script or markup slice is placed after the jQuery UI style sheet (index 4)
            ' and before the datetimepicker style sheet (index 5).
            Me.WriteUTF8ResourceString(__w, 0, 604, True)
            parameterContainer.Controls(5).RenderControl(__w)
            Me.WriteUTF8ResourceString(__w, 604, 2055, True)
            ' Request(...) looks through the query string, form, cookies and server variables.
            ' JavaScriptStringEncode escapes quotes and backslashes so the value stays inside the
            ' single-quoted literal that the preceding text opens.
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("TableExpand")))
            ' When TableExpand is Y, the expanded table setup runs; otherwise the ordinary one
            ' runs. A missing parameter encodes as an empty string and takes the else branch.
            __w.Write("' == 'Y') {" & vbCrLf & "                SetDatatableExpand();" & vbCrLf & "            } else {            " & vbCrLf & "                SetDatatable();" & vbCrLf & "            }" & vbCrLf & "            if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("DrWise")))
            ' DrWise equal to Y hides every element with class clsDr. The trailing "if ('" opens
            ' the literal that the popup value fills.
            __w.Write("' == 'Y') {" & vbCrLf & "                $("".clsDr"").hide();" & vbCrLf & "            }" & vbCrLf & "            if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("popup")))
            Me.WriteUTF8ResourceString(__w, 2659, 485, True)
            ' TableExpand and popup are each written twice, in separate parts of the script, and
            ' each time they are escaped the same way.
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("TableExpand")))
            Me.WriteUTF8ResourceString(__w, 3144, 290, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("popup")))
            Me.WriteUTF8ResourceString(__w, 3434, 3140, True)
            ' Writes the patient number into the script with the same escaping as the other
            ' request values.
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("pt_no")))
            Me.WriteUTF8ResourceString(__w, 6574, 2510, True)
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("DoCode")))
            Me.WriteUTF8ResourceString(__w, 9084, 1579, True)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlScriptManager1() As ScriptManager
            Dim manager As New ScriptManager()
            ' Stores the instance in the page's field so the base class can reach it. The manager
            ' has to come before the update panel and progress control in the form, because both
            ' depend on it.
            ScriptManager1 = manager
            manager.ID = "ScriptManager1"
            Return manager
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control9(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            ' Builds the progress template's content: a status box that is shown while an
            ' asynchronous postback is running.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <div class=""divLoadStatus"" style=""top: 40px"">" & vbCrLf & "                Working...Please Wait..." & vbCrLf & "            </div>" & vbCrLf & "        "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlupdateProgress1() As UpdateProgress
            Dim progress As New UpdateProgress()
            updateProgress1 = progress
            ' The template is only stored here and is instantiated by the UpdateProgress control
            ' when it builds its own children.
            progress.ProgressTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control9))
            progress.ID = "updateProgress1"
            Return progress
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivDetails() As HtmlGenericControl
            Dim detailsDiv As New HtmlGenericControl("div")
            divDetails = detailsDiv
            ' Built inside the panel's template, so its owning template control is set to the page
            ' explicitly, which lets it resolve against the page.
            detailsDiv.TemplateControl = Me
            detailsDiv.ID = "divDetails"
            CType(detailsDiv, IAttributeAccessor).SetAttribute("style", "width: 100%; padding: 3px !important;" & vbCrLf & "            overflow-y: hidden;box-sizing: border-box; height: 87vh;")
            Dim parser As IParserAccessor = detailsDiv
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            Return detailsDiv
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control10(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            ' Places divDetails inside the update panel's content, so it is the part that is
            ' refreshed on a partial postback.
            parser.AddParsedSubObject(__BuildControldivDetails())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "         "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control12() As AsyncPostBackTrigger
            Dim trigger As New AsyncPostBackTrigger()
            trigger.ControlID = "btSave"
            trigger.EventName = "ServerClick"
            Return trigger
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control11(ByVal __ctrl As UpdatePanelTriggerCollection)
            __ctrl.Add(__BuildControl__control12())
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlupdPanel1() As UpdatePanel
            Dim panel As New UpdatePanel()
            updPanel1 = panel
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control10))
            panel.ID = "updPanel1"
            __BuildControl__control11(panel.Triggers)
            Return panel
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivDoctor() As HtmlGenericControl
            Dim doctorDiv As New HtmlGenericControl("div")
            divDoctor = doctorDiv
            doctorDiv.ID = "divDoctor"
            ' Starts hidden with display:none and takes 60% of its container's height, while
            ' divDetails uses 87vh.
            CType(doctorDiv, IAttributeAccessor).SetAttribute("style", "width: 100%; padding: 3px !important;overflow:hidden;display:none;" & vbCrLf & "            box-sizing: border-box; height: 60%;")
            Dim parser As IParserAccessor = doctorDiv
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            Return doctorDiv
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtSave() As HtmlButton
            Dim saveButton As New HtmlButton()
            btSave = saveButton
            saveButton.ID = "btSave"
            ' The eventSave class and the Alt+S text in the label are the only links to
            ' client-side handling that appear here.
            CType(saveButton, IAttributeAccessor).SetAttribute("class", "NewButton eventSave")
            CType(saveButton, IAttributeAccessor).SetAttribute("style", "height: 30px;" & vbCrLf & "            width: 100px;")
            Dim parser As IParserAccessor = saveButton
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            Save[Alt+S]"))
            Return saveButton
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtnLoad() As HtmlInputButton
            Dim loadButton As New HtmlInputButton()
            btnLoad = loadButton
            ' Setting type to button keeps this input from submitting the form. It is also hidden
            ' with display:none, so it is not shown on the page.
            CType(loadButton, IAttributeAccessor).SetAttribute("type", "button")
            loadButton.ID = "btnLoad"
            loadButton.Value = "Load"
            CType(loadButton, IAttributeAccessor).SetAttribute("style", "display:none;")
            Return loadButton
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim pageForm As New HtmlForm()
            form1 = pageForm
            pageForm.ID = "form1"
            Dim parser As IParserAccessor = pageForm
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControlScriptManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControlupdateProgress1())
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(10663, 334, True))
            parser.AddParsedSubObject(__BuildControlupdPanel1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControldivDoctor())
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(10997, 381, True))
            parser.AddParsedSubObject(__BuildControlbtSave())
            parser.AddParsedSubObject(New LiteralControl("  " & vbCrLf & "            "))
            parser.AddParsedSubObject(__BuildControlbtnLoad())
            parser.AddParsedSubObject(New LiteralControl("      " & vbCrLf & "    </div>" & vbCrLf & "    "))
            Return pageForm
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As emr_diabeticpassport_aspx)
            ' Applies culture settings before any control is built, so controls created afterwards
            ' use the request's culture.
            Me.InitializeCulture()
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))
            parser.AddParsedSubObject(__BuildControl__control2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            parser.AddParsedSubObject(__BuildControlform1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' Must run before the tree is built and rendered, because
            ' CreateResourceBasedLiteralControl and WriteUTF8ResourceString both read from this
            ' resource.
            Me.SetStringResourcePointer(__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation for values read later, so a request value that fails
            ' validation raises an error when it is read, for example in the Request(...) calls
            ' during rendering.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' A fixed value that identifies this page type to the framework, and it should only
            ' change together with the page's markup.
            Return -1825833159
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
