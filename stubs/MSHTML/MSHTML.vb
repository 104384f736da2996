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
        Return Find(Function(n) n.Name = tagName)
    End Function

    Public Function getElementsByName(name As String) As IHTMLElementCollection
        Return Find(Function(n) n.Attributes.Contains("name") AndAlso n.GetAttributeValue("name", "") = name)
    End Function

    Private Function Find(match As Func(Of HtmlNode, Boolean)) As HTMLElementCollection
        Return New HTMLElementCollection(From n In page.DocumentNode.Descendants()
                                         Where n.NodeType = HtmlNodeType.Element AndAlso match(n)
                                         Select New HTMLElement(Me, n))
    End Function
End Class

Friend Class HTMLElementCollection
    Inherits List(Of HTMLElement)
    Implements IHTMLElementCollection

    Public Sub New(elements As IEnumerable(Of HTMLElement))
        MyBase.New(elements)
    End Sub
End Class

''' <summary>One element of the page, in whichever of MSHTML's element types the caller casts it to.</summary>
Public Class HTMLElement
    Implements HTMLInputElement, HTMLInputTextElement, HTMLTextAreaElement, HTMLOptionButtonElement,
               HTMLSelectElement, HTMLOptionElement, HTMLImg, HTMLButtonElement, HTMLDivElement,
               HTMLAnchorElement, HTMLFormElement

    Private ReadOnly document As HTMLDocument
    Private ReadOnly node As HtmlNode

    Friend Sub New(document As HTMLDocument, node As HtmlNode)
        Me.document = document
        Me.node = node
    End Sub

    ''' <summary>The element's path in the page, e.g. /html[1]/body[1]/form[1].</summary>
    Public Overrides Function ToString() As String
        Return node.XPath
    End Function

    Public Function getAttribute(name As String) As Object
        Return If(node.Attributes.Contains(name), HtmlEntity.DeEntitize(node.GetAttributeValue(name, "")), Nothing)
    End Function

    Private Sub SetFlag(name As String, present As Boolean)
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

    Public ReadOnly Property name As String Implements HTMLInputElement.name
        Get
            Return getAttribute("name")
        End Get
    End Property

    Public ReadOnly Property type As String Implements HTMLInputElement.type
        Get
            Return node.GetAttributeValue("type", "text").ToLowerInvariant()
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

    ''' <summary>The value attribute, or the text of a textarea.</summary>
    Public Property value As String Implements HTMLInputElement.value, HTMLInputTextElement.value,
                                              HTMLTextAreaElement.value, HTMLOptionButtonElement.value
        Get
            Return If(node.Name = "textarea", innerText, If(getAttribute("value"), ""))
        End Get
        Set(value As String)
            If node.Name = "textarea" Then
                node.InnerHtml = Net.WebUtility.HtmlEncode(value)
            Else
                node.SetAttributeValue("value", value)
            End If
        End Set
    End Property

    Public Property checked As Boolean Implements HTMLOptionButtonElement.checked
        Get
            Return node.Attributes.Contains("checked")
        End Get
        Set(value As Boolean)
            SetFlag("checked", value)
        End Set
    End Property

    ''' <summary>Selecting an option leaves it the only selected one of its select.</summary>
    Public Property selected As Boolean Implements HTMLOptionElement.selected
        Get
            Return node.Attributes.Contains("selected")
        End Get
        Set(value As Boolean)
            If value Then
                For Each other In node.Ancestors("select").SelectMany(Function(s) s.Descendants("option"))
                    other.Attributes.Remove("selected")
                Next
            End If
            SetFlag("selected", value)
        End Set
    End Property

    ''' <summary>The select's options, indexed and enumerated as MSHTML's collection is.</summary>
    Public ReadOnly Property options As Object Implements HTMLSelectElement.options
        Get
            Return node.Descendants("option").Select(Function(n) New HTMLElement(document, n)).ToList()
        End Get
    End Property

    Public ReadOnly Property selectedIndex As Integer Implements HTMLSelectElement.selectedIndex
        Get
            Return Math.Max(0, node.Descendants("option").ToList().FindIndex(Function(n) n.Attributes.Contains("selected")))
        End Get
    End Property

    Public ReadOnly Property src As String Implements HTMLImg.src
        Get
            Return getAttribute("src")
        End Get
    End Property

    Public Property target As String Implements HTMLFormElement.target
        Get
            Return getAttribute("target")
        End Get
        Set(value As String)
            node.SetAttributeValue("target", value)
        End Set
    End Property

    Public Sub scrollIntoView() Implements IHTMLElement.scrollIntoView
        document.actions.Add(("scrollIntoView", Me))
    End Sub

    Public Sub click() Implements IHTMLElement.click
        document.actions.Add(("click", Me))
    End Sub

    Public Sub submit() Implements HTMLFormElement.submit
        document.actions.Add(("submit", Me))
    End Sub
End Class
