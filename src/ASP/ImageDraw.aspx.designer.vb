Option Explicit On

Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class emr_imagedraw_aspx
        Inherits Global.EMR_ImageDraw
        Implements System.Web.SessionState.IRequiresSessionState

        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/EMR/ImageDraw.aspx"
            If Not emr_imagedraw_aspx.__initialized Then
                emr_imagedraw_aspx.__stringResource = Me.ReadStringResource()
                Dim dependencies As String() = New String(1) {}
                dependencies(0) = "~/EMR/ImageDraw.aspx"
                dependencies(1) = "~/EMR/ImageDraw.aspx.vb"
                emr_imagedraw_aspx.__fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                emr_imagedraw_aspx.__initialized = True
            End If
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlTitle
            Dim title As New HtmlTitle()
            Dim parser As IParserAccessor = title
            parser.AddParsedSubObject(New LiteralControl("Graphical Assessment"))
            Return title
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRStyle.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/EMRPatientRecord.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlLink
            Dim link As New HtmlLink()
            CType(link, IAttributeAccessor).SetAttribute("rel", "Stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            link.Href = "../CSS/wColorPicker.min.css"
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As HtmlLink
            Dim link As New HtmlLink()
            CType(link, IAttributeAccessor).SetAttribute("rel", "Stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            link.Href = "../CSS/wPaint.min.css"
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/jquery.datetimepicker.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim title As HtmlTitle = Me.__BuildControl__control3()
            Dim emrStyleLink, patientRecordLink, jqueryUiLink, colorPickerLink, paintLink, dateTimePickerLink As HtmlLink
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(title)
            emrStyleLink = Me.__BuildControl__control4()
            parser.AddParsedSubObject(emrStyleLink)
            patientRecordLink = Me.__BuildControl__control5()
            parser.AddParsedSubObject(patientRecordLink)
            jqueryUiLink = Me.__BuildControl__control6()
            parser.AddParsedSubObject(jqueryUiLink)
            colorPickerLink = Me.__BuildControl__control7()
            parser.AddParsedSubObject(colorPickerLink)
            paintLink = Me.__BuildControl__control8()
            parser.AddParsedSubObject(paintLink)
            dateTimePickerLink = Me.__BuildControl__control9()
            parser.AddParsedSubObject(dateTimePickerLink)
            head.SetRenderMethodDelegate(New RenderMethod(AddressOf Me.__Render__control2))
            Return head
        End Function

        Private Sub __Render__control2(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
            parameterContainer.Controls(0).RenderControl(writer)
            parameterContainer.Controls(1).RenderControl(writer)
            parameterContainer.Controls(2).RenderControl(writer)
            parameterContainer.Controls(3).RenderControl(writer)
            Me.WriteUTF8ResourceString(writer, 0, 530, True)
            parameterContainer.Controls(4).RenderControl(writer)
            writer.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/wColorPicker.min.js""></script>" & vbCrLf & "    ")
            parameterContainer.Controls(5).RenderControl(writer)
            Me.WriteUTF8ResourceString(writer, 530, 637, True)
            parameterContainer.Controls(6).RenderControl(writer)
            Me.WriteUTF8ResourceString(writer, 1167, 1135, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Docode")))
            Me.WriteUTF8ResourceString(writer, 2302, 1435, True)
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("PT_NO")))
            writer.Write("' + ""&DoCode="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("DoCode")))
            writer.Write("' + ""&VisitNo="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("VisitNo")))
            writer.Write("' + ""&IPNo="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("IPNo")))
            writer.Write("' + ""&Popup=Y"";" & vbCrLf & "                var wWidth = ""95%"";" & vbCrLf & "                var wHeight = $(window).height() - 90;" & vbCrLf & vbCrLf & "                var dialogOpts = {" & vbCrLf & "                    modal: true," & vbCrLf & "                    title: '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("MenuName")))
            Me.WriteUTF8ResourceString(writer, 3737, 2738, True)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlScriptManager1() As ScriptManager
            Dim manager As New ScriptManager()
            ScriptManager1 = manager
            manager.ID = "ScriptManager1"
            Return manager
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivTitle() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divTitle = div
            CType(div, IAttributeAccessor).SetAttribute("class", "TitleDisplay")
            div.ID = "divTitle"
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        Graphical Assessment" & vbCrLf & "    "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhidSlno() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidSlno = hidden
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hidSlno"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhdnImageSlno() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdnImageSlno = hidden
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnImageSlno"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhdnSelectedSrc() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdnSelectedSrc = hidden
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnSelectedSrc"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlimgnew() As HtmlImage
            Dim image As New HtmlImage()
            imgnew = image
            image.ID = "imgnew"
            Return image
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control11(ByVal container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control13() As HtmlImage
            Dim image As New HtmlImage()
            image.TemplateControl = Me
            image.ID = "imgImagesData"
            CType(image, IAttributeAccessor).SetAttribute("class", "ImgDraw")
            CType(image, IAttributeAccessor).SetAttribute("data-init", "1")
            image.Alt = ""
            AddHandler image.DataBinding, AddressOf Me.__DataBinding__control13
            Return image
        End Function

        Public Sub __DataBinding__control13(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As RepeaterItem
            Dim image As HtmlImage = CType(sender, HtmlImage)
            item = CType(image.BindingContainer, RepeaterItem)
            image.Src = Convert.ToString(item.DataItem("imagesrc"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control14() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hdnimagedata"
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control15() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hdnImageSlno"
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf Me.__DataBinding__control15
            Return hidden
        End Function

        Public Sub __DataBinding__control15(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As RepeaterItem
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            item = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(item.DataItem("Slno"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control16() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hdnFileName"
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf Me.__DataBinding__control16
            Return hidden
        End Function

        Public Sub __DataBinding__control16(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As RepeaterItem
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            item = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(item.DataItem("fileName"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control17() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hidden.TemplateControl = Me
            hidden.ID = "hdndelete"
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            AddHandler hidden.DataBinding, AddressOf Me.__DataBinding__control17
            Return hidden
        End Function

        Public Sub __DataBinding__control17(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As RepeaterItem
            Dim hidden As HtmlInputHidden = CType(sender, HtmlInputHidden)
            item = CType(hidden.BindingContainer, RepeaterItem)
            hidden.Value = Convert.ToString(item.DataItem("Delete"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control19() As DataBoundLiteralControl
            Dim literal As New DataBoundLiteralControl(1, 1)
            AddHandler literal.DataBinding, AddressOf Me.__DataBind__control19
            Return literal
        End Function

        Public Sub __DataBind__control19(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As RepeaterItem
            Dim literal As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            item = CType(literal.BindingContainer, RepeaterItem)
            literal.SetDataBoundString(0, HttpUtility.HtmlEncode(Convert.ToString(item.DataItem("Description"), CultureInfo.CurrentCulture)))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control18() As HtmlTextArea
            Dim remarks As New HtmlTextArea()
            remarks.TemplateControl = Me
            remarks.Rows = 2
            CType(remarks, IAttributeAccessor).SetAttribute("class", "Dictionary")
            CType(remarks, IAttributeAccessor).SetAttribute("spellcheck", "true")
            CType(remarks, IAttributeAccessor).SetAttribute("maxlength", "1000")
            CType(remarks, IAttributeAccessor).SetAttribute("placeholder", "Remarks..")
            remarks.ID = "txtRemarks"
            CType(remarks, IAttributeAccessor).SetAttribute("style", "width: 60%; resize: none")
            Dim description As DataBoundLiteralControl = Me.__BuildControl__control19()
            Dim parser As IParserAccessor = remarks
            parser.AddParsedSubObject(description)
            Return remarks
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control20() As ImageButton
            Dim button As New ImageButton()
            button.TemplateControl = Me
            button.ApplyStyleSheetSkin(Me)
            button.ID = "imgDelete"
            CType(button, IAttributeAccessor).SetAttribute("Style", "padding: 0px")
            button.CssClass = "NewButton"
            button.ImageUrl = "../Img/boxclose.png"
            button.ToolTip = "Delete Image"
            button.CommandName = "DeleteRow"
            AddHandler button.DataBinding, AddressOf Me.__DataBinding__control20
            Return button
        End Function

        Public Sub __DataBinding__control20(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As RepeaterItem
            Dim button As ImageButton = CType(sender, ImageButton)
            item = CType(button.BindingContainer, RepeaterItem)
            button.CommandArgument = Convert.ToString(item.DataItem("Slno"), CultureInfo.CurrentCulture)
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control12(ByVal container As Control)
            Dim image As HtmlImage
            Dim imageData, imageSlno, fileName, deleteFlag As HtmlInputHidden
            Dim remarks As HtmlTextArea
            Dim deleteButton As ImageButton
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                <div style=""position: relative;"">" & vbCrLf & "                                    "))
            image = Me.__BuildControl__control13()
            parser.AddParsedSubObject(image)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    "))
            imageData = Me.__BuildControl__control14()
            parser.AddParsedSubObject(imageData)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    "))
            imageSlno = Me.__BuildControl__control15()
            parser.AddParsedSubObject(imageSlno)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    "))
            fileName = Me.__BuildControl__control16()
            parser.AddParsedSubObject(fileName)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    "))
            deleteFlag = Me.__BuildControl__control17()
            parser.AddParsedSubObject(deleteFlag)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </div>" & vbCrLf & "                                <div style=""margin-top: 10px;"">" & vbCrLf & "                                    "))
            remarks = Me.__BuildControl__control18()
            parser.AddParsedSubObject(remarks)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </div>" & vbCrLf & "                                <div style=""border-bottom: 1px #c1bcbc solid; text-align: right; margin-right: 20px;"">" & vbCrLf & "                                    "))
            deleteButton = Me.__BuildControl__control20()
            parser.AddParsedSubObject(deleteButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </div>" & vbCrLf & "                            "))
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control21(ByVal container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlrptImage() As Repeater
            Dim images As New Repeater()
            rptImage = images
            images.HeaderTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControl__control11))
            images.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControl__control12))
            images.FooterTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControl__control21))
            images.ID = "rptImage"
            Return images
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivFile() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divFile = div
            div.TemplateControl = Me
            div.ID = "divFile"
            CType(div, IAttributeAccessor).SetAttribute("style", "width: 70%; height: 77vh; float: left; box-sizing: border-box;" & vbCrLf & "                        overflow-y: auto; border-top: 1px #ece4e4 solid;")
            Dim images As Repeater
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        "))
            images = Me.__BuildControlrptImage()
            parser.AddParsedSubObject(images)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivFilename() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divFilename = div
            div.TemplateControl = Me
            div.ID = "divFilename"
            CType(div, IAttributeAccessor).SetAttribute("style", "width: 30%; height: 77vh; float: left;" & vbCrLf & "                        border: 1px solid #f3e9e9; box-sizing: border-box;")
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtnImage() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btnImage = button
            button.TemplateControl = Me
            CType(button, IAttributeAccessor).SetAttribute("type", "button")
            button.ID = "btnImage"
            button.Value = "Image"
            CType(button, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhdnImageUrl() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdnImageUrl = hidden
            hidden.TemplateControl = Me
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnImageUrl"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtnLoadDraw() As HtmlInputButton
            Dim button As New HtmlInputButton()
            btnLoadDraw = button
            button.TemplateControl = Me
            CType(button, IAttributeAccessor).SetAttribute("type", "button")
            button.ID = "btnLoadDraw"
            CType(button, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control10(ByVal container As Control)
            Dim fileDiv, fileNameDiv As HtmlGenericControl
            Dim imageButton As HtmlInputButton
            Dim imageUrl As HtmlInputHidden
            Dim loadDrawButton As HtmlInputButton
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            fileDiv = Me.__BuildControldivFile()
            parser.AddParsedSubObject(fileDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            fileNameDiv = Me.__BuildControldivFilename()
            parser.AddParsedSubObject(fileNameDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            imageButton = Me.__BuildControlbtnImage()
            parser.AddParsedSubObject(imageButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            imageUrl = Me.__BuildControlhdnImageUrl()
            parser.AddParsedSubObject(imageUrl)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
            loadDrawButton = Me.__BuildControlbtnLoadDraw()
            parser.AddParsedSubObject(loadDrawButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlUpdatePanel7() As UpdatePanel
            Dim panel As New UpdatePanel()
            UpdatePanel7 = panel
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControl__control10))
            panel.ID = "UpdatePanel7"
            ' Mono's UpdatePanel lacks the IAttributeAccessor that the reference assemblies give it: CObj leaves the check to run time.
            TryCast(CObj(panel), IAttributeAccessor)?.SetAttribute("style", "width: 100%;")
            Return panel
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivImageDraw() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            divImageDraw = div
            div.ID = "divImageDraw"
            CType(div, IAttributeAccessor).SetAttribute("style", "height: 77vh; width: 100%; padding-left: 20px;" & vbCrLf & "            box-sizing: border-box;")
            Dim panel As UpdatePanel
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            panel = Me.__BuildControlUpdatePanel7()
            parser.AddParsedSubObject(panel)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            Return div
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhdnchange() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            hdnchange = hidden
            CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
            hidden.ID = "hdnchange"
            Return hidden
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlBtnSave() As HtmlInputButton
            Dim button As New HtmlInputButton()
            BtnSave = button
            CType(button, IAttributeAccessor).SetAttribute("type", "button")
            CType(button, IAttributeAccessor).SetAttribute("style", "height: 30px")
            CType(button, IAttributeAccessor).SetAttribute("class", "NewButton buttonStyle eventSave")
            button.ID = "BtnSave"
            button.Value = "Save [Alt+S]"
            CType(button, IAttributeAccessor).SetAttribute("onclick", "SaveWithImages();")
            Return button
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim manager As ScriptManager
            Dim titleDiv As HtmlGenericControl
            Dim slnoHidden, imageSlnoHidden, selectedSrcHidden As HtmlInputHidden
            Dim newImage As HtmlImage
            Dim imageDrawDiv As HtmlGenericControl
            Dim changeHidden As HtmlInputHidden
            Dim saveButton As HtmlInputButton
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            manager = Me.__BuildControlScriptManager1()
            parser.AddParsedSubObject(manager)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            titleDiv = Me.__BuildControldivTitle()
            parser.AddParsedSubObject(titleDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div id=""SummaryDiv"" style=""width: 100%; box-sizing: border-box; padding: 0px"">" & vbCrLf & "        "))
            slnoHidden = Me.__BuildControlhidSlno()
            parser.AddParsedSubObject(slnoHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            imageSlnoHidden = Me.__BuildControlhdnImageSlno()
            parser.AddParsedSubObject(imageSlnoHidden)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            selectedSrcHidden = Me.__BuildControlhdnSelectedSrc()
            parser.AddParsedSubObject(selectedSrcHidden)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(6475, 312, True))
            newImage = Me.__BuildControlimgnew()
            parser.AddParsedSubObject(newImage)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            imageDrawDiv = Me.__BuildControldivImageDraw()
            parser.AddParsedSubObject(imageDrawDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    <div id=""divFooterTools"" class=""LGBorder LGShadow"" style=""position: fixed; bottom: -2px;" & vbCrLf & "        left: 0px; background-color: #f1f1f1; width: 100%; padding: 10px; text-align: right;" & vbCrLf & "        box-sizing: border-box;"">" & vbCrLf & "        "))
            changeHidden = Me.__BuildControlhdnchange()
            parser.AddParsedSubObject(changeHidden)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(6787, 448, True))
            saveButton = Me.__BuildControlBtnSave()
            parser.AddParsedSubObject(saveButton)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    "))
            Return form
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal pageControl As emr_imagedraw_aspx)
            Me.InitializeCulture()
            Dim head As HtmlHead
            Dim form As HtmlForm
            Dim parser As IParserAccessor = pageControl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))
            head = Me.__BuildControl__control2()
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            form = Me.__BuildControlform1()
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(emr_imagedraw_aspx.__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(emr_imagedraw_aspx.__fileDependencies)
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -736082943
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
