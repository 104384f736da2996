' A stand-in for MSHTML, the Microsoft HTML Object Library: the COM renderer behind the embedded
' browser, which this machine does not have. It holds only the types and members that HtmlUtil
' calls, over a page parsed by HtmlAgilityPack. What only a renderer does (scrolling, clicking,
' submitting) is recorded in HTMLDocument.actions, in order; nothing navigates and no script runs.
Imports HtmlAgilityPack

Public Interface IHTMLElement
    ReadOnly Property id As String
    ReadOnly Property innerText As String
    Sub scrollIntoView()
    Sub click()
End Interface

Public Interface IHTMLElementCollection
    Inherits IEnumerable
End Interface

Public Interface HTMLInputElement
    Inherits IHTMLElement
    ReadOnly Property name As String
    ReadOnly Property type As String
    Property value As String
End Interface

Public Interface HTMLInputTextElement
    Inherits IHTMLElement
    Property value As String
End Interface

Public Interface HTMLTextAreaElement
    Inherits IHTMLElement
    ReadOnly Property name As String
    Property value As String
End Interface

Public Interface HTMLOptionButtonElement
    Inherits IHTMLElement
    Property value As String
    Property checked As Boolean
End Interface

Public Interface HTMLSelectElement
    Inherits IHTMLElement
    ReadOnly Property options As Object
    ReadOnly Property selectedIndex As Integer
End Interface

Public Interface HTMLOptionElement
    Inherits IHTMLElement
    Property selected As Boolean
End Interface

Public Interface HTMLImg
    Inherits IHTMLElement
    ReadOnly Property src As String
End Interface

Public Interface HTMLButtonElement
    Inherits IHTMLElement
End Interface

Public Interface HTMLDivElement
    Inherits IHTMLElement
End Interface

Public Interface HTMLAnchorElement
    Inherits IHTMLElement
End Interface

Public Interface HTMLFormElement
    Inherits IHTMLElement
    Property target As String
    Sub submit()
End Interface

''' <summary>A page as the embedded browser holds it once it has loaded the page's HTML.</summary>
Public Class HTMLDocument
    Private ReadOnly page As New HtmlAgilityPack.HtmlDocument()

    ''' <summary>What the page was asked to do, in order.</summary>
    Public ReadOnly Property actions As New List(Of (action As String, element As IHTMLElement))

    Public Sub New(html As String)
        page.LoadHtml(html)
    End Sub

    ''' <summary>The page's current markup.</summary>
    Public ReadOnly Property outerHTML As String
        Get
            Return page.DocumentNode.OuterHtml
        End Get
    End Property

    Public Function getElementById(id As String) As IHTMLElement
        Return Find(Function(n) n.Attributes.Contains("id") AndAlso n.Id = id).FirstOrDefault()
    End Function

    Public Function getElementsByTagName(tagName As String) As IHTMLElementCollection
        ' Names are matched case-sensitively against HtmlAgilityPack's lower-cased tag names, so
        ' "INPUT" finds nothing in this stub, whereas MSHTML matches tag names without regard to
        ' case.
        Return Find(Function(n) n.Name = tagName)
    End Function

    Public Function getElementsByName(name As String) As IHTMLElementCollection
        Return Find(Function(n) n.Attributes.Contains("name") AndAlso n.GetAttributeValue("name", "") = name)
    End Function

    Private Function Find(match As Func(Of HtmlNode, Boolean)) As HTMLElementCollection
        Return New HTMLElementCollection(From n In page.DocumentNode.Descendants()
                                         Where n.NodeType = HtmlNodeType.Element AndAlso match(n)
                                         Select HTMLElement.Create(Me, n))
    End Function
End Class

Friend Class HTMLElementCollection
    Inherits List(Of HTMLElement)
    Implements IHTMLElementCollection

    Public Sub New(elements As IEnumerable(Of HTMLElement))
        MyBase.New(elements)
    End Sub
End Class

''' <summary>One element of the page. As in MSHTML, its tag decides which element types it can be cast to.</summary>
Public Class HTMLElement
    Implements IHTMLElement

    Protected document As HTMLDocument
    Protected node As HtmlNode

    ''' <summary>The element for a node, of the class that MSHTML gives its tag.</summary>
    Friend Shared Function Create(document As HTMLDocument, node As HtmlNode) As HTMLElement
        Dim element As HTMLElement
        Select Case node.Name
            Case "input" : element = New HTMLInputElementClass()
            Case "textarea" : element = New HTMLTextAreaElementClass()
            Case "select" : element = New HTMLSelectElementClass()
            Case "option" : element = New HTMLOptionElementClass()
            Case "img" : element = New HTMLImgClass()
            Case "button" : element = New HTMLButtonElementClass()
            Case "div" : element = New HTMLDivElementClass()
            Case "a" : element = New HTMLAnchorElementClass()
            Case "form" : element = New HTMLFormElementClass()
            Case Else : element = New HTMLElement()
        End Select
        element.document = document
        element.node = node
        Return element
    End Function

    ''' <summary>The element's path in the page, e.g. /html[1]/body[1]/form[1].</summary>
    Public Overrides Function ToString() As String
        Return node.XPath
    End Function

    Public Function getAttribute(name As String) As Object
        Return If(node.Attributes.Contains(name), HtmlEntity.DeEntitize(node.GetAttributeValue(name, "")), Nothing)
    End Function

    Protected Sub SetFlag(name As String, present As Boolean)
        If present Then
            node.SetAttributeValue(name, name)
        Else
            node.Attributes.Remove(name)
        End If
    End Sub

    Public ReadOnly Property id As String Implements IHTMLElement.id
        Get
            Return node.Id
        End Get
    End Property

    Public ReadOnly Property innerText As String Implements IHTMLElement.innerText
        Get
            Return HtmlEntity.DeEntitize(node.InnerText)
        End Get
    End Property

    Public ReadOnly Property innerHTML As String
        Get
            Return node.InnerHtml
        End Get
    End Property

    Public Sub scrollIntoView() Implements IHTMLElement.scrollIntoView
        document.actions.Add(("scrollIntoView", Me))
    End Sub

    Public Sub click() Implements IHTMLElement.click
        document.actions.Add(("click", Me))
    End Sub
End Class

''' <summary>Any input, whatever its type.</summary>
Public Class HTMLInputElementClass
    Inherits HTMLElement
    Implements HTMLInputElement, HTMLInputTextElement, HTMLOptionButtonElement

    Public ReadOnly Property name As String Implements HTMLInputElement.name
        Get
            ' An input with no name attribute gives Nothing in this stub, while MSHTML gives an
            ' empty string.
            Return getAttribute("name")
        End Get
    End Property

    Public ReadOnly Property type As String Implements HTMLInputElement.type
        Get
            Return node.GetAttributeValue("type", "text").ToLowerInvariant()
        End Get
    End Property

    Public Property value As String Implements HTMLInputElement.value, HTMLInputTextElement.value, HTMLOptionButtonElement.value
        Get
            Return If(getAttribute("value"), "")
        End Get
        Set(value As String)
            node.SetAttributeValue("value", value)
        End Set
    End Property

    Public Property checked As Boolean Implements HTMLOptionButtonElement.checked
        Get
            Return node.Attributes.Contains("checked")
        End Get
        Set(value As Boolean)
            ' Checking a radio button here leaves the other buttons of its group checked, unlike
            ' MSHTML, which unchecks them.
            SetFlag("checked", value)
        End Set
    End Property
End Class

Public Class HTMLTextAreaElementClass
    Inherits HTMLElement
    Implements HTMLTextAreaElement

    Public ReadOnly Property name As String Implements HTMLTextAreaElement.name
        Get
            Return getAttribute("name")
        End Get
    End Property

    ''' <summary>The textarea's text.</summary>
    Public Property value As String Implements HTMLTextAreaElement.value
        Get
            Return innerText
        End Get
        Set(value As String)
            node.InnerHtml = Net.WebUtility.HtmlEncode(value)
        End Set
    End Property
End Class

Public Class HTMLSelectElementClass
    Inherits HTMLElement
    Implements HTMLSelectElement

    ''' <summary>The select's options, indexed and enumerated as MSHTML's collection is.</summary>
    Public ReadOnly Property options As Object Implements HTMLSelectElement.options
        Get
            Return node.Descendants("option").Select(Function(n) Create(document, n)).ToList()
        End Get
    End Property

    Public ReadOnly Property selectedIndex As Integer Implements HTMLSelectElement.selectedIndex
        Get
            ' A select with no options gives 0 in this stub, whereas MSHTML gives -1.
            Return Math.Max(0, node.Descendants("option").ToList().FindIndex(Function(n) n.Attributes.Contains("selected")))
        End Get
    End Property
End Class

Public Class HTMLOptionElementClass
    Inherits HTMLElement
    Implements HTMLOptionElement

    ''' <summary>Selecting an option leaves it the only selected one of its select.</summary>
    Public Property selected As Boolean Implements HTMLOptionElement.selected
        Get
            Return node.Attributes.Contains("selected")
        End Get
        Set(value As Boolean)
            ' The other options are cleared even in a select that allows multiple choices, unlike
            ' MSHTML, which keeps them selected there.
            If value Then
                For Each other In node.Ancestors("select").SelectMany(Function(s) s.Descendants("option"))
                    other.Attributes.Remove("selected")
                Next
            End If
            SetFlag("selected", value)
        End Set
    End Property
End Class

Public Class HTMLImgClass
    Inherits HTMLElement
    Implements HTMLImg

    Public ReadOnly Property src As String Implements HTMLImg.src
        Get
            ' The raw attribute is returned, e.g. /img/banner.png, whereas MSHTML gives the
            ' address resolved against the page's URL.
            Return getAttribute("src")
        End Get
    End Property
End Class

Public Class HTMLButtonElementClass
    Inherits HTMLElement
    Implements HTMLButtonElement
End Class

Public Class HTMLDivElementClass
    Inherits HTMLElement
    Implements HTMLDivElement
End Class

Public Class HTMLAnchorElementClass
    Inherits HTMLElement
    Implements HTMLAnchorElement
End Class

Public Class HTMLFormElementClass
    Inherits HTMLElement
    Implements HTMLFormElement

    Public Property target As String Implements HTMLFormElement.target
        Get
            ' A form with no target attribute gives Nothing in this stub; MSHTML gives an empty
            ' string.
            Return getAttribute("target")
        End Get
        Set(value As String)
            node.SetAttributeValue("target", value)
        End Set
    End Property

    Public Sub submit() Implements HTMLFormElement.submit
        document.actions.Add(("submit", Me))
    End Sub
End Class
