' Drives a page loaded in an MSHTML document: it fills text inputs, text areas, check boxes, radio
' buttons and select lists, reads a select's shown text, clicks elements found by value, text or
' image source, and submits a form. Each shared method finds its target by id, name or tag. Before
' acting on the target, it calls scrollIntoView and then Application.DoEvents, so the hosting
' Windows Forms message loop handles pending messages. The methods share no state and take the
' document as an argument, so a caller fills a form by calling them one after another on the same
' document.
Imports Microsoft.VisualBasic
Imports System.Linq

Public Class HtmlUtil

    ''' <summary>
    ''' Finds the element by id. Returns False only when no element has that id; an element of
    ''' another type makes DirectCast throw to the caller. An empty or Nothing value skips the
    ''' lookup and returns True.
    ''' </summary>
    Public Shared Function SetHtmlInputText(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String _
                                          , ByVal value As String) As Boolean
        If Not [String].IsNullOrEmpty(value) Then
            Dim element As MSHTML.HTMLInputTextElement = DirectCast(mshtmlDoc.getElementById(id), MSHTML.HTMLInputTextElement)
            If element Is Nothing Then
                Return False
            End If

            element.scrollIntoView()
            ' Pumps pending window messages so the scroll is processed before the value is
            ' written.
            System.Windows.Forms.Application.DoEvents()
            element.value = value
        End If

        Return True
    End Function


    ''' <summary>
    ''' An empty or Nothing value returns True without looking anything up.
    ''' </summary>
    Public Shared Function SetHtmlTextArea(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String, ByVal value As String) As Boolean

        If Not [String].IsNullOrEmpty(value) Then
            Dim element As Object = Nothing
            Try
                ' DirectCast of Nothing gives Nothing without throwing, so a missing id reaches
                ' the False return below. An id that names a non-textarea element throws here
                ' instead and falls through to the input scan.
                element = DirectCast(mshtmlDoc.getElementById(id), MSHTML.HTMLTextAreaElement)
            Catch ex As Exception
                Dim inputElements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("input")
                ' Fallback path: compares the id attribute of each input tag and keeps the first
                ' match.
                For Each ele As MSHTML.HTMLInputElement In inputElements
                    If ele.id IsNot Nothing AndAlso ele.id = id Then
                        element = ele
                        Exit For
                    End If
                Next
            End Try

            If element Is Nothing Then
                Return False
            End If

            ' element is typed Object, so these calls are late bound and work on either a text
            ' area or an input element.
            element.scrollIntoView()
            System.Windows.Forms.Application.DoEvents()
            element.value = value
        End If

        Return True
    End Function

    ''' <summary>
    ''' Matches input tags by name, not id, and skips type "hidden". It sets every match, not just
    ''' the first, and returns True whether or not anything matched.
    ''' </summary>
    Public Shared Function SetHtmlTextArea2(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String, ByVal value As String) As Boolean

        If Not [String].IsNullOrEmpty(value) Then
            Dim inputElements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("input")

            For Each ele As MSHTML.HTMLInputElement In inputElements
                If ele.name IsNot Nothing _
                AndAlso ele.name = id _
                AndAlso ele.type <> "hidden" Then

                    ele.scrollIntoView()
                    System.Windows.Forms.Application.DoEvents()
                    ele.value = value
                End If
            Next

        End If

        Return True
    End Function

    ''' <summary>
    ''' Same as the name-based input variant but over textarea tags, with no hidden check; it also
    ''' always returns True.
    ''' </summary>
    Public Shared Function SetHtmlTextArea3(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String, ByVal value As String) As Boolean

        If Not [String].IsNullOrEmpty(value) Then
            Dim textAreaElements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("textarea")

            For Each ele As MSHTML.HTMLTextAreaElement In textAreaElements
                If ele.name IsNot Nothing _
                AndAlso ele.name = id Then

                    ele.scrollIntoView()
                    System.Windows.Forms.Application.DoEvents()
                    ele.value = value
                End If
            Next

        End If

        Return True
    End Function

    Public Shared Function SetHtmlCheckBox(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String, ByVal value As Boolean) As Boolean
        ' value is a Boolean, so it becomes the text True or False, and the block always runs.
        If Not [String].IsNullOrEmpty(value) Then
            Dim element As MSHTML.HTMLOptionButtonElement = DirectCast(mshtmlDoc.getElementById(id), MSHTML.HTMLOptionButtonElement)
            If element Is Nothing Then
                Return False
            End If

            element.scrollIntoView()
            System.Windows.Forms.Application.DoEvents()
            element.checked = value
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks the first element named id whose value equals value exactly, case included, and
    ''' returns True. Returns False when none matches.
    ''' </summary>
    Public Shared Function CheckHtmlRadioButton(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String, ByVal value As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByName(id)
        ' The loop variable is cast to an option-button element, so a same-named element of
        ' another kind throws out of this method.
        For Each ele As MSHTML.HTMLOptionButtonElement In elements
            If ele.value = value Then
                ele.scrollIntoView()
                System.Windows.Forms.Application.DoEvents()
                ele.checked = True
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the innerHTML of the selected option in the first select named id. Because it is
    ''' innerHTML, markup and entities come back as written. Returns Nothing when no such select is
    ''' found.
    ''' </summary>
    Public Shared Function GetSelectValue(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String) As String
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByName(id)

        For Each ele As MSHTML.IHTMLElement In elements
            Try
                ' A same-named element that is not a select throws here; the empty Catch skips it
                ' and moves on to the next element.
                Dim selectBox As MSHTML.HTMLSelectElement = CType(ele, MSHTML.HTMLSelectElement)
                Return selectBox.options(selectBox.selectedIndex).innerHTML
            Catch ex As Exception

            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects the first option whose innerText equals the trimmed value and returns True;
    ''' otherwise returns False.
    ''' </summary>
    Public Shared Function SetSelectOption(ByRef mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String, ByVal value As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByName(id)

        For Each ele As MSHTML.IHTMLElement In elements
            Try
                Dim selectBox As MSHTML.HTMLSelectElement = CType(ele, MSHTML.HTMLSelectElement)
                For Each op As MSHTML.HTMLOptionElement In selectBox.options
                    Dim innerText As String = op.innerText
                    ' Only value is trimmed. For example, " Red " matches an option with text
                    ' "Red" but not one with text "Red ". A Nothing value throws inside the Try,
                    ' so it ends in False.
                    If innerText = value.Trim() Then
                        op.scrollIntoView()
                        System.Windows.Forms.Application.DoEvents()
                        op.selected = True
                        ' Pumps messages again after selecting, so the page handles the change
                        ' before control returns.
                        System.Windows.Forms.Application.DoEvents()
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scrolls to the first img whose src attribute contains imgSrc as a substring; does nothing
    ''' when none matches.
    ''' </summary>
    Public Shared Sub ImgScrollIntoView(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal imgSrc As String)
        Dim imgElements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("img")
        Dim img As MSHTML.HTMLImg = Nothing
        For Each ele As Object In imgElements
            ' Runs once per image, keeping the form responsive while a long image list is scanned.
            System.Windows.Forms.Application.DoEvents()
            Dim src As String = ele.getAttribute("src")
            If Not [String].IsNullOrEmpty(src) AndAlso src.Contains(imgSrc) Then
                img = DirectCast(ele, MSHTML.HTMLImg)
                Exit For
            End If
        Next

        If img IsNot Nothing Then
            img.scrollIntoView()
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Clicks the first input whose trimmed value equals the trimmed strValue; for example, " Next
    ''' " matches value "Next ". Inputs with empty or whitespace values are skipped, so a blank
    ''' strValue never matches. A Nothing strValue throws at Trim.
    ''' </summary>
    Public Shared Function ClickInputElement(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal strValue As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("input")
        strValue = strValue.Trim()

        For Each element As MSHTML.HTMLInputElement In elements
            Dim value As String = element.value
            If Not [String].IsNullOrWhiteSpace(value) AndAlso value.Trim() = strValue Then
                element.scrollIntoView()
                System.Windows.Forms.Application.DoEvents()
                element.click()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Same rule as the input click, comparing the trimmed innerText of button tags.
    ''' </summary>
    Public Shared Function ClickButtonElement(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal strValue As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("button")
        strValue = strValue.Trim()

        For Each element As MSHTML.HTMLButtonElement In elements
            Dim innerText As String = element.innerText
            If Not [String].IsNullOrWhiteSpace(innerText) AndAlso innerText.Trim() = strValue Then
                element.scrollIntoView()
                System.Windows.Forms.Application.DoEvents()
                element.click()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Clicks the first img whose trimmed src starts with strValue. It is a prefix test, so
    ''' anything after the prefix, such as a query string, may differ.
    ''' </summary>
    Public Shared Function ClickImgElement(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal strValue As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("img")
        strValue = strValue.Trim()

        For Each element As MSHTML.HTMLImg In elements
            Dim src As String = element.src
            If Not [String].IsNullOrWhiteSpace(src) AndAlso src.Trim().StartsWith(strValue) Then
                element.scrollIntoView()
                System.Windows.Forms.Application.DoEvents()
                element.click()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' innerText includes the text of descendants, so the first div in document order wins. That
    ''' may be an outer wrapper whose whole text equals strValue rather than the inner div.
    ''' </summary>
    Public Shared Function ClickDivElement(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal strValue As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("div")
        strValue = strValue.Trim()

        For Each element As MSHTML.HTMLDivElement In elements
            Dim innerText As String = element.innerText
            If Not [String].IsNullOrWhiteSpace(innerText) AndAlso innerText.Trim() = strValue Then
                element.scrollIntoView()
                System.Windows.Forms.Application.DoEvents()
                element.click()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Compares the trimmed visible text of each anchor; the first match is clicked and True is
    ''' returned.
    ''' </summary>
    Public Shared Function ClickAnchorElement(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal strValue As String) As Boolean
        Dim elements As MSHTML.IHTMLElementCollection = mshtmlDoc.getElementsByTagName("a")
        strValue = strValue.Trim()

        For Each element As MSHTML.HTMLAnchorElement In elements
            Dim innerText As String = element.innerText
            If Not [String].IsNullOrWhiteSpace(innerText) AndAlso innerText.Trim() = strValue Then
                element.scrollIntoView()
                System.Windows.Forms.Application.DoEvents()
                element.click()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns False when no element has the id; a non-form element with that id makes DirectCast
    ''' throw.
    ''' </summary>
    Public Shared Function FormSubmit(ByVal mshtmlDoc As MSHTML.HTMLDocument, ByVal id As String) As Boolean
        Dim element As MSHTML.HTMLFormElement = DirectCast(mshtmlDoc.getElementById(id), MSHTML.HTMLFormElement)

        If element Is Nothing Then
            Return False
        End If

        element.scrollIntoView()
        System.Windows.Forms.Application.DoEvents()
        ' Clearing target stops the form's target attribute from sending the submission to a named
        ' frame or new window.
        element.target = ""
        ' submit() sends the form directly without firing the submit event, so any onsubmit
        ' handler on the page does not run.
        element.submit()
        Return True
    End Function

End Class
