' Each test loads a small page into the MSHTML stand-in, as the embedded browser would, drives it
' with HtmlUtil, then reads back the result, the page and what the page was asked to do.
Imports SendTrackbackTool
Imports Xunit

Public Class HtmlUtilTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from this markup and an
    ''' empty actions list. With no html or body tags, HtmlAgilityPack keeps img and form at the top
    ''' of the tree, so the paths asserted below start at /img[1] or /form[1].
    ''' </summary>
    Private ReadOnly page As New MSHTML.HTMLDocument(
"<img src='/img/banner.png'><form id='f' target='_blank'><input id='title' name='title'>
<textarea id='excerpt' name='excerpt'></textarea><input name='url' type='hidden' value='h'><input name='url'>
<input name='url' type='text'><textarea name='blog'></textarea><textarea name='blog'></textarea>
<input id='ping' type='checkbox'><input type='radio' name='lang' value='en'><input type='radio' name='lang' value='ja'>
<select name='cat'><option>News</option><option selected>Tech</option></select><img src='/img/send.png'>
<input type='submit' value=' Send '><button> OK </button><div><div>Go</div></div><a href='#'>Next</a></form>")

    Private Function Values(name As String) As String
        ' Each value is read late-bound, so inputs and textareas both answer with their own value
        ' property; the elements are joined in page order, e.g. "h,x,x" for the three url inputs.
        Return String.Join(",", page.getElementsByName(name).Cast(Of Object).Select(Function(e) e.value))
    End Function

    Private Function Actions(Optional action As String = Nothing) As String()
        ' With no action given, every recorded action is returned; otherwise only those of that
        ' name, in the order they were recorded.
        Return page.actions.Where(Function(a) action Is Nothing OrElse a.action = action).
            Select(Function(a) a.action & " " & a.element.ToString()).ToArray()
    End Function

    <Fact> Sub SetHtmlInputText_FillsTheInputWithThatId()
        Assert.True(HtmlUtil.SetHtmlInputText(page, "title", "Hello"))
        Assert.Equal("Hello", Values("title"))
        ' The input lies first in the form, hence input[1]; only the scroll is recorded, with no
        ' click.
        Assert.Equal({"scrollIntoView /form[1]/input[1]"}, Actions())
    End Sub

    <Fact> Sub SetHtmlTextArea_FillsTheTextareaWithThatId()
        Assert.True(HtmlUtil.SetHtmlTextArea(page, "excerpt", "a <b> & c"))
        Assert.Equal("a <b> & c", Values("excerpt"))
        ' An id that belongs to an input, not a textarea, is still filled.
        Assert.True(HtmlUtil.SetHtmlTextArea(page, "title", "x"))
        Assert.Equal("x", Values("title"))
    End Sub

    <Fact> Sub SetHtmlTextArea2_FillsEveryInputWithThatNameButHiddenOnes()
        Assert.True(HtmlUtil.SetHtmlTextArea2(page, "url", "x"))
        ' The hidden input keeps h, while the untyped and the text input both take x.
        Assert.Equal("h,x,x", Values("url"))
    End Sub

    <Fact> Sub SetHtmlTextArea3_FillsEveryTextareaWithThatName()
        Assert.True(HtmlUtil.SetHtmlTextArea3(page, "blog", "x"))
        Assert.Equal("x,x", Values("blog"))
    End Sub

    <Fact> Sub Setters_GivenAnEmptyValueReturnTrueAndLeaveThePage()
        Dim before As String = page.outerHTML
        Assert.True(HtmlUtil.SetHtmlInputText(page, "missing", ""))
        Assert.True(HtmlUtil.SetHtmlTextArea(page, "excerpt", Nothing))
        Assert.True(HtmlUtil.SetHtmlTextArea2(page, "url", ""))
        Assert.True(HtmlUtil.SetHtmlTextArea3(page, "blog", ""))
        ' The missing id yields True here with an empty value, whereas with x it yields False in
        ' the next test.
        Assert.Equal(before, page.outerHTML)
        Assert.Empty(page.actions)
    End Sub

    <Fact> Sub LookupsByAMissingId_ReturnFalse()
        Assert.False(HtmlUtil.SetHtmlInputText(page, "missing", "x"))
        Assert.False(HtmlUtil.SetHtmlTextArea(page, "missing", "x"))
        Assert.False(HtmlUtil.SetHtmlCheckBox(page, "missing", True))
        Assert.False(HtmlUtil.FormSubmit(page, "missing"))
    End Sub

    <Fact> Sub SetHtmlCheckBox_TicksAndClearsTheCheckbox()
        Dim box = DirectCast(page.getElementById("ping"), MSHTML.HTMLOptionButtonElement)
        Assert.True(HtmlUtil.SetHtmlCheckBox(page, "ping", True))
        Assert.True(box.checked)
        Assert.True(HtmlUtil.SetHtmlCheckBox(page, "ping", False))
        Assert.False(box.checked)
    End Sub

    <Fact> Sub CheckHtmlRadioButton_ChecksTheButtonWithExactlyThatValue()
        ' The trailing space makes "ja " match no button, so values are compared exactly.
        Assert.False(HtmlUtil.CheckHtmlRadioButton(page, "lang", "ja "))
        Assert.True(HtmlUtil.CheckHtmlRadioButton(page, "lang", "ja"))
        Assert.Equal({False, True}, page.getElementsByName("lang").Cast(Of MSHTML.HTMLOptionButtonElement).Select(Function(e) e.checked))
    End Sub

    <Fact> Sub GetSelectValue_ReadsTheSelectedOptionOfASelect()
        Assert.Equal("Tech", HtmlUtil.GetSelectValue(page, "cat"))
        ' lang names only radio buttons, so there is no select to read.
        Assert.Null(HtmlUtil.GetSelectValue(page, "lang"))
    End Sub

    <Fact> Sub SetSelectOption_ChoosesTheOptionByItsText()
        ' " News " still matches the option text News, unlike the radio value above.
        Assert.True(HtmlUtil.SetSelectOption(page, "cat", " News "))
        Assert.Equal("News", HtmlUtil.GetSelectValue(page, "cat"))
    End Sub

    <Fact> Sub SetSelectOption_ReturnsFalseForNoMatchOrNothing()
        Assert.False(HtmlUtil.SetSelectOption(page, "cat", "Sports"))
        Assert.False(HtmlUtil.SetSelectOption(page, "cat", Nothing))
        ' Neither failed call moves the selection away from the option marked selected in the
        ' markup.
        Assert.Equal("Tech", HtmlUtil.GetSelectValue(page, "cat"))
    End Sub

    <Fact> Sub ImgScrollIntoView_ScrollsToTheFirstImageWhoseSrcHoldsThePart()
        HtmlUtil.ImgScrollIntoView(page, "none")
        ' "none" matches no src; "img/" matches both images, yet only the first, the banner, is
        ' scrolled to.
        HtmlUtil.ImgScrollIntoView(page, "img/")
        Assert.Equal({"scrollIntoView /img[1]"}, Actions())
    End Sub

    <Fact> Sub Clicks_ClickTheControlWithThatCaption()
        Assert.True(HtmlUtil.ClickInputElement(page, "Send"))
        Assert.True(HtmlUtil.ClickButtonElement(page, "OK "))
        Assert.True(HtmlUtil.ClickDivElement(page, "Go"))
        Assert.True(HtmlUtil.ClickAnchorElement(page, "Next"))
        Assert.True(HtmlUtil.ClickImgElement(page, "/img/se"))
        ' The submit input is the eighth input of the form. Captions match despite the extra
        ' spaces on either side, and the outer div is clicked because its text is also Go.
        Assert.Equal({"click /form[1]/input[8]", "click /form[1]/button[1]", "click /form[1]/div[1]",
                      "click /form[1]/a[1]", "click /form[1]/img[1]"}, Actions("click"))
    End Sub

    <Fact> Sub Clicks_ReturnFalseWhenNothingMatches()
        Assert.False(HtmlUtil.ClickInputElement(page, " "))
        ' Both image sources hold "img/", yet no click is made.
        Assert.False(HtmlUtil.ClickImgElement(page, "img/"))
        Assert.Throws(Of NullReferenceException)(Sub() HtmlUtil.ClickButtonElement(page, Nothing))
        Assert.Empty(page.actions)
    End Sub

    <Fact> Sub FormSubmit_SubmitsTheFormIntoTheCurrentWindow()
        Assert.True(HtmlUtil.FormSubmit(page, "f"))
        ' The form's target, _blank in the markup, is cleared.
        Assert.Equal("", DirectCast(page.getElementById("f"), MSHTML.HTMLFormElement).target)
        Assert.Equal({"scrollIntoView /form[1]", "submit /form[1]"}, Actions())
    End Sub

    <Fact> Sub ReadMe_IsTheTextOfReadMeTxt()
        ' The path climbs four folders up from the test's output folder to the project's resource
        ' file.
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/My/Resources/ReadMe.txt")
        Assert.Equal(IO.File.ReadAllText(file), Global.SendTrackbackTool.My.Resources.ReadMe)
    End Sub
End Class
