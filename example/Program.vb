' Does the embedded browser's part for HtmlUtil: loads a page into the MSHTML stand-in, fills its
' trackback form as a caller would, then prints each result, the page's markup and its actions.
Imports SendTrackbackTool

Module Program
    Sub Main(args As String())
        ' With no argument the page is read from trackback.html in the executable's folder; a
        ' first argument names another file instead.
        Dim path As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "trackback.html"))
        Dim page As New MSHTML.HTMLDocument(IO.File.ReadAllText(path))

        Show("SetHtmlInputText title", HtmlUtil.SetHtmlInputText(page, "title", "My first post"))
        Show("SetHtmlInputText url", HtmlUtil.SetHtmlInputText(page, "url", "http://example.com/blog/1"))
        Show("SetHtmlTextArea2 blog_name", HtmlUtil.SetHtmlTextArea2(page, "blog_name", "My blog"))
        Show("SetHtmlTextArea excerpt", HtmlUtil.SetHtmlTextArea(page, "excerpt", "An excerpt with <b> & more"))
        Show("SetHtmlTextArea3 note", HtmlUtil.SetHtmlTextArea3(page, "note", "Sent by the example"))
        Show("SetHtmlCheckBox ping", HtmlUtil.SetHtmlCheckBox(page, "ping", True))
        Show("CheckHtmlRadioButton charset", HtmlUtil.CheckHtmlRadioButton(page, "charset", "UTF-8"))
        Show("SetSelectOption category", HtmlUtil.SetSelectOption(page, "category", "Tech"))
        Show("GetSelectValue category", HtmlUtil.GetSelectValue(page, "category"))
        HtmlUtil.ImgScrollIntoView(page, "logo")
        Show("ClickInputElement Send", HtmlUtil.ClickInputElement(page, "Send"))
        Show("FormSubmit trackback", HtmlUtil.FormSubmit(page, "trackback"))

        Console.WriteLine(page.outerHTML)
        For Each a In page.actions
            ' Each line is an action name, such as click or submit, followed by the element's
            ' XPath in the page.
            Console.WriteLine(a.action & " " & a.element.ToString())
        Next
    End Sub

    Private Sub Show(what As String, result As Object)
        ' A result of Nothing prints as the word Nothing rather than as an empty line, and a
        ' Boolean prints as True or False.
        Console.WriteLine(what & ": " & If(result, "Nothing").ToString())
    End Sub
End Module
