' Builds the CSSD home page on top of CSSD_CSSDHome, filling the master page's "head" and
' "ContentPlaceHolder1" placeholders. FrameworkInitialize points the page at a shared string
' resource and registers template builders that later create a hidden selected-date field and an
' UpdatePanel holding a select-all checkbox and a machine DataGrid. Each grid row carries EQ_CODE
' in a hidden input next to a checkbox, with EQ_NAME shown as text. The placeholder content
' renders through a custom delegate that mixes resource text, literal markup, today's date and the
' current time with its two child controls.
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    ''' <summary>
    ''' Implementing IRequiresSessionState makes ASP.NET give each request to this page read/write
    ''' session state.
    ''' </summary>
    Public Class cssd_cssdhome_aspx
        Inherits Global.CSSD_CSSDHome
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Shared across all instances, so the resource and dependency list are read by the first
        ''' constructor and reused by every later one.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()> Public Sub New()
            Me.AppRelativeVirtualPath = "~/CSSD/CSSDHome.aspx"
            ' Only the first construction loads the string resource and builds the dependency
            ' list; later instances skip straight to using the shared fields.
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' New String(7) allocates eight slots, indices 0 to 7, one for each path assigned
                ' below.
                Dim dependencies As String() = New String(7) {}
                dependencies(0) = "~/CSSD/CSSDHome.aspx"
                dependencies(1) = "~/CSSD/CSSDMaster.master"
                dependencies(2) = "~/CSSD/CSSDMaster.master.vb"
                dependencies(3) = "~/UIComponents/Alerts.ascx"
                dependencies(4) = "~/UIComponents/Alerts.ascx.vb"
                dependencies(5) = "~/UIComponents/ToolBar.ascx"
                dependencies(6) = "~/UIComponents/ToolBar.ascx.vb"
                dependencies(7) = "~/CSSD/CSSDHome.aspx.vb"
                ' The wrapped list is attached to each instance in FrameworkInitialize through
                ' AddWrappedFileDependencies.
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' False stops ASP.NET from wiring Page_Load-style handlers by method name, so any
                ' page events must be hooked explicitly.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The whole "head" placeholder is one literal slice of the shared resource.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControlContent1(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(246, 3756, True))
        End Sub

        ''' <summary>
        ''' Assigns the control to the txtSelectedDate field before configuring it, so code working
        ''' with the page reaches this instance; its value starts empty.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControltxtSelectedDate() As HtmlInputHidden
            Dim ctrl As HtmlInputHidden = New HtmlInputHidden()
            txtSelectedDate = ctrl
            ctrl.TemplateControl = Me
            CType(ctrl, IAttributeAccessor).SetAttribute("type", "hidden")
            ctrl.ID = "txtSelectedDate"
            ctrl.Value = ""
            Return ctrl
        End Function

        ''' <summary>
        ''' Stored in chkSelectAllMachines so page code can read it; the inline style and class are
        ''' emitted as plain attributes.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControlchkSelectAllMachines() As HtmlInputCheckBox
            Dim ctrl As HtmlInputCheckBox = New HtmlInputCheckBox()
            chkSelectAllMachines = ctrl
            ctrl.TemplateControl = Me
            CType(ctrl, IAttributeAccessor).SetAttribute("type", "checkbox")
            ctrl.ID = "chkSelectAllMachines"
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "color: rgb(2, 162, 252);" & vbCrLf & "                        vertical-align: Middle; margin-left: 10px")
            CType(ctrl, IAttributeAccessor).SetAttribute("class", "selallclass")
            Return ctrl
        End Function

        ''' <summary>
        ''' Alternating rows get both grdAltItemStyle and DocRow, so CSS aimed at DocRow covers
        ''' every data row.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControl__control3(ByVal __ctrl As TableItemStyle)
            __ctrl.CssClass = "grdAltItemStyle DocRow"
        End Sub

        <DebuggerNonUserCode()> Private Sub __BuildControl__control4(ByVal __ctrl As TableItemStyle)
            __ctrl.CssClass = "DocRow"
        End Sub

        <DebuggerNonUserCode()> Private Sub __BuildControl__control5(ByVal __ctrl As TableItemStyle)
            __ctrl.CssClass = "grdHeader"
        End Sub

        ''' <summary>
        ''' Visible False keeps EQ_CODE out of the rendered table while the column still holds index
        ''' 0, putting the select column at 1 and the name column at 2.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControl__control7() As BoundColumn
            Dim column As BoundColumn = New BoundColumn()
            column.Visible = False
            column.DataField = "EQ_CODE"
            Return column
        End Function

        ''' <summary>
        ''' Not stored in a page field because one checkbox is created per row; the DataGridItem is
        ''' a naming container, so each row's "chkMachine" gets a distinct client ID.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControl__control10() As HtmlInputCheckBox
            Dim ctrl As HtmlInputCheckBox = New HtmlInputCheckBox()
            ctrl.TemplateControl = Me
            CType(ctrl, IAttributeAccessor).SetAttribute("type", "checkbox")
            ctrl.ID = "chkMachine"
            CType(ctrl, IAttributeAccessor).SetAttribute("class", "chkMachine Selectable")
            Return ctrl
        End Function

        ''' <summary>
        ''' The per-row hidden code input gets its value only when the row is data-bound, through
        ''' the handler attached here.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControl__control11() As HtmlInputHidden
            Dim ctrl As HtmlInputHidden = New HtmlInputHidden()
            ctrl.TemplateControl = Me
            CType(ctrl, IAttributeAccessor).SetAttribute("type", "hidden")
            ctrl.ID = "txtMachineCode"
            AddHandler ctrl.DataBinding, AddressOf Me.__DataBinding__control11
            Return ctrl
        End Function

        ''' <summary>
        ''' Runs once per row during DataBind: BindingContainer is the row's DataGridItem, and its
        ''' DataItem's EQ_CODE becomes the input value, so a row whose EQ_CODE is 17 renders value
        ''' "17".
        ''' </summary>
        Public Sub __DataBinding__control11(ByVal sender As Object, ByVal e As EventArgs)
            Dim container As DataGridItem
            Dim target As HtmlInputHidden = CType(sender, HtmlInputHidden)
            container = CType(target.BindingContainer, DataGridItem)
            ' Convert.ToString turns a null or DBNull code into an empty string rather than
            ' throwing.
            target.Value = Convert.ToString(DataBinder.Eval(container, "DataItem.EQ_CODE"), CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Template body run for each row: whitespace literals around the checkbox and the hidden
        ''' code input, added in that order.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControl__control9(ByVal __ctrl As Control)
            Dim machineCheck As HtmlInputCheckBox
            Dim machineCode As HtmlInputHidden
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        "))
            machineCheck = __BuildControl__control10()
            parser.AddParsedSubObject(machineCheck)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                        "))
            machineCode = __BuildControl__control11()
            parser.AddParsedSubObject(machineCode)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                    "))
        End Sub

        ''' <summary>
        ''' A 12-pixel header keeps the checkbox column narrow, while its cells are right-aligned.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControl__control12(ByVal __ctrl As TableItemStyle)
            __ctrl.Width = New Unit(12.0R, UnitType.Pixel)
        End Sub

        <DebuggerNonUserCode()> Private Sub __BuildControl__control13(ByVal __ctrl As TableItemStyle)
            __ctrl.HorizontalAlign = HorizontalAlign.Right
        End Sub

        <DebuggerNonUserCode()> Private Function __BuildControl__control8() As TemplateColumn
            Dim column As TemplateColumn = New TemplateColumn()
            ' CompiledTemplateBuilder calls __BuildControl__control9 each time the grid
            ' instantiates a row, giving every row fresh controls.
            column.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControl__control9))
            __BuildControl__control12(column.HeaderStyle)
            __BuildControl__control13(column.ItemStyle)
            Return column
        End Function

        ''' <summary>
        ''' The only visible text column: EQ_NAME under a "Machine" header, left-aligned in both
        ''' header and cells.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControl__control14() As BoundColumn
            Dim column As BoundColumn = New BoundColumn()
            column.DataField = "EQ_NAME"
            column.ItemStyle.CssClass = "DocName"
            column.HeaderText = "Machine"
            column.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            column.ItemStyle.HorizontalAlign = HorizontalAlign.Left
            Return column
        End Function

        ''' <summary>
        ''' Add order sets column order, so reordering these calls changes which index each column
        ''' occupies.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControl__control6(ByVal __ctrl As DataGridColumnCollection)
            Dim codeColumn As BoundColumn = __BuildControl__control7()
            __ctrl.Add(codeColumn)
            Dim selectColumn As TemplateColumn = __BuildControl__control8()
            __ctrl.Add(selectColumn)
            Dim nameColumn As BoundColumn = __BuildControl__control14()
            __ctrl.Add(nameColumn)
        End Sub

        <DebuggerNonUserCode()> Private Function __BuildControlgrdMachines() As DataGrid
            Dim grid As DataGrid = New DataGrid()
            grdMachines = grid
            grid.TemplateControl = Me
            ' Skin values are applied first so the explicit settings below override anything the
            ' theme sets.
            grid.ApplyStyleSheetSkin(Me)
            grid.ID = "grdMachines"
            grid.TabIndex = 1
            grid.CssClass = "grdDetails dataTable"
            CType(grid, IAttributeAccessor).SetAttribute("Style", "margin-top: 10px; border-collapse: collapse; rules: none; width: 100%;" & vbCrLf & "                            outline: none")
            ' With automatic columns off, only the three columns added in __BuildControl__control6
            ' appear, whatever fields the data source has.
            grid.AutoGenerateColumns = False
            grid.BorderStyle = BorderStyle.None
            grid.CellSpacing = 2
            __BuildControl__control3(grid.AlternatingItemStyle)
            __BuildControl__control4(grid.ItemStyle)
            __BuildControl__control5(grid.HeaderStyle)
            __BuildControl__control6(grid.Columns)
            Return grid
        End Function

        <DebuggerNonUserCode()> Private Sub __BuildControl__control2(ByVal __ctrl As Control)
            Dim selectAll As HtmlInputCheckBox
            Dim grid As DataGrid
            Dim parser As IParserAccessor = __ctrl
            ' The string resource is CSSDHome.aspx itself, and each slice is a byte offset and
            ' length of a literal run in it: 246+3756 is the "head" content, 4102+55 Content2's
            ' text up to txtSelectedDate's value, 4532+2 and 4743+48 the text around the select-all
            ' checkbox, and 6539+76 the text after the update panel. Editing the markup moves them.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4532, 2, True))
            selectAll = __BuildControlchkSelectAllMachines()
            parser.AddParsedSubObject(selectAll)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4743, 48, True))
            grid = __BuildControlgrdMachines()
            parser.AddParsedSubObject(grid)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    </div>" & vbCrLf & "                </div>" & vbCrLf & "            "))
        End Sub

        ''' <summary>
        ''' The panel builds its content from __BuildControl__control2 through the template; the
        ''' panel itself is kept in UpdatePanel1.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControlUpdatePanel1() As UpdatePanel
            Dim panel As UpdatePanel = New UpdatePanel()
            UpdatePanel1 = panel
            panel.TemplateControl = Me
            panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControl__control2))
            panel.ID = "UpdatePanel1"
            Return panel
        End Function

        ''' <summary>
        ''' Child order is fixed here: index 0 is the hidden date input and index 1 the update
        ''' panel, which __RenderContent2 relies on.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControlContent2(ByVal __ctrl As Control)
            Dim selectedDate As HtmlInputHidden = __BuildControltxtSelectedDate()
            Dim panel As UpdatePanel
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(selectedDate)
            panel = __BuildControlUpdatePanel1()
            parser.AddParsedSubObject(panel)
            ' Replaces the default rendering of this placeholder, so only what __RenderContent2
            ' writes reaches the response.
            __ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf Me.__RenderContent2))
        End Sub

        ''' <summary>
        ''' Writes the placeholder's markup in document order, rendering each child control at its
        ''' place between literal text.
        ''' </summary>
        Private Sub __RenderContent2(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            Me.WriteUTF8ResourceString(__w, 4102, 55, True)
            ' Invariant culture keeps the day/month/four-digit-year format with slashes regardless
            ' of the server's culture settings.
            __w.Write(Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            __w.Write("' />" & vbCrLf & "        ")
            ' Controls(0) is the txtSelectedDate input added first in __BuildControlContent2.
            parameterContainer.Controls(0).RenderControl(__w)
            __w.Write(vbCrLf & "        <input type=""hidden"" id=""txtScreenView"" value=""DAY"" />" & vbCrLf & "        <div id=""DoctorsListDiv"" style="""">" & vbCrLf & "        ")
            ' Controls(1) is UpdatePanel1, which renders the select-all checkbox and the machine
            ' grid.
            parameterContainer.Controls(1).RenderControl(__w)
            Me.WriteUTF8ResourceString(__w, 6539, 76, True)
            ' "hh:mm tt" is a 12-hour clock with AM/PM, so a server time of 13:05 renders as
            ' "01:05 PM"; the time is taken once per render and doesn't change on the client.
            __w.Write(Date.Now.ToString("hh:mm tt", CultureInfo.InvariantCulture))
            __w.Write("</h1>" & vbCrLf & "                    <h1 id=""DateDispDiv"" class=""TimeStyle"">" & vbCrLf & "                        ")
            __w.Write(Date.Today.ToString("ddd, dd MMM yyyy", CultureInfo.InvariantCulture))
            __w.Write("</h1>" & vbCrLf & "                </div>" & vbCrLf & "    <div id=""AppointmentDiv1"" style=""display: none"">" & vbCrLf & "        <iframe id=""AppointmentDiv"" style=""width: 700px; height: 600px; border: 0px; display: none"">" & vbCrLf & "        </iframe>" & vbCrLf & "    </div>" & vbCrLf)
        End Sub

        ''' <summary>
        ''' Sets the master page before the content templates are registered, and keys each template
        ''' by a placeholder ID that must exist in that master.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControlTree(ByVal __ctrl As cssd_cssdhome_aspx)
            __ctrl.MasterPageFile = "~/CSSD/CSSDMaster.master"
            Me.InitializeCulture()
            Me.AddContentTemplate("head", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControlContent1)))
            Me.AddContentTemplate("ContentPlaceHolder1", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf Me.__BuildControlContent2)))
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
        End Sub

        ''' <summary>
        ''' The resource pointer must be set before the tree is built, because the literal controls
        ''' and render writes read their slices from it.
        ''' </summary>
        <DebuggerNonUserCode()> Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation, so form, query string and cookie values are checked
            ' when page code first reads them.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()> Public Overrides Function GetTypeHashCode() As Integer
            Return 2060844237
        End Function

        <DebuggerNonUserCode()> Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
