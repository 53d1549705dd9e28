Namespace ASP
    ''' <summary>
    ''' The compiled master page ~/CSSD/CSSDMaster.master: the document, its head, the server form
    ''' with the script manager, the hospital address label and the pages' two placeholders.
    ''' </summary>
    Public Class cssd_cssdmaster_master
        Inherits MasterPage

        ''' <summary>
        ''' Set by __BuildControlTree to the span it adds to the form, so it refers to that control
        ''' only once FrameworkInitialize has run; the home page renders it with the client id
        ''' ctl00_lblHospitalAddress.
        ''' </summary>
        Protected lblHospitalAddress As HtmlGenericControl

        <DebuggerNonUserCode()> Public Sub New()
            Me.AppRelativeVirtualPath = "~/CSSD/CSSDMaster.master"
            ' These are the names content pages may fill; __BuildControlPlaceHolder creates the
            ' matching holders when the tree is built.
            Me.ContentPlaceHolders.Add("head")
            Me.ContentPlaceHolders.Add("contentplaceholder1")
        End Sub

        ''' <summary>
        ''' A placeholder holds the content page's template of the same name, when it has one.
        ''' </summary>
        <DebuggerNonUserCode()> Private Function __BuildControlPlaceHolder(ByVal name As String) As ContentPlaceHolder
            Dim holder As ContentPlaceHolder = New ContentPlaceHolder()
            holder.ID = name
            ' With no content templates at all, or none of this name, the holder is returned empty
            ' and renders nothing.
            If Me.ContentTemplates IsNot Nothing AndAlso Me.ContentTemplates.Contains(name) Then
                CType(Me.ContentTemplates(name), ITemplate).InstantiateIn(holder)
            End If
            Return holder
        End Function

        ''' <summary>
        ''' Each AddParsedSubObject appends a child in render order, so the markup comes out as
        ''' doctype and html, head, body, the form, then the closing tags.
        ''' </summary>
        <DebuggerNonUserCode()> Private Sub __BuildControlTree(ByVal __ctrl As cssd_cssdmaster_master)
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))
            Dim head As HtmlHead = New HtmlHead()
            head.Controls.Add(New HtmlTitle() With {.Text = "CSSD"})
            head.Controls.Add(__BuildControlPlaceHolder("head"))
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf))
            Dim form As HtmlForm = New HtmlForm()
            form.ID = "form1"
            ' The script manager must sit inside the server form; EnablePageMethods lets the
            ' page's script post JSON to static page methods such as FillMachineSchedule.
            form.Controls.Add(New ScriptManager() With {.ID = "ScriptManager1", .EnablePageMethods = True})
            lblHospitalAddress = New HtmlGenericControl("span")
            lblHospitalAddress.ID = "lblHospitalAddress"
            form.Controls.Add(lblHospitalAddress)
            form.Controls.Add(__BuildControlPlaceHolder("ContentPlaceHolder1"))
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()> Protected Overrides Sub FrameworkInitialize()
            ' The base call comes first, and the tree is built here so the label and placeholders
            ' exist before the later page events.
            MyBase.FrameworkInitialize()
            Me.__BuildControlTree(Me)
        End Sub
    End Class
End Namespace
